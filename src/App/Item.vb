''' <summary>
''' Represents each item returned by the ParkingTickets API response.
''' </summary>
Public Class Item

    ''' <summary>
    ''' Two identifiers are carried: this integer id and the string publicId further down.
    ''' </summary>
    Public Property id As Integer

    Public Property utcStart As Date

    Public Property duration As Integer

    Public Property address As String

    Public Property latitude As Double

    Public Property longitude As Double

    ''' <summary>
    ''' Nested objects; their fields come from the Car, TotalCost and CostPerHour types.
    ''' </summary>
    Public Property car As Car

    Public Property totalCost As TotalCost

    Public Property costPerHour As CostPerHour

    Public Property comments As String

    Public Property zone As String

    ''' <summary>
    ''' Same Integer type as RegisteredUser.personId.
    ''' </summary>
    Public Property personId As Integer

    Public Property publicId As String

    Public Property ticketType As String

End Class
