''' <summary>
''' Class to indicate response of Parking ticket api.
''' </summary>
Public Class SearchParkingTicketResponse

    Public Property maxAllowedSize As Integer

    Public Property maxSizeReached As Boolean

    Public Property items As List(Of Item)

    ''' <summary>
    ''' Status is a free string here, not the ResponseCode enum.
    ''' </summary>
    Public Property status As String

End Class
