' Defines XML-serialisable request and response shapes for a vehicle status check, plus a partial
' parking-service client that talks XML over HTTP. ReadConfig must run first. It copies settings
' into application state and stores a shared HttpClient that carries Basic credentials and an XML
' Accept header. The constructor then reads the barcode flag from that state. EncodeRequest builds
' the request body. ProcessResponse classifies the reply by its status node and, using the
' instance's useBarcode and parkingCheckRequest fields, picks the search term it logs.
' ParseResponseXML turns each parked-user entry into a list of SQL parameters.
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net
Imports System.Web
Imports System.Threading.Tasks
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Configuration

''' <summary>
''' XmlSerializer writes this as a CheckVehicleStatusRequest element, with each public property
''' under the name in its XmlElement attribute rather than its own name. The integer and double
''' fields default to 0 and are always written, while a string left as Nothing is left out of the
''' output.
''' </summary>
<XmlRoot("CheckVehicleStatusRequest")> _
Public Class CheckVehicleStatusRequest
    Private _ticketNumber As String
    Private _reg As String
    Private _country As Integer
    Private _category As Integer
    Private _type As Integer
    Private _make As Integer
    Private _model As Integer
    Private _colour As Integer
    Private _contraventionCode As Integer
    Private _location As Integer
    Private _tariff As String
    Private _attendant As Integer
    Private _handheld As String
    Private _softwareVersion As String
    Private _userType As String
    Private _locale As String
    Private _organisationID As Integer
    Private _hhDateTime As DateTime
    Private _latitude As Double
    Private _longitude As Double
    Private _fixType As Integer
    Private _satsCount As Integer
    Private _satsUsed As Integer
    Private _speed As Double
    Private _heading As Integer
    Private _pDop As Integer
    Private _vDop As Integer
    Private _hDop As Integer
    Private _parkingBarcode As String

    <XmlElement("ticketNumber")> Public Property TicketNumber As String
        Get
            Return _ticketNumber
        End Get
        Set(value As String)
            _ticketNumber = value
        End Set
    End Property
    ''' <summary>
    ''' The service sees this as plateNumber. Renaming the property leaves the XML unchanged, but
    ''' editing the attribute text changes the element name.
    ''' </summary>
    <XmlElement("plateNumber")> Public Property Reg As String
        Get
            Return _reg
        End Get
        Set(value As String)
            _reg = value
        End Set
    End Property
    <XmlElement("plateCountryID")> Public Property VehicleCountry As Integer
        Get
            Return _country
        End Get
        Set(value As Integer)
            _country = value
        End Set
    End Property
    <XmlElement("plateCategoryID")> Public Property VehicleCategory As Integer
        Get
            Return _category
        End Get
        Set(value As Integer)
            _category = value
        End Set
    End Property
    <XmlElement("plateTypeID")> Public Property VehicleType As Integer
        Get
            Return _type
        End Get
        Set(value As Integer)
            _type = value
        End Set
    End Property
    <XmlElement("vehicleMakeID")> Public Property Make As Integer
        Get
            Return _make
        End Get
        Set(value As Integer)
            _make = value
        End Set
    End Property
    <XmlElement("vehicleModelID")> Public Property Model As Integer
        Get
            Return _model
        End Get
        Set(value As Integer)
            _model = value
        End Set
    End Property
    <XmlElement("vehicleColourID")> Public Property Colour As Integer
        Get
            Return _colour
        End Get
        Set(value As Integer)
            _colour = value
        End Set
    End Property
    <XmlElement("contraventionCode")> Public Property ContraventionCode As Integer
        Get
            Return _contraventionCode
        End Get
        Set(value As Integer)
            _contraventionCode = value
        End Set
    End Property
    <XmlElement("locationID")> Public Property Location As Integer
        Get
            Return _location
        End Get
        Set(value As Integer)
            _location = value
        End Set
    End Property
    <XmlElement("tariff")> Public Property Tariff As String
        Get
            Return _tariff
        End Get
        Set(value As String)
            _tariff = value
        End Set
    End Property
    <XmlElement("attendantID")> Public Property Attendant As Integer
        Get
            Return _attendant
        End Get
        Set(value As Integer)
            _attendant = value
        End Set
    End Property
    <XmlElement("handheldID")> Public Property Handheld As String
        Get
            Return _handheld
        End Get
        Set(value As String)
            _handheld = value
        End Set
    End Property
    <XmlElement("softwareVersion")> Public Property SoftwareVersion As String
        Get
            Return _softwareVersion
        End Get
        Set(value As String)
            _softwareVersion = value
        End Set
    End Property
    <XmlElement("userType")> Public Property UserType As String
        Get
            Return _userType
        End Get
        Set(value As String)
            _userType = value
        End Set
    End Property
    <XmlElement("locale")> Public Property Locale As String
        Get
            Return _locale
        End Get
        Set(value As String)
            _locale = value
        End Set
    End Property
    <XmlElement("organisationID")> Public Property OrganisationID As Integer
        Get
            Return _organisationID
        End Get
        Set(value As Integer)
            _organisationID = value
        End Set
    End Property
    ''' <summary>
    ''' The element name is DateTime, not hhDateTime. XmlSerializer writes it as xs:dateTime, and
    ''' the value's Kind decides whether an offset, a Z or no zone is written.
    ''' </summary>
    <XmlElement("DateTime")> Public Property hhDateTime As DateTime
        Get
            Return _hhDateTime
        End Get
        Set(value As DateTime)
            _hhDateTime = value
        End Set
    End Property
    <XmlElement("gpsLatitude")> Public Property Latitude As Double
        Get
            Return _latitude
        End Get
        Set(value As Double)
            _latitude = value
        End Set
    End Property
    <XmlElement("gpsLongitude")> Public Property Longitude As Double
        Get
            Return _longitude
        End Get
        Set(value As Double)
            _longitude = value
        End Set
    End Property
    <XmlElement("gpsFixType")> Public Property FixType As Integer
        Get
            Return _fixType
        End Get
        Set(value As Integer)
            _fixType = value
        End Set
    End Property
    <XmlElement("gpsSatsCount")> Public Property SatsCount As Integer
        Get
            Return _satsCount
        End Get
        Set(value As Integer)
            _satsCount = value
        End Set
    End Property
    <XmlElement("gpsSatsUsed")> Public Property SatsUsed As Integer
        Get
            Return _satsUsed
        End Get
        Set(value As Integer)
            _satsUsed = value
        End Set
    End Property
    <XmlElement("gpsSpeed")> Public Property Speed As Double
        Get
            Return _speed
        End Get
        Set(value As Double)
            _speed = value
        End Set
    End Property
    <XmlElement("gpsHeading")> Public Property Heading As Integer
        Get
            Return _heading
        End Get
        Set(value As Integer)
            _heading = value
        End Set
    End Property
    <XmlElement("gpsPDop")> Public Property PDop As Integer
        Get
            Return _pDop
        End Get
        Set(value As Integer)
            _pDop = value
        End Set
    End Property
    <XmlElement("gpsVDop")> Public Property VDop As Integer
        Get
            Return _vDop
        End Get
        Set(value As Integer)
            _vDop = value
        End Set
    End Property
    <XmlElement("gpsHDop")> Public Property HDop As Integer
        Get
            Return _hDop
        End Get
        Set(value As Integer)
            _hDop = value
        End Set
    End Property
    <XmlElement("parkingBarcode")> Public Property ParkingBarcode As String
        Get
            Return _parkingBarcode
        End Get
        Set(value As String)
            _parkingBarcode = value
        End Set
    End Property
