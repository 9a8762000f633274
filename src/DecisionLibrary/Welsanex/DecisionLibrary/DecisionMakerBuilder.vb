Imports System.Xml

Namespace Welsanex.DecisionLibrary
''' <summary>
''' Builds a DecisionMaker from a rules file: a Request, Permits, PVTs and Payments section of
''' ResultNode elements, and RegistrationFields pairing a row's field with the request's.
''' </summary>
Public Class DecisionMakerBuilder

    Public Shared Function Build(rulesFile As String) As DecisionMaker
        Dim maker As New DecisionMaker
        Dim doc As New XmlDocument
        doc.Load(rulesFile)

        AddNodes(doc, "Request", maker.m_RequestNodes)
        AddNodes(doc, "Permits", maker.m_PermitNodes)
        AddNodes(doc, "PVTs", maker.m_PVTNodes)
        AddNodes(doc, "Payments", maker.m_PaymentNodes)

        For Each field As XmlElement In doc.SelectNodes("/DecisionRules/RegistrationFields/Field")
            Call New RegChecker().AddField(field.GetAttribute("response"), field.GetAttribute("request"), maker)
        Next

        Return maker
    End Function

    ''' <summary>
    ''' A node with a storedProcedure attribute reads its result from that procedure; any other
    ''' node gives the fixed result in its attributes.
    ''' </summary>
    Private Shared Sub AddNodes(doc As XmlDocument, section As String, nodes As List(Of TreeNode))
        For Each e As XmlElement In doc.SelectNodes("/DecisionRules/" & section & "/ResultNode")
            Dim node As New ResultNode With {.NodeName = e.GetAttribute("name")}
            If e.HasAttribute("storedProcedure") Then
                node.StoredProcedureName = e.GetAttribute("storedProcedure")
                node.Operation = e.GetAttribute("operation")
            Else
                node.Result = New DecisionResult With {
                    .priority = CInt(e.GetAttribute("priority")),
                    .validPayment = CBool(e.GetAttribute("validPayment")),
                    .contraventionCode = Val(e.GetAttribute("contraventionCode")),
                    .actionToTake = e.GetAttribute("actionToTake"),
                    .observedMinutes = Val(e.GetAttribute("observedMinutes")),
                    .summaryInfo = e.GetAttribute("summaryInfo"),
                    .detailedInfo = e.GetAttribute("detailedInfo")
                }
            End If
            nodes.Add(node)
        Next
    End Sub

End Class
End Namespace
