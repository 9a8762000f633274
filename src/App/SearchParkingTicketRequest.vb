''' <summary>
''' Class to get parking tickets for a given user.
''' </summary>
Public Class SearchParkingTicketRequest

    Public Property registrationNumber As String

    Public Property basedOnExpiry As Boolean

    Public Property validTicketsOnly As Boolean

    Public Property numDaysHistory As Integer

    ''' <summary>
    ''' Held as a plain string, like GetUserRequest.sessionGuid, so no Guid format check applies.
    ''' </summary>
    Public Property sessionGuid As String

End Class
