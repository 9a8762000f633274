' Defines the abstract base for decision-tree nodes. Each node has a name, evaluates against a
' DecisionMaker context and supplies its own copy through Clone.
Imports System.Data.SqlClient


Namespace Welsanex.DecisionLibrary
Public MustInherit Class TreeNode

    Dim m_nodeName As String
    Public Property NodeName() As String
        Get
            Return m_nodeName
        End Get
        Set(value As String)
            m_nodeName = value
        End Set
    End Property

    Public MustOverride Function Evaluate(context As DecisionMaker) As DecisionResult
    Public MustOverride Function Clone() As TreeNode

End Class
End Namespace
