' Checks returned field values against values supplied in the request. AddField first records
' request-field to response-field pairs. UpdateRequestValues then rewrites each pair into
' response-field to request-value, using the context's request parameters. Validate finally
' compares a parameter list against those expected values, so the three must be called in that
' order.
Imports System.Data.SqlClient

Namespace Welsanex.DecisionLibrary
Public Class RegChecker

    Private regFieldList As New Dictionary(Of String, String)


    Protected Friend Sub New()
    End Sub

    ''' <summary>
    ''' Adds to the context's checker, creating it if needed, not to Me. A RequestFieldName already
    ''' present makes Dictionary.Add throw.
    ''' </summary>
    Sub AddField(ResponseFieldName As String, RequestFieldName As String, context As DecisionMaker)
        If IsNothing(context.m_RegChecker) Then
            context.m_RegChecker = New RegChecker()
        End If
        context.m_RegChecker.regFieldList.Add(RequestFieldName, ResponseFieldName)
    End Sub

    ''' <summary>
    ''' Re-keys each matched entry from the request field name to the response field name and stores
    ''' the request value in it. Re-keying to a name that is already a key throws.
    ''' </summary>
    Sub UpdateRequestValues(context As DecisionMaker)
        Dim key As String
        For Each p As SqlParameter In context.m_RequestParameters
            If regFieldList.ContainsKey(p.ParameterName) Then
                key = regFieldList(p.ParameterName)
                regFieldList.Add(key, p.Value)
                regFieldList.Remove(p.ParameterName)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Parameters without an entry are ignored, so an empty list or no overlap returns True. The
    ''' first mismatch returns False.
    ''' </summary>
    Function Validate(paramList As List(Of SqlParameter)) As Boolean
        For Each p As SqlParameter In paramList
            If regFieldList.ContainsKey(p.ParameterName) Then
                Dim regFieldRequestValue = regFieldList(p.ParameterName)
                If Not MatchRegField(p.Value, regFieldRequestValue) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    Function Clone() As RegChecker
        Dim clonedRegChecker As New RegChecker
        For Each obj As KeyValuePair(Of String, String) In regFieldList
            clonedRegChecker.regFieldList.Add(obj.Key, obj.Value)
        Next
        Return clonedRegChecker
    End Function

    ''' <summary>
    ''' The expected value may list alternatives separated by backslashes, compared after trimming
    ''' and upper-casing. Example: "ab1\CD2" accepts " cd2 " but not "CD3". Only the whole string is
    ''' trimmed, not each alternative.
    ''' </summary>
    Private Function MatchRegField(ResponseValue As String, RequestValue As String) As Boolean
        RequestValue = RequestValue.Trim.ToUpper
        Dim reglist As String() = RequestValue.Split("\")
        ResponseValue = ResponseValue.Trim.ToUpper
        For i = 0 To reglist.Length - 1
            If ResponseValue = reglist(i) Then Return True
        Next
        Return False
    End Function

End Class
End Namespace
