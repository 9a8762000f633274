Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web
Imports System.Xml.Serialization

Imports System.IO
Imports System.Net.Sockets

Imports System.Data.SqlClient


''' <summary>
''' Client to connect to the Payzone system.
''' </summary>
Public Class PayZoneClient
    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    ''' <summary>
    ''' Check if a car in the Payzone system.
    ''' </summary>
    ''' <param name="request">The parking check request, containing a license plate.</param>
    ''' <returns>A parking response, depending on the result that is found in Payzone.</returns>
    ''' <remarks>The complete Payzone system protocol has 20 messages that can be sent
    ''' to the system. However we implmented only one: to check for vehicles that might
    ''' have paid for parking across our borders. So, only 1 passanger in Payzone is used.
    ''' It is called the TAG checkout.
    ''' </remarks>
    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        errorHandler.BuildLogString("Preparing the Payzone API request")

        'Get credentials based on organisation to get correct api url
        Dim payzoneCredentials As PayZoneCredentialsResponse = GetPayZoneCredentialsByOrganisation(request.OrganisationId)
        ' GetPayZoneCredentialsByOrganisation does not throw. When no row is found or the query
        ' fails it returns Valid False with the reason in Message, which fails the check here.
        If Not payzoneCredentials.Valid Then Throw New ApplicationException(payzoneCredentials.Message)
        errorHandler.BuildLogString("Credentials found for organisation=" & payzoneCredentials.OrganisationName)

        ' The request goes to the scheme, host and port of the organisation's stored URL.
        Dim payzoneUri As New Uri(payzoneCredentials.PayZoneUrl)

        ' Serialize request
        errorHandler.BuildLogString("Serializing request to XML")
        Dim requestXml As String = EncodeParkingRequest(request)
        errorHandler.BuildLogString("Serialized request: " & requestXml)

        ' Build request and send
        errorHandler.BuildLogString("Sending the Payzone request")


        Dim result As String = Await SendRequestAsync(payzoneUri, payzoneCredentials, requestXml)
        errorHandler.BuildLogString("Request XML: " & requestXml)
        errorHandler.BuildLogString("Response data: " & result)


        ' Deserialize response
        errorHandler.BuildLogString("Deserializing response to Payzone response object")
        Dim response As ParkingPaymentResponse = Me.MapResponse(Me.DecodeParkingResponse(result))

        ' Return results to rest api client
        errorHandler.BuildLogString("Deserializing final response object")
        Return response
    End Function

    ''' <summary>
    ''' Takes the parking check request and encodes it 
    ''' </summary>
    ''' <param name="parkRequest">The parking check request.</param>
    ''' <returns>A string which represents the xml request to send to the Payzone system.</returns>
    ''' <remarks>The request consists of two parts: the header and the body.
    ''' The header contains system/request information and the body contains
    ''' the actual request. They are different classes but are not used alone,
    ''' only combined into the Request class.
    ''' Only the check request if used, the rest of the system protocol is ignored.</remarks>
    Private Function EncodeParkingRequest(parkRequest As ParkingCheckRequest) As String


        Dim payRequest As New PayzoneRequest
        ' Add extra info to request
        payRequest.PlateNumber = parkRequest.RegNumber
        payRequest.Barcode = parkRequest.Barcode
        ' The Long id is stored as text and can be negative, so the requestId element may start
        ' with "-".
        payRequest.RequestId = GenerateId()
        payRequest.ProductId = Me.application("PayzoneProductId")
        payRequest.ClientId = Me.application("PayzoneClientId")

        ' Create the XmlSerializer
        Dim xmlNspace As New XmlSerializerNamespaces()
        ' The empty prefix and namespace pair stops XmlSerializer from writing the xmlns:xsi and
        ' xmlns:xsd declarations on the root element.
        xmlNspace.Add("", "")

        Dim xser As XmlSerializer = New XmlSerializer(GetType(PayzoneRequest), {GetType(PayzoneHeader), GetType(PayzoneBody), GetType(ValidatePark)})
        ' A plain StringWriter reports UTF-16, which would go into the XML declaration. This
        ' writer makes the declaration say utf-8, matching the UTF-8 bytes StringContent sends.
        Dim sw As New StringWriterUTF8

        ' Serialize the class, and close the TextWriter.
        xser.Serialize(sw, payRequest, xmlNspace)
        sw.Close()
        ' The builder stays readable after Close, so the text is taken from it here.
        Dim value As StringBuilder = sw.GetStringBuilder()
        Dim result = RemoveSpaceBetweenElements(value.ToString())
        Return result
    End Function

    Private Async Function SendRequestAsync(payzoneUri As Uri, credentials As PayZoneCredentialsResponse, requestXml As String) As Task(Of String)
        Dim output As String

        ' Setting up the http client to the target address
        Dim client As HttpClient = CreateClient(payzoneUri.GetLeftPart(UriPartial.Authority) & "/")

        ' Setup the basic authorization header with the organisation's credentials
        Dim authenticationString As String = credentials.Username & ":" & credentials.Password
        ' ASCII encoding turns any non-ASCII character in the user name or password into '?'. For
        ' example, "user:pass" encodes to "dXNlcjpwYXNz".
        Dim base64EncodedAuthenticationString As String = Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(authenticationString))
        client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", base64EncodedAuthenticationString)

        ' Setup the request to do the POST
        Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, "paymentsource/")
        ' StringContent encodes the text as UTF-8 and sets text/plain with a charset. The next
        ' line replaces that with plain text/xml, without a charset parameter.
        request.Content = New StringContent(requestXml)
        request.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("text/xml")

        ' Do the POST
        Dim requestTask As Task(Of HttpResponseMessage) = client.SendAsync(request)
        Dim response As HttpResponseMessage = Await requestTask
        ' The status code is not checked. Whatever body comes back goes to DecodeParkingResponse,
        ' which throws if it is not the expected response XML.
        output = Await response.Content.ReadAsStringAsync()

        ' The raw body is returned as text; decoding happens in the caller.
        Return output
    End Function

    ''' <summary>
    ''' This method gets the response and deserializes it to the Payzone response class.
    ''' </summary>
    ''' <param name="response"></param>
    ''' <returns></returns>
    Private Function DecodeParkingResponse(response As String) As PayzoneResponse
        Dim xser As XmlSerializer = New XmlSerializer(GetType(PayzoneResponse), {GetType(ResponseHeader), GetType(ResponseBody), GetType(ResponseParkTag)})
        Dim reader As StringReader = New StringReader(response)
        ' Element names are case-sensitive, and the root must be "response", or Deserialize
        ' throws.
        Dim payResponse As PayzoneResponse = CType(xser.Deserialize(reader), PayzoneResponse)
        Return payResponse
    End Function

    ''' <summary>
    ''' Maps the Payzone response on the generic parking payment response.
    ''' </summary>
    ''' <param name="response">The Payzone response to be mapped.</param>
    ''' <returns>The generic parking payment response, which is the same as the response
    ''' of the other systems (REX, QMatic and Mobile Transaction).</returns>
    ''' <remarks>It sets up the system specific and generic values and returns a
    ''' properly populated ParkingPaymentResponse object.</remarks>
    Private Function MapResponse(response As PayzoneResponse) As ParkingPaymentResponse
        Dim resp As New ParkingPaymentResponse()
        ' ResponseCode is a String, so it is converted to a number for this test: "0" and "00"
        ' both count as success, and non-numeric text throws InvalidCastException.
        If response.header.ResponseCode = 0 Then
            resp.response_code = ResponseCode.OK
            'Build the response data
            resp.responseList = New List(Of List(Of SqlParameter))()
            Dim data As List(Of SqlParameter) = New List(Of SqlParameter)
            ' A success yields exactly one row of parameters. Their names carry the @nv prefix
            ' even for the DateTime values.
            data.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, response.body.parktag.NumberPlate))
            '2018-06-30 16:39:59.000
            Dim EndDateTime As Date = UnixTimeStampToDateTime(response.body.parktag.Expirytime)
            Dim StartDateTime As Date = UnixTimeStampToDateTime(response.body.parktag.StartTime)
            data.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, EndDateTime))
            data.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, StartDateTime))
            data.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, response.body.parktag.ZoneName))
            data.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
            resp.responseList.Add(data)
            errorHandler.BuildLogString("Payzone API returned data for '" & response.body.parktag.NumberPlate & "'")
        ElseIf response.header.ResponseCode = 312 Or response.header.ResponseCode = 316 Then
            resp.response_code = ResponseCode.NOT_FOUND
            resp.response_message = response.header.errorMessage
            errorHandler.BuildLogString("Payzone API: No payment found.")
        Else
            ' Any other code, including unknown ones, maps to EXCEPTION.
            resp.response_code = ResponseCode.EXCEPTION
            resp.response_message = response.header.errorMessage
            errorHandler.BuildLogString("Error invoking the Payzone API: Status " & response.header.errorMessage)
        End If
        Return resp
    End Function

    ''' <summary>
    ''' This method builds a one-line request without comments.
    ''' </summary>
    ''' <param name="xmlSource"></param>
    ''' <returns></returns>
    ''' <remarks>Payzone does not like a multiline serialized XML, for some reason
    ''' they don't make their own modifications to the string or the body cannot
    ''' be parsed and therefore they return an error value. So, to avoid it, the request
    ''' is made in a single line.</remarks>
    Private Function RemoveSpaceBetweenElements(ByVal xmlSource As String) As String
        Dim output As StringBuilder = New System.Text.StringBuilder()
        Dim whiteSpaceNext As Boolean = False

        ' Whitespace right after a '>' is dropped up to the next non-whitespace character, so
        ' "<a>\r\n  <b>x</b>\r\n</a>" becomes "<a><b>x</b></a>". Leading spaces of element text go
        ' too: "<b>  x</b>" becomes "<b>x</b>". Spaces inside tags and the XML declaration are
        ' kept.
        For c = 0 To xmlSource.Length - 1
            Dim ch As Char = xmlSource(c)
            If Not (whiteSpaceNext) Then
                output.Append(ch)
            ElseIf Not Char.IsWhiteSpace(ch) Then
                whiteSpaceNext = False
                output.Append(ch)
            End If
            If ch.Equals(">"c) Then
                whiteSpaceNext = True
            End If
            If ch.Equals("<"c) Then
                If whiteSpaceNext Then output.Append(ch)
                whiteSpaceNext = False
            End If
        Next c
        Return output.ToString()
    End Function

    Private Function GenerateId() As Long
        Dim guidBytes() = Guid.NewGuid().ToByteArray()
        ' Takes the first 8 of the 16 GUID bytes as a little-endian Int64. For example, bytes 01
        ' 00 00 00 00 00 00 00 give 1. Ids are random, not sequential.
        Dim id As Long = BitConverter.ToInt64(guidBytes, 0)
        Return id
    End Function

    ''' <summary>
    ''' Reads the configuration and saves it in the application variables.
    ''' </summary>
    ''' <param name="application">The WebAPI Application variable to save the settings in.</param>
    ''' <param name="configReader">The reader of the application settings.</param>
    ''' <remarks>It also prepares the HTTP client for the configured Payzone url.</remarks>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)
        ' Get Payzone url
        Dim payzoneUrl = CType(configReader.GetValue("PayzoneUrl", GetType(String)), String)
        application("PayzoneUrl") = payzoneUrl

        application("PayzoneUserName") =
            CType(configReader.GetValue("PayzoneUserName", GetType(String)), String)

        application("PayzonePassWord") =
            CType(configReader.GetValue("PayzonePassWord", GetType(String)), String)

        application("PayzoneClientName") =
            CType(configReader.GetValue("PayzoneClientName", GetType(String)), String)

        application("PayzoneProductId") =
            CType(configReader.GetValue("PayzoneProductId", GetType(String)), String)

        application("PayzoneClientId") =
            CType(configReader.GetValue("PayzoneClientId", GetType(String)), String)

        ' Prepare the HTTP client which every request uses
        application("PayZoneClient") = CreateClient(payzoneUrl)
    End Sub

    Private Shared Function FindRex(broadcastPort As Integer) As IPAddress
        Dim socket As Socket = New Socket(SocketType.Dgram, ProtocolType.Udp)
        socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)

        ' Set the timeout to 10 seconds.
        socket.ReceiveTimeout = 10000

        Dim endpoint As IPEndPoint = New IPEndPoint(System.Net.IPAddress.Broadcast, broadcastPort)
        ' Don't really need to send data.  The act of sending, tells us where the broadcast is
        Dim byteData As Byte() = Encoding.ASCII.GetBytes("REX HELLO")
        socket.SendTo(byteData, endpoint)

        'Now receive back some info:
        Dim buffer As Byte() = New Byte(1024) {}
        Dim receivedFromEndpoint As EndPoint = New IPEndPoint(System.Net.IPAddress.Any, 0)

        Dim receivedBytes As Integer = socket.ReceiveFrom(buffer, receivedFromEndpoint)
        Dim receivedText As String = Encoding.ASCII.GetString(buffer, 0, receivedBytes)

        Dim ipAddress As IPAddress = CType(receivedFromEndpoint, IPEndPoint).Address
        Return ipAddress
    End Function

    ''' <summary>
    ''' Setups the client used for the request.
    ''' </summary>
    ''' <param name="url">The address to which the client will connect to.</param>
    ''' <returns></returns>
    Public Shared Function CreateClient(url As String) As HttpClient
        ' These ServicePointManager settings are process-wide. They apply to every outgoing HTTP
        ' connection in the application, not only this client, and are set again on each call.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.DefaultConnectionLimit = 9999
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or
                                               SecurityProtocolType.Tls11 Or
                                               SecurityProtocolType.Tls12

        Dim client As HttpClient = New HttpClient()

        ' Set the basic address for the HTTP client
        client.BaseAddress = New Uri(url)

        ' Accept json data
        client.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))

        Return client
    End Function

    Private Function GetPayZoneCredentialsByOrganisation(organisationId As Integer) As PayZoneCredentialsResponse
        Dim conString As String = CStr(Me.application("decisionLibraryConnString"))
        Dim configResponse As New PayZoneCredentialsResponse()
        Dim sqlParams(0) As SqlClient.SqlParameter
        sqlParams(0) = New SqlClient.SqlParameter("@intOrganisation", SqlDbType.Int)
        sqlParams(0).Value = organisationId
        Try
            Using drCredentials As SqlDataReader = gTicket.DAL.SqlHelper.ExecuteReader(conString, "GTKT_SP_GetPayZoneCredentialsByOrganisation", sqlParams)
                ' Only the first row is read. A DBNull in any column makes CStr throw, which the
                ' Catch turns into Valid False with that exception message.
                If drCredentials.HasRows Then
                    drCredentials.Read()
                    configResponse.Valid = True
                    configResponse.Username = CStr(drCredentials("Username"))
                    configResponse.Password = CStr(drCredentials("Password"))
                    configResponse.ClientName = CStr(drCredentials("Clientname"))
                    configResponse.PayZoneUrl = CStr(drCredentials("PayzoneUrl"))
                    configResponse.OrganisationId = CInt(drCredentials("int_OrganisationID"))
                    configResponse.OrganisationName = CStr(drCredentials("OrganisationName"))
                Else
                    ' The string converts to the Boolean False, the same value the Catch sets.
                    configResponse.Valid = "FALSE"
                    configResponse.Message = "NO MATCHING PAYZONE CREDENTIALS FOUND BY ORGANISATION IN SYSTEM"
                End If
            End Using
        Catch ex As Exception
            With configResponse
                .Valid = False
                .Message = ex.Message
            End With
        Finally
            sqlParams = Nothing
        End Try

        Return configResponse
    End Function
