''' <summary>
''' Asks the HHQuery web service whether a handheld's ticket range is allocated to the user and
''' organisation.
''' </summary>
Public Class TicketRangeAllocation

    Public Function ValidateTicketRangeAllocation(request As HHQuery.ValidateTicketRangeRequest) As HHQuery.ValidateTicketRangeResponse
        Dim client As New HHQuery.HHQueryWS
        Return client.ValidateTicketRangeAllocation(request)
    End Function

End Class
