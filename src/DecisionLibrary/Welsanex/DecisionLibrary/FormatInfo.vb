' Represents one composite-format placeholder, split into a name, an optional alignment and an
' optional format. Parse reads the text between braces. ToString writes it back with the numeric
' index instead of the name, which is how StringParameterProcessing turns named placeholders into
' String.Format ones.
Imports System.Text

Namespace Welsanex.DecisionLibrary
Public Class FormatInfo

    Public index As Integer
    Public alignment As String
    Public format As String
    Public name As String

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(index.ToString)
        If Not IsNothing(alignment) Then
            sb.Append(",")
            sb.Append(alignment)
        End If
        If Not IsNothing(format) Then
            sb.Append(":")
            sb.Append(format)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads name[,alignment][:format]. The name is upper-cased, absent parts become Nothing, and
    ''' index is left for the caller to set. Example: "amount,8:N2" gives name AMOUNT, alignment "8"
    ''' and format "N2". With index 0, ToString then returns "0,8:N2". Returns Me so a caller can
    ''' chain on a new instance.
    ''' </summary>
    Public Function Parse(str As String) As FormatInfo
        Dim ixComma As Integer = str.IndexOf(",")
        Dim ixColon As Integer = str.IndexOf(":")

        If ixColon <> -1 Then
            format = str.Substring(ixColon + 1, str.Length - ixColon - 1)
            ' A comma after the colon belongs to the format, as in "Amount:#,##0".
            If ixComma <> -1 And ixComma < ixColon Then
                alignment = str.Substring(ixComma + 1, ixColon - ixComma - 1)
                name = str.Substring(0, ixComma).ToUpper
            Else
                alignment = Nothing
                name = str.Substring(0, ixColon).ToUpper
            End If
        Else
            format = Nothing
            If ixComma <> -1 Then
                alignment = str.Substring(ixComma + 1, str.Length - ixComma - 1)
                name = str.Substring(0, ixComma).ToUpper
            Else
                alignment = Nothing
                name = str.Substring(0, str.Length).ToUpper
            End If
        End If
        Return Me

    End Function


End Class
End Namespace