End Class
''' <summary>
''' The reply shape mirrors the request style. Here make, model and colour are text, while the
''' request sends them as integer IDs, and the element names again come from the attributes, not the
''' property names.
''' </summary>
<XmlRoot("CheckVehicleStatusResponse")> _
Public Class CheckVehicleStatusResponse
    Private _actionToTake As String
    Private _issueTicket As Boolean
    Private _contraventionCode As Integer
    Private _observedMinutes As Integer
    Private _make As String
    Private _model As String
    Private _colour As String
    Private _summaryInfo As String
    Private _detailedInfo As String
    Private _photo() As Byte

    <XmlElement("actionToTake")> Public Property ActionToTake As String
        Get
            Return _actionToTake
        End Get
        Set(value As String)
            _actionToTake = value
        End Set
    End Property
    <XmlElement("issueTicket")> Public Property IssueTicket As Boolean
        Get
            Return _issueTicket
        End Get
        Set(value As Boolean)
            _issueTicket = value
        End Set
    End Property
    <XmlElement("contraventionCode")> Public Property ContraventionCode As Integer
        Get
            Return _contraventionCode
        End Get
        Set(value As Integer)
            _contraventionCode = value
        End Set
    End Property
    <XmlElement("observedMinutes")> Public Property ObservedMinutes As Integer
        Get
            Return _observedMinutes
        End Get
        Set(value As Integer)
            _observedMinutes = value
        End Set
    End Property
    <XmlElement("vehicleMake")> Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            _make = value
        End Set
    End Property
    <XmlElement("vehicleModel")> Public Property Model As String
        Get
            Return _model
        End Get
        Set(value As String)
            _model = value
        End Set
    End Property
    <XmlElement("vehicleColour")> Public Property Colour As String
        Get
            Return _colour
        End Get
        Set(value As String)
            _colour = value
        End Set
    End Property
    <XmlElement("summaryInfo")> Public Property SummaryInfo As String
        Get
            Return _summaryInfo
        End Get
        Set(value As String)
            _summaryInfo = value
        End Set
    End Property
    <XmlElement("detailedInfo")> Public Property DetailedInfo As String
        Get
            Return _detailedInfo
        End Get
        Set(value As String)
            _detailedInfo = value
        End Set
    End Property
    <XmlArray("photo")> Public Property Photo As Byte()
        Get
            Return _photo
        End Get
        Set(value As Byte())
            _photo = value
        End Set
    End Property
End Class

Partial Public Class ParkMagicClient
    Inherits ParkingSystemClient

    ''' <summary>
    ''' useBarcode starts False. ProcessResponse reads useBarcode and parkingCheckRequest to choose
    ''' its log term, so both must describe the request whose reply is being processed.
    ''' </summary>
    Dim doBarcodeCheck As Boolean
    Dim useBarcode As Boolean = False
    Dim parkingCheckRequest As ParkingCheckRequest

    ''' <summary>
    ''' Reads the flag that ReadConfig stored as the text "True" or "False", so ReadConfig must run
    ''' before any client is built. The text is converted implicitly to Boolean, and a missing key
    ''' (Nothing) gives False.
    ''' </summary>
    Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
        Me.doBarcodeCheck = application("doBarcodeCheck")
    End Sub

    ''' <summary>
    ''' Shared and stateless. The vehicle reference is passed apart from the request, so the same
    ''' request can be encoded with either the plate or the barcode. The body is a root element
    ''' holding location (optional), then userReference, then wardenID, always in that order.
    ''' </summary>
    Private Shared Function EncodeRequest(vehicleReference As String, request As ParkingCheckRequest) As XmlDocument
        Dim req As XmlDocument = New XmlDocument()

        Dim userReference As XmlElement

        Dim rootNode As XmlElement = req.CreateElement("ParkingEnforcementRequest")
        ' xmlns is set as a plain attribute, so the written text declares the default namespace on
        ' the root. The second attribute declares the i prefix for schema-instance attributes.
        rootNode.SetAttribute("xmlns", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

        rootNode.SetAttribute("xmlns:i", "http://www.w3.org/2001/XMLSchema-instance")
        req.AppendChild(rootNode)

        'Include GPS Location with Web Service Call
        If request.Latitude <> 0 AndAlso request.Longitude <> 0 Then
            ' Reached only when both coordinates are non-zero, so a position with exactly 0
            ' latitude or longitude is sent with no location at all. For example, latitude 51.5
            ' with longitude 0 omits the element.
            Dim location As XmlElement = req.CreateElement("location")
            Dim latitude As XmlElement = req.CreateElement("latitude")

            ' XmlConvert formats the double culture-invariantly, so 51.5 becomes "51.5" even on a
            ' server whose culture writes "51,5".
            latitude.InnerText = XmlConvert.ToString(request.Latitude)
            location.AppendChild(latitude)

            Dim longitude As XmlElement = req.CreateElement("longitude")

            longitude.InnerText = XmlConvert.ToString(request.Longitude)
            location.AppendChild(longitude)

            rootNode.AppendChild(location)
        End If
        'END Include GPS Location with Web Service Call

        userReference = req.CreateElement("userReference")
        ' The plate number, or the barcode when CheckVehicleAsync retries with it.
        userReference.InnerText = vehicleReference
        rootNode.AppendChild(userReference)

        ' The warden name is sent as the wardenID element.
        Dim wardenId As XmlElement = req.CreateElement("wardenID")
        wardenId.InnerText = request.WardenName
        rootNode.AppendChild(wardenId)

        Return req
    End Function

    ''' <summary>
    ''' Maps the reply status to a response code. NOT_FOUND is used for the two known not-found
    ''' texts and EXCEPTION for any other failure or any exception. Every other case is OK, with
    ''' the parsed records attached.
    ''' </summary>
    Private Function ProcessResponse(ByVal xmlResponse As String) As ParkingPaymentResponse
        Dim parkingPaymentsResponse As New ParkingPaymentResponse

        Try
            Dim respDoc As XmlDocument = New XmlDocument()
            ' With no resolver, loading the reply does not fetch DTDs or other external resources
            ' it refers to.
            respDoc.XmlResolver = Nothing

            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(respDoc.NameTable)

            ' These prefixes are local aliases that only the XPath queries below use. They need
            ' not match the prefixes in the reply, only the namespace URIs.
            nsmgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsmgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsmgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            ' A malformed or empty reply makes LoadXml throw XmlException, which the catch reports
            ' as EXCEPTION with the parser's message.
            respDoc.LoadXml(xmlResponse)
            ' If the status node is missing, reading InnerText on Nothing throws. The catch below
            ' turns that into EXCEPTION with the exception message.
            Dim responseStatus As XmlNode = respDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsmgr)

            ' IIf evaluates both branches, so parkingCheckRequest must be set even when useBarcode
            ' is False. If it is Nothing, the catch reports EXCEPTION. The Object result is
            ' converted to String implicitly.
            Dim searchTerm As String = IIf(useBarcode, parkingCheckRequest.Barcode, parkingCheckRequest.RegNumber)

            ' The comparison is exact and case-sensitive. A status of "False" falls to the Else
            ' branch and is reported as OK, and ParseResponseXML then finds no "true" and returns
            ' an empty list.
            If responseStatus.InnerText = "false" Then
                Dim responseMessage As XmlNode = respDoc.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:response", nsmgr)

                'Check to see if the API has returned a "no data found" response
                If responseMessage.InnerText = "No information found. User is not parked in this area." OrElse
                    responseMessage.InnerText = "User not found." Then
                    ' The not-found texts are matched exactly, including case and the final full
                    ' stop. Any change in that wording turns the reply into an EXCEPTION.
                    errorHandler.BuildLogString("ParkMagic API, no data found for '" & searchTerm & "'")
                    parkingPaymentsResponse.response_code = ResponseCode.NOT_FOUND
                Else
                    errorHandler.BuildLogString("ParkMagic API return erorr, " & responseMessage.InnerText)
                    ' The service's own text is passed with no exception object. The catch below
                    ' does the reverse.
                    errorHandler.ProcessError("ParkMagic", Nothing, responseMessage.InnerText)
                    parkingPaymentsResponse.response_code = ResponseCode.EXCEPTION
                    parkingPaymentsResponse.response_message = responseMessage.InnerText
                End If
            Else
                errorHandler.BuildLogString("ParkMagic API returned data for '" & searchTerm & "'")

                ' If ParseResponseXML throws, for example on a malformed expiry time, the catch
                ' below overwrites this OK with EXCEPTION.
                parkingPaymentsResponse.response_code = ResponseCode.OK

                ' Add response data so it does not need parsing in calling function
                parkingPaymentsResponse.responseList = ParseResponseXML(xmlResponse)
            End If

        Catch ex As Exception
            errorHandler.BuildLogString("Error invoking the ParkMagic API: " & ex.ToString)
            ' Passes the caught exception with no message text. Every exception raised inside the
            ' Try ends here and is never passed on to the caller.
            errorHandler.ProcessError("ParkMagic", ex, Nothing)
            parkingPaymentsResponse.response_code = ResponseCode.EXCEPTION
            parkingPaymentsResponse.response_message = ex.Message
        End Try

        ' A reply that is not found leaves response_message unset. Only the EXCEPTION paths fill
        ' it.
        Return parkingPaymentsResponse
    End Function

    ''' <summary>
    ''' Parse the response and return the results as a list of sql parameter lists
    ''' </summary>
    ''' <param name="parkMagicData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ParseResponseXML(ByVal parkMagicData As String) As List(Of List(Of SqlClient.SqlParameter))
        ' An empty list is returned when the input is Nothing, when the status is not exactly
        ' "true", or when no ParkedUserDetails nodes exist. An empty string is not caught here,
        ' because LoadXml throws on it.
        Dim mobileDataList As New List(Of List(Of SqlClient.SqlParameter))
        'First ensure we've received data back
        If parkMagicData IsNot Nothing Then
            Dim respDoc As XmlDocument = New XmlDocument()
            respDoc.XmlResolver = Nothing
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(respDoc.NameTable)

            nsmgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsmgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsmgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            respDoc.LoadXml(parkMagicData)

            ' The reply is parsed a second time, independently of ProcessResponse. A missing
            ' status node throws NullReferenceException on the next line, and that propagates to
            ' the caller's catch.
            Dim responseStatus As XmlNode = respDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsmgr)
            ' The status is checked again here. A value that is neither "true" nor "false" makes
            ' ProcessResponse report OK with an empty list.
            If responseStatus.InnerText = "true" Then
                'Navigate down to any ParkedUserDetail nodes
                Dim xmlNodes As XmlNodeList = respDoc.SelectNodes("//root:ParkedUsers/root:parked/d2p2:ParkedUserDetails", nsmgr)

                'Create parameter lists for each user location
                For Each xNode As XmlNode In xmlNodes
                    ' One parameter list per ParkedUserDetails node, always holding four entries
                    ' in a fixed order: plate, expiry, zone, tariff.
                    Dim parkedList As New List(Of SqlClient.SqlParameter)

                    Dim plateNumber As String
                    Dim expiryTime As DateTime
                    Dim zoneName As String

                    'plateNumber
                    plateNumber = xNode("d2p1:userReference").InnerText
                    ' The XmlNode indexer matches a child by its qualified name as written in the
                    ' reply, not through nsmgr. It therefore finds the child only if the reply
                    ' itself uses the d2p1 prefix. Otherwise it returns Nothing and InnerText
                    ' throws.
                    parkedList.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, plateNumber))

                    'ExpiryTime
                    expiryTime = DateTime.ParseExact(xNode("d2p1:expiryTime").InnerText, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    ' The text must match the pattern exactly, with a day-first date, two-digit
                    ' fields and a 24-hour clock, so a single-digit day such as 5 fails. The
                    ' parsed value has Kind Unspecified and is not converted between time zones.
                    parkedList.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, expiryTime))

                    'ZoneName
                    zoneName = xNode("d2p1:zoneName").InnerText
                    parkedList.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, zoneName))

                    ' Every record gets the fixed tariff value "N". No tariff data is read from
                    ' the reply.
                    parkedList.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))

                    mobileDataList.Add(parkedList)
                Next
            End If
        End If
        Return mobileDataList
    End Function

    ''' <summary>
    ''' Reads app.config file from supplied configuration file
    ''' </summary>
    ''' <param name="application">The application object to store the config</param>
    ''' <param name="configReader">The config file to read</param>
    ''' <remarks></remarks>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)
        ' AppSettingsReader.GetValue throws InvalidOperationException when a key is missing or
        ' cannot be converted to the requested type, so every one of these settings must exist.
        Dim url As String = configReader.GetValue("parkMagicUrl", GetType(String))
        application("parkMagicUrl") = url
        application("parkMagicUsername") = CStr(configReader.GetValue("parkMagicUsername", GetType(String)))
        application("parkMagicPassword") = CStr(configReader.GetValue("parkMagicPassword", GetType(String)))
        ' Read as a Boolean, so the setting must parse as true or false. It is then stored as the
        ' text "True" or "False", which the constructor converts back.
        application("doBarcodeCheck") = CStr(configReader.GetValue("doBarcodeCheck", GetType(Boolean)))

        'Now create an HTTP Client on the URL set
        application("parkMagicClient") = CreateClient(url, application)
    End Sub

    ''' <summary>
    ''' Must run after the username and password are stored in application state, because it reads
    ''' them from there. The client is created once and stored in application state, so its default
    ''' headers apply to every call made through it. A relative or malformed URL makes New Uri
    ''' throw.
    ''' </summary>
    Private Shared Function CreateClient(url As String, application As HttpApplicationState) As HttpClient
        Dim client = New HttpClient()
        client.BaseAddress = New Uri(url)

        Dim rawCreds As String = String.Format("{0}:{1}", application("parkMagicUsername"), application("parkMagicPassword"))
        ' The string "user:pass" is encoded as ASCII, then Base64. For example, "a:b" becomes
        ' "YTpi". Any non-ASCII character becomes "?", and missing values format as empty, giving
        ' just ":".
        Dim encodedCreds As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(rawCreds))
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", encodedCreds)

        ' Asks the service for XML, which is the format ProcessResponse and ParseResponseXML
        ' parse.
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))

        Return client
    End Function

End Class
