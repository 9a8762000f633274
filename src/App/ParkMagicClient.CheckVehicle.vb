' Checks a vehicle with ParkMagic, first by registration and then, if that gives NOT_FOUND while
' doBarcodeCheck is set and a barcode exists, by barcode. Each attempt stores the request in
' parkingCheckRequest, posts it as XML through the HttpClient kept in application state under
' "parkMagicClient", and parses the reply with ProcessResponse. Failures are logged through
' errorHandler and returned as EXCEPTION rather than thrown.
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Text
Imports System.Net.Http.Headers
Imports System.Xml
Imports System.Web

''' <summary>
''' Client Class for ParkMagic Parking System
''' </summary>
Partial Public Class ParkMagicClient

    Inherits ParkingSystemClient

    ''' <summary>
    ''' Check if given vehicle is parked with ParkMagic.
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        Dim response As ParkingPaymentResponse = Await InvokeParkMagic(request.RegNumber, request)

        ' Only a NOT_FOUND on the registration triggers the barcode retry; an EXCEPTION result is
        ' returned as is.
        If response.response_code = ResponseCode.NOT_FOUND And doBarcodeCheck AndAlso request.Barcode IsNot Nothing Then

            ' The barcode result replaces the registration result outright, even when it is also
            ' NOT_FOUND.
            response = Await InvokeParkMagic(request.Barcode, request)

        End If

        Return response

    End Function

    ''' <summary>
    ''' Posts a check request for the given search value to the ParkMagic API.
    ''' </summary>
    Private Async Function InvokeParkMagic(searchValue As String, request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        parkingCheckRequest = request

        ' The empty URI in PostAsync sends the request to the client's configured base address.
        Dim client As HttpClient = CType(application("parkMagicClient"), HttpClient)
        Dim paymentResponse As ParkingPaymentResponse = New ParkingPaymentResponse()

        Try

            Dim xmlRequest As XmlDocument = EncodeRequest(searchValue, request)
            ' DocumentElement.OuterXml sends only the root element, leaving out any XML
            ' declaration.
            Dim content As StringContent = New StringContent(xmlRequest.DocumentElement.OuterXml, Encoding.UTF8, "application/xml")

            Dim response As HttpResponseMessage = Await client.PostAsync("", content)

            If response.IsSuccessStatusCode Then

                Dim responseContent As String = Await response.Content.ReadAsStringAsync()
                paymentResponse = ProcessResponse(responseContent)

            Else

                errorHandler.BuildLogString("Error invoking the ParkMagic API: Status " & response.StatusCode.ToString())
                errorHandler.ProcessError("ParkMagic")
                ' A non-success status is reported like an exception, with the reason phrase as
                ' the message.
                paymentResponse.response_code = ResponseCode.EXCEPTION
                paymentResponse.response_message = response.ReasonPhrase

            End If

        Catch ex As Exception

            ' Any throw, including one from EncodeRequest or ProcessResponse, ends here, so the
            ' caller receives EXCEPTION instead of an exception.
            errorHandler.BuildLogString("Error invoking the ParkMagic API: " & ex.ToString())
            errorHandler.ProcessError("ParkMagic", ex)
            paymentResponse.response_code = ResponseCode.EXCEPTION
            paymentResponse.response_message = ex.Message

        End Try

        Return paymentResponse

    End Function

End Class
