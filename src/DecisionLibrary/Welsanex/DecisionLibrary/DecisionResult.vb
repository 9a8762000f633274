' Holds one decision outcome. Evaluate in ResultNode compares priority to keep the strongest
' outcome across nodes; the other fields carry the payment verdict, contravention, observed
' minutes and the text shown.
Namespace Welsanex.DecisionLibrary
Public Structure DecisionResult
    Public priority As Integer
    Public validPayment As Boolean
    Public contraventionCode As Integer
    Public actionToTake As String
    Public observedMinutes As Integer
    Public summaryInfo As String
    Public detailedInfo As String

    ''' <summary>
    ''' Copies every field into a new value. String fields share the same immutable instances, so
    ''' the copy is independent.
    ''' </summary>
    Public Function Clone() As DecisionResult

        Return New DecisionResult With {
            .validPayment = Me.validPayment,
            .actionToTake = Me.actionToTake,
            .contraventionCode = Me.contraventionCode,
            .observedMinutes = Me.observedMinutes,
            .priority = Me.priority,
            .summaryInfo = Me.summaryInfo,
            .detailedInfo = Me.detailedInfo
        }

    End Function

End Structure
End Namespace
