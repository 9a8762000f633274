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

    ''' <summary>
    ''' CheckVehicleAsync reads the client and credentials from the application state passed here,
    ''' so ReadConfig must have run first.
    ''' </summary>
    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' Check if given vehicle is parked with Park By Text.
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        ' The key must match the one ReadConfig writes. Otherwise the cast gives Nothing.
        Dim client As HttpClient = CType(application("PayByTextClient"), HttpClient)
        ' An empty list, not Nothing, so NOT_FOUND can be told apart from a failure by the
        ' response code alone.
        Dim paymentResponse As New ParkingPaymentResponse With {.responseList = New List(Of List(Of SqlParameter))}

        Try

            ' Escaping keeps a plate with spaces or "&" inside the single query value. For
            ' example, "AB 12" is sent as "AB%2012".
            Dim message As New HttpRequestMessage(HttpMethod.Get, "parkings?carReg=" & Uri.EscapeDataString(request.RegNumber))
            ' Credentials are read from application state on every call, not when the client is
            ' built. A value changed after ReadConfig therefore takes effect on the next check.
            Dim rawCreds As String = String.Format("{0}:{1}", application("PayByTextUserName"), application("PayByTextPassWord"))
            ' The Basic header goes on this message only, so the shared client's default headers
            ' never carry credentials.
            message.Headers.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(rawCreds)))

            Dim response As HttpResponseMessage = Await client.SendAsync(message)
            ' A non-success status, such as rejected credentials, throws into the Catch and gives
            ' EXCEPTION.
            response.EnsureSuccessStatusCode()
            ' The body is read as a JSON array. An empty array produces no rows and ends as
            ' NOT_FOUND.
            Dim parkings As List(Of PayByTextResponse) = Await response.Content.ReadAsAsync(Of List(Of PayByTextResponse))()

            For Each parking As PayByTextResponse In parkings
                Dim row As New List(Of SqlParameter)
                row.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, parking.carReg))
                ' Start and expiry are passed on as the service returns them, with no time-zone
                ' conversion.
                row.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, parking.fromDateTime))
                row.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, parking.toDateTime))
                row.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, parking.locationCode))
                row.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
                paymentResponse.responseList.Add(row)
            Next

            ' One or more parkings give OK. None gives NOT_FOUND.
            If paymentResponse.responseList.Count > 0 Then
                errorHandler.BuildLogString("PayByText API returned data for '" & request.RegNumber & "'")
                paymentResponse.response_code = ResponseCode.OK
            Else
                errorHandler.BuildLogString("PayByText API, no data found for '" & request.RegNumber & "'")
                paymentResponse.response_code = ResponseCode.NOT_FOUND
            End If

        Catch ex As Exception

            ' The full exception goes to the log. Only its message is returned in
            ' response_message.
            errorHandler.BuildLogString("Error invoking the PayByText API: " & ex.ToString())
            errorHandler.ProcessError("PayByText", ex)
            paymentResponse.response_code = ResponseCode.EXCEPTION
            paymentResponse.response_message = ex.Message

        End Try

        ' Errors raised inside the Try are returned as EXCEPTION, not thrown to the caller.
        Return paymentResponse

    End Function

#Region "Helpers"

    ''' <summary>
    ''' Caches the URL, credentials and one shared HttpClient in application state under the keys
    ''' that DisposeOfConnection reads.
    ''' </summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)

        Dim url As String = CType(configReader.GetValue("PayByTextUrl", GetType(String)), String)

        ' Stored alongside the client so the configured address stays readable from application
        ' state.
        application("PayByTextUrl") = url

        'store username and password in memory
        application("PayByTextUserName") = CType(configReader.GetValue("PayByTextUserName", GetType(String)), String)
        application("PayByTextPassWord") = CType(configReader.GetValue("PayByTextPassWord", GetType(String)), String)

        ' Built once here and reused by every request; DisposeOfConnection releases it under the
        ' same key.
        application("PayByTextClient") = CreateClient(url)

    End Sub

    ''' <summary>
    ''' Also called by GoParkitClient.ReadConfig, so any change here alters both clients.
    ''' </summary>
    Public Shared Function CreateClient(url As String) As HttpClient

        ' These ServicePointManager settings are process-wide, so they change every outgoing
        ' connection in the app domain, not just this client.
        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.DefaultConnectionLimit = 9999
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

        ' Relative request paths resolve against BaseAddress by URI rules. A base of ".../api/"
        ' plus "login" gives ".../api/login", while ".../api" plus "login" gives ".../login". An
        ' invalid or relative url throws UriFormatException during ReadConfig.
        Dim client = New HttpClient() With {
             .BaseAddress = New Uri(url)
        }

        ' Every request from this client asks for JSON, which the ReadAsAsync calls then parse.
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        ' The caller owns the client and keeps it in application state for reuse.
        Return client
    End Function

#End Region

End Class
