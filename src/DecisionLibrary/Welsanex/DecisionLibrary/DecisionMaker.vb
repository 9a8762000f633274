Imports System.Data.SqlClient

Namespace Welsanex.DecisionLibrary
''' <summary>
''' Holds the decision rules as tree nodes: those evaluated once for the handheld request and those
''' evaluated for each permit, PVT and payment row. One instance is built at start; each request
''' works on its own Clone.
''' </summary>
Public Class DecisionMaker

    Friend m_RequestNodes As New List(Of TreeNode)
    Friend m_PermitNodes As New List(Of TreeNode)
    Friend m_PVTNodes As New List(Of TreeNode)
    Friend m_PaymentNodes As New List(Of TreeNode)
    Friend m_RegChecker As RegChecker
    Friend m_RequestParameters As List(Of SqlParameter)
    Friend m_SavedResult As DecisionResult

    Public Property ConnectionString As String
    Public Property HhRequest As New List(Of SqlParameter)
    Public Property WsPermits As New List(Of List(Of SqlParameter))
    Public Property WsPVTs As New List(Of List(Of SqlParameter))
    Public Property WsPayments As New List(Of List(Of SqlParameter))

    ''' <summary>
    ''' The handheld's locale, taken from the request's @nvLocale parameter.
    ''' </summary>
    Public ReadOnly Property Locale As String
        Get
            For Each p As SqlParameter In HhRequest
                If p.ParameterName = "@nvLocale" Then Return TryCast(p.Value, String)
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Evaluates the request's nodes, then each kind's nodes for every row that the RegChecker
    ''' accepts. The saved result with the highest priority is returned.
    ''' </summary>
    Public Function Evaluate() As DecisionResult
        ' Starts below every priority, so that any node's result is kept.
        m_SavedResult = New DecisionResult With {.priority = Integer.MinValue}
        m_RequestParameters = HhRequest
        If m_RegChecker IsNot Nothing Then m_RegChecker.UpdateRequestValues(Me)

        For Each node As TreeNode In m_RequestNodes
            node.Evaluate(Me)
        Next
        EvaluateRows(WsPermits, m_PermitNodes)
        EvaluateRows(WsPVTs, m_PVTNodes)
        EvaluateRows(WsPayments, m_PaymentNodes)

        Return m_SavedResult
    End Function

    Private Sub EvaluateRows(rows As List(Of List(Of SqlParameter)), nodes As List(Of TreeNode))
        For Each row As List(Of SqlParameter) In rows
            If m_RegChecker Is Nothing OrElse m_RegChecker.Validate(row) Then
                ' A row's parameter takes the place of the request's of the same name, so each name is passed once.
                m_RequestParameters = HhRequest.FindAll(Function(p) Not row.Exists(Function(r) r.ParameterName = p.ParameterName))
                m_RequestParameters.AddRange(row)
                For Each node As TreeNode In nodes
                    node.Evaluate(Me)
                Next
            End If
        Next
    End Sub

    Public Function Clone() As DecisionMaker
        Dim copy As New DecisionMaker With {.ConnectionString = Me.ConnectionString}
        copy.m_RequestNodes = m_RequestNodes.ConvertAll(Function(n) n.Clone())
        copy.m_PermitNodes = m_PermitNodes.ConvertAll(Function(n) n.Clone())
        copy.m_PVTNodes = m_PVTNodes.ConvertAll(Function(n) n.Clone())
        copy.m_PaymentNodes = m_PaymentNodes.ConvertAll(Function(n) n.Clone())
        If m_RegChecker IsNot Nothing Then copy.m_RegChecker = m_RegChecker.Clone()
        Return copy
    End Function

End Class
End Namespace
