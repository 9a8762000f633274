Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Calls the running site as a handheld and a browser do. The test command starts it, with its
''' stand-ins, on 127.0.0.1:8080, after leaving an 8 MB log file for Application_Start to archive.
''' </summary>
Public Class SiteTests

    ''' <summary>
    ''' Every helper appends a page name to this base, so each page path below is relative to the
    ''' site root.
    ''' </summary>
    Private Shared ReadOnly Site As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' One client is shared by all tests. The long timeout covers the first request, which also
    ''' waits for the application to start.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(2)}

    ''' <summary>
    ''' Wraps the body in a SOAP 1.1 envelope, with the method element in the service namespace, and
    ''' posts it. It returns the first child of the "&lt;method&gt;Response" element, which is the
    ''' result object: for CheckVehicleStatus it looks for CheckVehicleStatusResponse.
    ''' </summary>
    Private Shared Function Soap(page As String, ns As String, method As String, body As String) As XElement
        Dim envelope = $"<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><{method} xmlns=""{ns}"">{body}</{method}></soap:Body></soap:Envelope>"
        Dim content As New StringContent(envelope, Encoding.UTF8, "text/xml")
        ' The action is the namespace and method name joined inside quotes, so the namespace must
        ' end with the separator the service expects.
        content.Headers.Add("SOAPAction", $"""{ns}{method}""")
        Dim response = Client.PostAsync(Site & page, content).Result
        ' A reply without the expected Response element, such as a fault, makes First throw here.
        Return XDocument.Parse(response.Content.ReadAsStringAsync().Result).Descendants().First(Function(e) e.Name.LocalName = method & "Response").Elements().First()
    End Function

    ''' <summary>
    ''' The fixed default time keeps permit and payment answers the same whatever day the tests run;
    ''' callers override only plate, attendant, locale or time.
    ''' </summary>
    Private Shared Function CheckVehicle(plate As String, Optional attendant As Integer = 7, Optional locale As String = "en", Optional time As String = "2026-12-16T09:30:00") As XElement
        Return Soap("VehicleCheck.asmx", "http://gticket.example/", "CheckVehicleStatus",
            $"<CheckVehicleStatusRequest><plateNumber>{plate}</plateNumber><plateCountryID>1</plateCountryID><plateCategoryID>1</plateCategoryID>" &
            $"<contraventionCode>1</contraventionCode><locationID>12</locationID><attendantID>{attendant}</attendantID><locale>{locale}</locale>" &
            $"<organisationID>1</organisationID><DateTime>{time}</DateTime></CheckVehicleStatusRequest>")
    End Function

    ''' <summary>
    ''' Matching on the local name ignores the answer's namespace. A missing element makes First
    ''' throw rather than return nothing.
    ''' </summary>
    Private Shared Function Field(answer As XElement, name As String) As String
        Return answer.Elements().First(Function(e) e.Name.LocalName = name).Value
    End Function

    <Fact>
    Public Sub CheckVehicleStatusAnswersFromTheDecision()
        Dim permit = CheckVehicle("PERMIT1")
        Assert.Equal("false", Field(permit, "issueTicket"))
        Assert.Equal("Permit P-1001 (Resident) in zone Zone A until 31 December 2027, 23:59, 10 minutes' grace", Field(permit, "detailedInfo"))

        ' Checks at the same moment by an attendant not yet cached all answer from the decision.
        Net.ServicePointManager.FindServicePoint(New Uri(Site)).ConnectionLimit = 6
        Dim together(5) As XElement
        ' Each thread writes only its own slot of the array. With the connection limit raised to
        ' six, all six requests can be in flight at once instead of queueing on fewer connections.
        Dim threads = Enumerable.Range(0, 6).Select(Function(i) New Threading.Thread(Sub() together(i) = CheckVehicle("PERMIT1", attendant:=10))).ToList()
        threads.ForEach(Sub(t) t.Start())
        ' Joining every thread before the assertion ensures all six slots are filled.
        threads.ForEach(Sub(t) t.Join())
        Assert.All(together, Sub(answer) Assert.Equal("Valid permit", Field(answer, "summaryInfo")))

        ' An outstanding PVT makes the check issue a ticket.
        Dim pvt = CheckVehicle("PVT1")
        Assert.Equal("true", Field(pvt, "issueTicket"))
        Assert.Equal("Outstanding PVT on this vehicle", Field(pvt, "summaryInfo"))

        Dim paid = CheckVehicle("PM123")
        Assert.Equal("false", Field(paid, "issueTicket"))
        Assert.Equal("Paid parking", Field(paid, "summaryInfo"))

        ' Past the permit's and the payment's expiry, the contravention decides.
        For Each expired In {CheckVehicle("PERMIT1", time:="2028-01-01T09:30:00"), CheckVehicle("PM123", time:="2028-01-01T09:30:00")}
            ' Expiry is driven only by the request's DateTime, not the clock.
            Assert.Equal("Issue PVT", Field(expired, "actionToTake"))
            Assert.Equal("No valid permit or payment", Field(expired, "summaryInfo"))
        Next

        ' With nothing on record, the ticket uses the contravention code from the request, and the
        ' detail names the location rather than the ID sent.
        Dim unknown = CheckVehicle("UNKNOWN")
        Assert.Equal("true", Field(unknown, "issueTicket"))
        Assert.Equal("1", Field(unknown, "contraventionCode"))
        Assert.StartsWith("Vehicle UNKNOWN at High Street: no permit or payment found.", Field(unknown, "detailedInfo"))
    End Sub

    <Fact>
    Public Sub AFailingServiceIsAnsweredWithTheLocalesFailureMessage()
        ' An unknown attendant still gets an answer, not a fault: no ticket, and the failure
        ' message in the requested locale.
        Dim unknownAttendant = CheckVehicle("PM123", attendant:=99, locale:="ar")
        Assert.Equal("false", Field(unknownAttendant, "issueTicket"))
        Assert.Equal("فحص المركبة غير متاح", Field(unknownAttendant, "summaryInfo"))

        ' ParkMagic does not know this attendant as a warden.
        Assert.Equal("Vehicle check unavailable", Field(CheckVehicle("PM123", attendant:=8), "summaryInfo"))
    End Sub

    <Fact>
    Public Sub TestServiceRunsTheCheckAndTheTicketRangeValidation()
        ' This service takes flat parameters under differently named elements, not the wrapper
        ' element VehicleCheck.asmx uses.
        Dim answer = Soap("TestWS.asmx", "http://tickets.example/", "CheckVehicleStatusTest",
            "<plateNumber>PERMIT1</plateNumber><CountryID>1</CountryID><CategoryID>1</CategoryID><ContraventionCode>1</ContraventionCode>" &
            "<Location>12</Location><TariffID>A</TariffID><Locale>en</Locale><UserID>7</UserID>")
        Assert.Equal("Valid permit", Field(answer, "summaryInfo"))

        Dim range = Soap("TestWS.asmx", "http://tickets.example/", "ValidateTicketRangeAllocation",
            "<username>jsmith</username><handheldID>HH01</handheldID><organisationID>1</organisationID>")
        Assert.Equal("true", Field(range, "valid"))
    End Sub

    Private Shared Function PostTestPage(handheld As String, organisation As String) As String
        Dim url = Site & "Test/HHWebServiceTest.aspx"
        ' Scrapes the page's hidden fields whose names start with "__", so the postback carries
        ' the page state the form needs. The pattern expects the name, id and value attributes in
        ' that order.
        Dim form = Regex.Matches(Client.GetStringAsync(url).Result, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").
            Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        form("txtHandHeldId") = handheld
        form("txtAttendantName") = "jsmith"
        form("txtOrganisationId") = organisation
        form("btnTest") = "Test"
        Dim page = Client.PostAsync(url, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
        ' If the span is missing, the failed match yields an empty string rather than an error.
        Return Regex.Match(page, "<span id=""lblResult"">(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub TestPageShowsTheTicketRangeAnswerOrWhatWentWrong()
        ' Each input leads to a different result: the service's answer, the empty-answer message,
        ' a SOAP fault, or another exception.
        Assert.Equal("true", PostTestPage("HH01", "1"))
        Assert.Equal("false", PostTestPage("HH01", "2"))
        Assert.Equal("Empty valid response received !!", PostTestPage("HH99", "1"))
        Assert.StartsWith("SOAP Error: ", PostTestPage("HH01", "5"))
        Assert.StartsWith("Exception: ", PostTestPage("HH01", "abc"))
    End Sub

    <Fact>
    Public Sub ApplicationStartArchivesAFullLogAndWritesItsFirstLine()
        ' A request first makes sure the application has started and has written to its log.
        CheckVehicle("PERMIT1")
        Dim webRoot = Path.Combine(RepositoryRoot(), "src", "App")

        Dim archived = Directory.GetFiles(webRoot, "Archived_*VehicleCheck.log").Single()
        ' 8 × 1048576 bytes is 8 MB, so the archive must hold at least the whole log that was left
        ' before startup.
        Assert.True(New FileInfo(archived).Length >= 8 * 1048576)
        ' The fresh log must hold both the startup line and the check just made.
        Dim log = File.ReadAllText(Path.Combine(webRoot, "VehicleCheck.log"))
        Assert.Contains("Finished loading Configuration Values", log)
        Assert.Contains("PlateNo:PERMIT1", log)
    End Sub

End Class
