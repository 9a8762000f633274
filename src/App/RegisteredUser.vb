''' <summary>
''' Class used in Params user API usage. Returns the registeredUser object and response_code
''' </summary>
Public Class RegisteredUser

    Public Property firstName As String

    Public Property lastName As String

    Public Property fullName As String

    ''' <summary>
    ''' Details are free strings; no format check on email or mobile happens in this class.
    ''' </summary>
    Public Property emailAddress As String

    Public Property mobileNumber As String

    Public Property balance As Balance

    Public Property personId As Integer

    Public Property cars As List(Of Car)

    ''' <summary>
    ''' Entries are typed Object, so callers must cast or inspect each element themselves.
    ''' </summary>
    Public Property parkingTickets As List(Of Object)

    Public Property creditCards As List(Of Object)

    Public Property roles As Integer

    Public Property organizations As List(Of Organization)

End Class