End Class

''' <summary>
''' Root of the outgoing XML:
''' &lt;request&gt;&lt;header&gt;...&lt;/header&gt;&lt;body&gt;&lt;parktag_validatepark&gt;...&lt;/parktag_validatepark&gt;&lt;/body&gt;&lt;/request&gt;.
''' The XmlIgnore properties only forward to the nested objects so nothing is written twice.
''' </summary>
<XmlRoot("request")> Public Class PayzoneRequest
    <XmlElement("header")> Public payzoneHeader As PayzoneHeader
    <XmlElement("body")> Public payzoneBody As PayzoneBody

    ''' <summary>
    ''' Both parts are created here so the forwarding setters never reach a Nothing object.
    ''' </summary>
    Public Sub New()
        payzoneHeader = New PayzoneHeader()
        payzoneBody = New PayzoneBody
    End Sub

    <XmlIgnore> Public Property RequestId As String
        Get
            Return payzoneHeader.RequestId
        End Get
        Set(value As String)
            payzoneHeader.RequestId = value
        End Set
    End Property

    <XmlIgnore> Public Property PlateNumber As String
        Get
            Return payzoneBody.validatePark.numberPlate
        End Get
        Set(value As String)
            payzoneBody.validatePark.numberPlate = value
        End Set
    End Property

    <XmlIgnore> Public Property Barcode As String
        Get
            Return payzoneBody.validatePark.barcode
        End Get
        Set(value As String)
            payzoneBody.validatePark.barcode = value
        End Set
    End Property

    <XmlIgnore> Public Property ProductId As String
        Get
            Return payzoneHeader.ProductId
        End Get
        Set(value As String)
            payzoneHeader.ProductId = value
        End Set
    End Property

    <XmlIgnore> Public Property ClientId As String
        Get
            Return payzoneBody.validatePark.clientId
        End Get
        Set(value As String)
            payzoneBody.validatePark.clientId = value
        End Set
    End Property
