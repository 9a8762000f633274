' Implements the leaf node of a decision tree, which yields a DecisionResult. The result is either
' fixed in Result or read from a stored procedure called with the request parameters plus the
' node's Operation. Evaluate merges it into the DecisionMaker's saved result by priority, so the
' context carries the best outcome across all evaluated leaves. Columns the procedure returns
' beyond the known ones become extra parameters, which DetailedInfo formatting can reference by
' name.
Imports System.Data.SqlClient
Imports System.Text

Namespace Welsanex.DecisionLibrary
Public Class ResultNode
    Inherits TreeNode

    Dim m_Result As DecisionResult
    Property Result() As DecisionResult
        Get
            Return m_Result
        End Get
        Set(value As DecisionResult)
            m_Result = value
        End Set
    End Property


    Dim m_StoredProcedureName As String
    Property StoredProcedureName() As String
        Get
            Return m_StoredProcedureName
        End Get
        Set(value As String)
            m_StoredProcedureName = value
        End Set
    End Property


    Dim m_Operation As String
    Property Operation() As String
        Get
            Return m_Operation
        End Get
        Set(value As String)
            m_Operation = value
        End Set
    End Property


    Public Overrides Function Evaluate(context As DecisionMaker) As DecisionResult

        Dim result As DecisionResult
        Dim lstParams As New List(Of SqlParameter)
        lstParams.AddRange(context.m_RequestParameters)
        Dim param As New SqlParameter("@Operation", SqlDbType.NVarChar, 50)
        param.Value = m_Operation
        lstParams.Add(param)

        ' An empty or unset procedure name means the node returns its preset Result without
        ' touching the database.
        If StoredProcedureName = "" Then
            result = m_Result
        Else
            result = GetResult(context, lstParams)
        End If

        ' Only a strictly higher priority replaces the saved result, so on a tie the earlier leaf
        ' wins. Example: saved priority 3 and new priority 3 keeps the saved one; new priority 4
        ' replaces it. The return value is the saved result, not necessarily this node's.
        If result.priority > context.m_SavedResult.priority Then
            context.m_SavedResult = result
        End If

        Return context.m_SavedResult

    End Function

    ''' <summary>
    ''' Only the first row is read. Columns are handled in the order the procedure returns them, so
    ''' DetailedInfo can only use extra columns that come before it.
    ''' </summary>
    Private Function GetResult(context As DecisionMaker, params As List(Of SqlParameter)) As DecisionResult

        Using reader As SqlDataReader = Global.DecisionLibrary.gTicket.DAL.SqlHelper.ExecuteReader(context.ConnectionString, m_StoredProcedureName, params.ToArray)

            Dim fieldName As String
            Dim observedParam As SqlParameter

            Dim result As New DecisionResult


            ' Unknown fields stay at their defaults, such as 0 priority or Nothing strings, when
            ' the procedure omits those columns.
            If reader.HasRows() Then
                reader.Read()
                For i As Integer = 0 To reader.FieldCount - 1
                    fieldName = reader.GetName(i)
                    Select Case fieldName
                        Case "ValidPayment"
                            result.validPayment = reader.GetBoolean(i)
                        Case "ContraventionId"
                            result.contraventionCode = reader.GetInt32(i)
                        Case "ObservationTime"
                            result.observedMinutes = reader.GetInt32(i)
                        Case "ContraventionPriority"
                            result.priority = reader.GetInt32(i)
                        Case "SummaryInfo"
                            result.summaryInfo = reader.GetString(i)
                        Case "ActionToTake"
                            result.actionToTake = reader.GetString(i)
                        Case "DetailedInfo"
                            If IsDBNull(reader(i)) Then
                                result.detailedInfo = ""
                            Else
                                result.detailedInfo = StringParameterProcessing.FormatDetailedInfo(reader(i), params, context.Locale, Me.NodeName)
                            End If
                        ' Any other column is appended as a parameter named after the column, so
                        ' later placeholders in DetailedInfo can use it.
                        Case Else
                            observedParam = New SqlParameter(fieldName, reader.GetFieldType(i))
                            observedParam.Value = reader(i)
                            params.Add(observedParam)
                    End Select
                Next
            Else
                result.validPayment = False
                result.summaryInfo = "ERROR: No contravention returned by SP"
                result.actionToTake = "Don't Issue PVT"
                result.detailedInfo = $"Call to SP {m_StoredProcedureName}, Operation {Operation} failed. Probably a parameter naming error."
                result.contraventionCode = 0
                result.observedMinutes = 0
                ' Priority -1 is below the zero default of a new DecisionResult.
                result.priority = -1 'So that this default response is returned only if there is no other response, whichever parent node it comes from, as all responses have a priority above this.
            End If


            Return result
        End Using

    End Function

    ''' <summary>
    ''' Result is a structure, so its Clone gives the copy its own values.
    ''' </summary>
    Public Overrides Function Clone() As TreeNode
        Return New ResultNode With {
            .NodeName = Me.NodeName,
            .Result = Me.Result.Clone,
            .StoredProcedureName = Me.StoredProcedureName,
            .Operation = Me.Operation}
    End Function

End Class
End Namespace
