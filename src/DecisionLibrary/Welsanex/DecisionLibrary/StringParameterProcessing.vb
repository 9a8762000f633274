' Turns a DetailedInfo template with named placeholders, such as "{Amount:N2}", into a string. It
' rewrites each name to a numeric index and fills the slots from SQL parameter values matched by
' name, case-insensitively. MapParameter converts each value to a CLR type by its SqlDbType, so
' alignment and format strings apply to numbers and dates.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text

Namespace Welsanex.DecisionLibrary
Public Class StringParameterProcessing

    Friend Shared Function FormatDetailedInfo(DetailedInfoFormat As String, params As List(Of SqlParameter), locale As String, nodeName As String) As String

        Dim sb As New StringBuilder

        Dim lookup As New Dictionary(Of String, FormatInfo)
        Dim obj() As Object
        Dim formatInfoString As String
        Dim formatInfo As FormatInfo
        Dim param As SqlParameter

        Dim ret As String = String.Empty

        Try
            Dim ix As Integer = 0
            Dim ixStart As Integer
            Dim ixEnd As Integer
            Dim name As String

            ' Each pass appends text up to and including "{", then the rewritten placeholder, and
            ' leaves ix on the "}" so the next append starts with it. Repeated names reuse their
            ' first index. Example: "{Fee:N2} and {fee}" becomes "{0:N2} and {0}".
            ixStart = DetailedInfoFormat.IndexOf("{")
            While ixStart <> -1
                sb.Append(DetailedInfoFormat.Substring(ix, ixStart - ix + 1))
                ix = DetailedInfoFormat.IndexOf("}", ixStart)
                formatInfoString = DetailedInfoFormat.Substring(ixStart + 1, ix - ixStart - 1)
                formatInfo = New FormatInfo

                formatInfo.Parse(formatInfoString)

                If lookup.ContainsKey(formatInfo.name) Then
                    sb.Append(lookup(formatInfo.name).ToString)
                Else
                    formatInfo.index = lookup.Count
                    sb.Append(formatInfo.ToString)
                    lookup.Add(formatInfo.name, formatInfo)
                End If


                ixStart = DetailedInfoFormat.IndexOf("{", ix)
            End While

            sb.Append(DetailedInfoFormat.Substring(ix))

            ' ReDim gives Count+1 slots. Slots with no matching parameter stay Nothing, which
            ' String.Format renders as an empty string.
            ReDim obj(lookup.Count)

            For Each param In params

                name = param.ParameterName.ToUpper
                If lookup.ContainsKey(name) Then
                    obj(lookup(name).index) = MapParameter(param)
                End If
            Next

            ' A {vbCrLf} placeholder in any case is filled with a line break rather than a
            ' parameter.
            If lookup.ContainsKey("VBCRLF") Then
                obj(lookup("VBCRLF").index) = vbCrLf
            End If

            ' Any locale other than unset or "en" formats with the ar-AE culture.
            If IsNothing(locale) Or locale = "en" Then
                ret = String.Format(sb.ToString, obj)
            Else
                ret = String.Format(New CultureInfo("ar-AE"), sb.ToString, obj)
            End If

        Catch ex As Exception
            ' Wraps every failure, such as an unclosed brace or a bad format, with the node name.
            Throw New ApplicationException($"Error formatting Detailed Info in {nodeName}", ex)
        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Parses by SqlDbType. Binary, Image and unlisted types map to Nothing, and an unparsable
    ''' value throws.
    ''' </summary>
    Friend Shared Function MapParameter(par As SqlParameter) As Object
        Dim obj As Object = Nothing
        Select Case par.SqlDbType
            Case SqlDbType.DateTime, SqlDbType.DateTime2
                obj = DateTime.Parse(par.Value)
            Case SqlDbType.NText, SqlDbType.NVarChar,
             SqlDbType.NChar, SqlDbType.Char, SqlDbType.VarChar, SqlDbType.Text
                obj = par.Value.ToString
            Case SqlDbType.Money, SqlDbType.Decimal
                obj = Decimal.Parse(par.Value)
            Case SqlDbType.Float, SqlDbType.Real
                obj = Double.Parse(par.Value)
            Case SqlDbType.Int
                obj = Integer.Parse(par.Value)
            Case SqlDbType.BigInt
                obj = Long.Parse(par.Value)
            Case SqlDbType.Bit
                obj = Boolean.Parse(par.Value)
            Case SqlDbType.Binary, SqlDbType.Image
        End Select
        Return obj
    End Function

End Class
End Namespace
