''' <summary>
''' Response of user API. Contains response code and registered user obj
''' </summary>
Public Class GetUserResponse

    Public Property registeredUser As RegisteredUser

    ''' <summary>
    ''' status and statusMessage are plain strings, unlike the ResponseCode enum used elsewhere.
    ''' </summary>
    Public Property status As String

    Public Property statusMessage As String

End Class
