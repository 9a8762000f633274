Imports System.Configuration
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net
Imports System.Data.SqlClient

''' <summary>
''' Class that performs Check Vehicle for Park By Text.
''' </summary>
Public Class ParkByTextClient

    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' Check if given vehicle is parked with Park By Text.
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        Return New ParkingPaymentResponse With {.response_code = CType(ResponseCode.NOT_FOUND, String), .responseList = New List(Of List(Of SqlParameter))}

    End Function

#Region "Helpers"

    ''' <summary>
    ''' Caches the URL, credentials and one shared HttpClient in application state under the keys
    ''' that DisposeOfConnection reads.
    ''' </summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)

        Dim url As String = CType(configReader.GetValue("PayByTextUrl", GetType(String)), String)

        application("PayByTextUrl") = url

        'store username and password in memory
        application("PayByTextUserName") = CType(configReader.GetValue("PayByTextUserName", GetType(String)), String)
        application("PayByTextPassWord") = CType(configReader.GetValue("PayByTextPassWord", GetType(String)), String)

        ' Built once here and reused by every request; DisposeOfConnection releases it under the
        ' same key.
        application("PayByTextClient") = CreateClient(url)

    End Sub

    Public Shared Function CreateClient(url As String) As HttpClient

        ' These ServicePointManager settings are process-wide, so they change every outgoing
        ' connection in the app domain, not just this client.
        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.DefaultConnectionLimit = 9999
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

        Dim client = New HttpClient() With {
             .BaseAddress = New Uri(url)
        }

        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return client
    End Function

#End Region

End Class
