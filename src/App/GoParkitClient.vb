Imports System.Configuration
Imports System.Web
Imports System.Net.Http
Imports System.Data.SqlClient

''' <summary>
''' Class that performs Check Vehicle for GoParkit.
''' </summary>
Public Class GoParkitClient

    Inherits ParkingSystemClient

    ''' <summary>
    ''' Hands the application state and error handler to the base class. CheckVehicleAsync reads its
    ''' HttpClient and account from that state, so ReadConfig must have filled it before any check
    ''' runs.
    ''' </summary>
    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' Logs in with the account, then searches the valid tickets of the given vehicle; each ticket
    ''' found is one row.
    ''' </summary>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        ' This is the one client that ReadConfig stores for the whole application, shared by every
        ' check. Its BaseAddress resolves the relative "login" and "parkingtickets/search" paths.
        Dim client As HttpClient = CType(application("GoParkitClient"), HttpClient)
        ' The list starts empty rather than Nothing, so the Count test below works when no ticket
        ' is found, and a failed call still returns an empty list.
        Dim paymentResponse As New ParkingPaymentResponse With {.responseList = New List(Of List(Of SqlParameter))}

        Try

            ' Each check logs in again with the cached account and uses the session that comes
            ' back, so no session is kept between checks.
            Dim login As New GetLoginRequest With {
                .emailAddress = CStr(application("GoParkitEmail")),
                .password = CStr(application("GoParkitPassword"))
            }
            Dim loginResponse As HttpResponseMessage = Await client.PostAsJsonAsync("login", login)
            ' A non-success status, such as a rejected password, throws here. The Catch turns it
            ' into EXCEPTION before the search is sent.
            loginResponse.EnsureSuccessStatusCode()
            Dim session As GetLoginResponse = Await loginResponse.Content.ReadAsAsync(Of GetLoginResponse)()

            ' The session guid from the login ties the search to that login. validTicketsOnly
            ' leaves filtering to the service, so every returned ticket becomes a row.
            Dim search As New SearchParkingTicketRequest With {
                .registrationNumber = request.RegNumber,
                .validTicketsOnly = True,
                .sessionGuid = session.sessionGuid
            }
            Dim searchResponse As HttpResponseMessage = Await client.PostAsJsonAsync("parkingtickets/search", search)
            searchResponse.EnsureSuccessStatusCode()
            Dim tickets As SearchParkingTicketResponse = Await searchResponse.Content.ReadAsAsync(Of SearchParkingTicketResponse)()

            ' A reply with no items is treated like an empty one and ends as NOT_FOUND.
            If tickets.items IsNot Nothing Then
                For Each ticket As Item In tickets.items
                    ' Marking the value as UTC makes ToLocalTime shift it into the server's time
                    ' zone, whatever kind the deserializer gave it.
                    Dim startTime As Date = Date.SpecifyKind(ticket.utcStart, DateTimeKind.Utc).ToLocalTime()
                    Dim row As New List(Of SqlParameter)
                    row.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, ticket.car.registrationNumber))
                    row.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, startTime))
                    ' Expiry is the local start plus the ticket's duration in minutes. For
                    ' example, a 90-minute ticket expires 90 minutes after its converted start.
                    row.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, startTime.AddMinutes(ticket.duration)))
                    row.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, ticket.zone))
                    ' The tariff is the fixed value "N" on every row.
                    row.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
                    paymentResponse.responseList.Add(row)
                Next
            End If

            ' OK needs at least one row. An empty or absent item list gives NOT_FOUND.
            If paymentResponse.responseList.Count > 0 Then
                errorHandler.BuildLogString("GoParkit API returned data for '" & request.RegNumber & "'")
                paymentResponse.response_code = ResponseCode.OK
            Else
                errorHandler.BuildLogString("GoParkit API, no data found for '" & request.RegNumber & "'")
                paymentResponse.response_code = ResponseCode.NOT_FOUND
            End If

        Catch ex As Exception

            ' Any failure in the login, the search or reading a body is logged in full here. The
            ' caller sees only ex.Message.
            errorHandler.BuildLogString("Error invoking the GoParkit API: " & ex.ToString())
            errorHandler.ProcessError("GoParkit", ex)
            paymentResponse.response_code = ResponseCode.EXCEPTION
            paymentResponse.response_message = ex.Message

        End Try

        ' Failures inside the Try come back as the EXCEPTION code instead of a thrown exception.
        Return paymentResponse

    End Function

    ''' <summary>
    ''' Caches the URL, the account and one shared HttpClient in application state under the keys
    ''' that DisposeOfConnection reads.
    ''' </summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)

        Dim url As String = CType(configReader.GetValue("GoParkitUrl", GetType(String)), String)
        application("GoParkitUrl") = url
        application("GoParkitEmail") = CType(configReader.GetValue("GoParkitEmail", GetType(String)), String)
        application("GoParkitPassword") = CType(configReader.GetValue("GoParkitPassword", GetType(String)), String)

        ' Reuses the other client's factory, so this client also gets the JSON Accept header and
        ' the process-wide connection settings.
        application("GoParkitClient") = ParkByTextClient.CreateClient(url)

    End Sub

End Class
