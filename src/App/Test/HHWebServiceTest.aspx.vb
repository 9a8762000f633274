' Exercises the handheld ticket-range validation web service: a button click builds a request from
' three text boxes, sends it, and shows either the returned valid value or the error message in
' lblResult.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class Test_HHWebServiceTest
    Inherits System.Web.UI.Page

    Protected Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click

        Dim oClient As New HHQuery.HHQueryWS
        Dim oRequest As New HHQuery.ValidateTicketRangeRequest
        Dim oResultData As HHQuery.ValidateTicketRangeResponse

        Try
            oRequest.handheldid = txtHandHeldId.Text
            oRequest.userloginname = txtAttendantName.Text
            ' CInt throws on empty or non-numeric text, so the general Exception handler reports
            ' it and the service is never called.
            oRequest.organisationid = CInt(txtOrganisationId.Text)

            oResultData = oClient.ValidateTicketRangeAllocation(oRequest)


            If IsNothing(oResultData.valid) Then
                lblResult.Text = "Empty valid response received !!"
            Else
                lblResult.Text = oResultData.valid
            End If

        Catch ex As Web.Services.Protocols.SoapException
            ' This handler must come before the general Exception one, because VB uses the first
            ' Catch whose type matches.
            lblResult.Text = "SOAP Error: " & ex.Message
        Catch ex As Exception
            lblResult.Text = "Exception: " & ex.Message
        End Try

    End Sub
End Class
