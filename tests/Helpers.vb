Imports System.Configuration
Imports System.Reflection

' The tests share HttpContext.Current and the running stand-ins, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Takes what a parking client reports, in place of VehicleCheck; the tests read the response.
''' </summary>
Public Class SilentErrorHandler
    Implements IErrorHandler

    Public Sub ProcessError(serviceName As String, Optional exception As Exception = Nothing, Optional reason As String = Nothing) Implements IErrorHandler.ProcessError
    End Sub

    Public Sub BuildLogString(message As String) Implements IErrorHandler.BuildLogString
    End Sub

    Public Sub BuildLogString(message As String, writeTimestamp As Boolean) Implements IErrorHandler.BuildLogString
    End Sub

End Class

''' <summary>
''' Building an HttpContext or a web service proxy switches Mono's configuration readers to
''' web.config files for good; a test class inheriting this puts back the test assembly's
''' configuration after each test.
''' </summary>
Public MustInherit Class KeepsTestConfiguration
    Implements IDisposable

    Private Shared ReadOnly ConfigSystem As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
    Private ReadOnly savedConfigSystem As Object = ConfigSystem.GetValue(Nothing)

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ConfigSystem.SetValue(Nothing, savedConfigSystem)
    End Sub

End Class

Module Helpers

    Public ReadOnly ConnectionString As String = ConfigurationManager.AppSettings("decisionLibraryConnString")

    ''' <summary>
    ''' A fresh application state, as the host gives Application_Start.
    ''' </summary>
    Public Function NewApplicationState() As HttpApplicationState
        Return CType(Activator.CreateInstance(GetType(HttpApplicationState), True), HttpApplicationState)
    End Function

    ''' <summary>
    ''' Reads the client's settings and runs one check the way VehicleCheck does.
    ''' </summary>
    Public Function CheckWith(clientType As String, request As ParkingCheckRequest, Optional configure As Action(Of HttpApplicationState) = Nothing) As ParkingPaymentResponse
        Dim application = NewApplicationState()
        application("decisionLibraryConnString") = ConnectionString
        ParkingClientFactory.ReadParkingClientConfig(clientType, application, New AppSettingsReader())
        If configure IsNot Nothing Then configure(application)
        Dim client = ParkingClientFactory.GetParkingClient(clientType, application, New SilentErrorHandler())
        Dim ar = client.BeginCheckVehicle(request, Nothing, Nothing)
        ar.AsyncWaitHandle.WaitOne(60000)
        Return client.EndCheckVehicle(ar)
    End Function

    Public Function Request(plate As String, Optional barcode As String = Nothing, Optional warden As String = "John Smith", Optional organisation As Integer = 1) As ParkingCheckRequest
        Return New ParkingCheckRequest(plate, barcode, warden, 12, organisation)
    End Function

    Public Function Value(row As List(Of SqlParameter), name As String) As Object
        Return row.First(Function(p) p.ParameterName = name).Value
    End Function

    ''' <summary>
    ''' The folder that holds Backend.sln.
    ''' </summary>
    Public Function RepositoryRoot() As String
        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(folder.FullName, "Backend.sln"))
            folder = folder.Parent
        End While
        Return folder.FullName
    End Function

End Module