End Class

''' <summary>
''' XmlSerializer writes these elements in declaration order: posId, requestId, requestType,
''' productId. Reordering the properties changes the XML sent.
''' </summary>
Public Class PayzoneHeader
    ''' <summary>
    ''' These defaults are sent on every request; EncodeParkingRequest does not set them.
    ''' </summary>
    Private _posId As String = "1234"
    Private _requestId As String
    Private _requestType As String = "125"
    Private _productId As String

    <XmlElement("posId")> Public Property PosId() As String
        Get
            Return _posId
        End Get
        Set(value As String)
            _posId = value
        End Set
    End Property

    <XmlElement("requestId")> Public Property RequestId() As String
        Get
            Return _requestId
        End Get
        Set(value As String)
            _requestId = value
        End Set
    End Property

    <XmlElement("requestType")> Public Property RequestType() As String
        Get
            Return _requestType
        End Get
        Set(value As String)
            _requestType = value
        End Set
    End Property

    <XmlElement("productId")> Public Property ProductId() As String
        Get
            Return _productId
        End Get
        Set(value As String)
            _productId = value
        End Set
    End Property
End Class

Public Class PayzoneBody
    <XmlElement("parktag_validatepark")> Public validatePark As ValidatePark

    Public Sub New()
        validatePark = New ValidatePark
    End Sub
End Class

''' <summary>
''' A field left Nothing is omitted from the XML, so a request with only a plate has no barcode
''' element.
''' </summary>
Public Class ValidatePark
    <XmlElement("barcode")> Public barcode As String
    <XmlElement("numberPlate")> Public numberPlate As String
    <XmlElement("clientId")> Public clientId As String
End Class

<XmlRoot("response")> Public Class PayzoneResponse
    <XmlElement("header")> Public header As ResponseHeader
    <XmlElement("body")> Public body As ResponseBody
End Class

''' <summary>
''' A missing transactionTime leaves 0. Non-numeric text in it makes Deserialize throw.
''' </summary>
Public Class ResponseHeader
    <XmlElement("posId")>
    Public posId As String

    <XmlElement("requestId")>
    Public RequestId As String
    <XmlElement("responseCode")>
    Public ResponseCode As String
    <XmlElement("transactionId")>
    Public transactionId As String
    <XmlElement("transactionTime")>
    Public transactiontime As Long
    <XmlElement("errorMessage")>
    Public errorMessage As String
