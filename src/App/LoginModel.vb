' Two plain data holders for a login exchange. The request carries an email address and password,
' and the response returns a session identifier, the matching RegisteredUser and a status string.
' Every property only stores and returns its backing field, with no validation, so null or empty
' values pass through unchanged.
Imports Newtonsoft.Json

Public Class GetLoginRequest

    Private _emailAddress As String
    Property emailAddress As String
        Get
            Return _emailAddress
        End Get
        Set(value As String)
            _emailAddress = value
        End Set
    End Property


    Private _password As String
    Property password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

End Class

Public Class GetLoginResponse

    Private _sessionGuid As String
    Property sessionGuid As String
        Get
            Return _sessionGuid
        End Get
        Set(value As String)
            _sessionGuid = value
        End Set
    End Property

    Private _registeredUser As RegisteredUser
    Property registeredUser As RegisteredUser
        Get
            Return _registeredUser
        End Get
        Set(value As RegisteredUser)
            _registeredUser = value
        End Set
    End Property

    ''' <summary>
    ''' Status is free text, and nothing here limits which values it may hold.
    ''' </summary>
    Private _status As String
    Property status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
        End Set
    End Property

End Class
