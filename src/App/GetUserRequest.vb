''' <summary>
''' Class to get user with a given sessionGuid.
''' </summary>
Public Class GetUserRequest

    ''' <summary>
    ''' Kept as a string, so no Guid format check happens when this is built.
    ''' </summary>
    Public Property sessionGuid As String

End Class
