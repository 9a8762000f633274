' Client for parking checks that exposes the task-based CheckVehicleAsync through the Begin/End
' asynchronous pattern, and supplies helpers for SQL parameters and Unix timestamps. The
' constructor keeps the HttpApplicationState and IErrorHandler in protected fields.
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports System.Configuration
Imports System.Web

Partial Public Class ParkingSystemClient
    Protected application As HttpApplicationState
    Protected errorHandler As IErrorHandler

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        Me.application = application
        Me.errorHandler = errorHandler
    End Sub

    ' ReadConfig needs to run before application starts and must be executed in global_asax sub application-start
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)

    End Sub


    Public Overridable Function BeginCheckVehicle(request As ParkingCheckRequest, ac As AsyncCallback, state As Object) As IAsyncResult
        Return CheckVehicleAsync(request).AsApm(ac, state)
    End Function

    Public Overridable Function EndCheckVehicle(ar As IAsyncResult) As ParkingPaymentResponse
        ' The IAsyncResult must actually be a Task(Of ParkingPaymentResponse), otherwise
        ' DirectCast throws InvalidCastException.
        Dim task = DirectCast(ar, Task(Of ParkingPaymentResponse))
        ' Result blocks until the task completes, and rethrows any failure wrapped in an
        ' AggregateException.
        Return task.Result
    End Function

#Region "Utility Functions"

    Protected Function AddSqlParameter(name As String, dbType As SqlDbType, value As Object) As SqlParameter
        Dim result As SqlParameter = Nothing
        result = New SqlParameter(name, dbType)
        result.Value = value
        Return result
    End Function

    Public Shared Function UnixTimeStampToDateTime(unixTimestamp As Long) As DateTime
        ' Unix timestamp is seconds past epoch
        Dim dtDateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        ' Example: 86400 gives 2 January 1970 00:00 UTC. That is then converted to the server's
        ' local zone, so the returned Kind is Local.
        dtDateTime = dtDateTime.AddSeconds(unixTimestamp).ToLocalTime()
        Return dtDateTime
    End Function

#End Region

End Class