End Class

Public Class ResponseBody
    <XmlElement("parktag_validatepark")>
    Public parktag As ResponseParkTag
End Class

''' <summary>
''' Missing numeric elements deserialize as 0, which then reaches UnixTimeStampToDateTime unchanged.
''' </summary>
Public Class ResponseParkTag
    <XmlElement("expiryTime")>
    Public Expirytime As Long
    <XmlElement("startTime")>
    Public StartTime As Long
    <XmlElement("duration")>
    Public Duration As Integer
    <XmlElement("zoneId")>
    Public Zone As String
    <XmlElement("zoneName")>
    Public ZoneName As String
    <XmlElement("numberPlate")>
    Public NumberPlate As String
    <XmlElement("barcode")>
    Public BarCode As String
    <XmlElement("clientId")>
    Public ClientId As String
    <XmlElement("clientName")>
    Public ClientName As String
    <XmlElement("parkingCost")>
    Public ParkingCost As Integer

End Class

Public Class StringWriterUTF8
    Inherits StringWriter
    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class

Public Class PayZoneAccessTokenResponse
    Property AccessToken As String
    Property UserId As Integer?
    Property StatusCode As Integer
    Property ServiceCode As Integer
    Property ScreenMessage As String
    Property Message As String
    Property MoreInfo As String
    Property GeneratedIn As String
End Class

Public Class AuthenticationRequest
    Property AuthenticationProvider As Integer
    Property AccessToken As String
End Class

Public Class TicketDetailResponse
    Property Tickets As List(Of TicketDetail)
    Property StatusCode As Integer
    Property ServiceCode As Integer
    Property ScreenMessage As String
    Property Message As String
    Property MoreInfo As String
    Property GeneratedIn As String
End Class

Public Class TicketDetail
    Property ExpiryTime As String
    Property Duration As Integer
    Property Zone As Integer
    Property ZoneName As String
    Property ClientName As String
    Property ClientId As Integer
    Property RetLicencePlate As String
    Property RetBarcode As String
    Property StartTime As String
    Property ParkingCost As Integer
End Class

Public Class PayZoneCredentialsResponse
    Property Username As String
    Property Password As String
    Property ClientName As String
    Property PayZoneUrl As String
    Property OrganisationId As Integer
    Property OrganisationName As String
    Property RetLicencePlate As String
    Property Valid As Boolean
    Property Message As String

End Class

Public Class Car
    Property carId As Integer
    Property name As String
    Property registrationNumber As String
    Property personId As Integer
    Property isActive As Boolean
End Class

Public Class TotalCost
    Property cost As Decimal
    Property countryCode2Letter As String
End Class

Public Class CostPerHour
    Property cost As Decimal
    Property countryCode2Letter As String
End Class

Public Class Balance
    Property cost As Decimal
    Property countryCode2Letter As String
End Class

Public Class Organization
    Property organizationId As Integer
    Property name As String
    Property description As String
    Property latitude As Double
    Property longitude As Double
End Class
