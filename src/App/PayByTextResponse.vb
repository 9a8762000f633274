''' <summary>
''' One parking record: registration, location code and the from–to time window.
''' </summary>
Public Class PayByTextResponse

    Public Property id As Integer

    Public Property locationCode As String

    Public Property carReg As String

    Public Property fromDateTime As Date

    Public Property toDateTime As Date

End Class
