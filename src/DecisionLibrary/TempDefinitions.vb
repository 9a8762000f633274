' Defines plain data classes that the .NET XmlSerializer maps to and from XML: a request and
' response pair for checking a vehicle's status, plus PVT and Permit records. The classes hold no
' logic and share no state. Each property is bound to an element name by its attribute, so the
' attribute string, not the property name, fixes the XML format. Because they are declared inside
' a Module, the rest of the namespace can refer to them without the module prefix.
Imports System.Xml.Serialization

Public Module TempDefinitions

    <XmlRoot("PVT")>
    Public Class PVT

        <XmlElement("pvtNumber")>
        Public Property ticketNumber As String

        <XmlElement("issueDate")>
        Public Property issuedDate As Date

        <XmlElement("stage")>
        Public Property stage As String

        <XmlElement("country")>
        Public Property vehicleCountry As String

        <XmlElement("category")>
        Public Property vehicleCategory As String

        <XmlElement("type")>
        Public Property vehicleType As String

        <XmlElement("reg")>
        Public Property reg As String

        <XmlElement("location")>
        Public Property location As String

        <XmlElement("amount")>
        Public Property amount As Decimal

        <XmlElement("canBePaid")>
        Public Property canBePaid As Boolean

    End Class

    <XmlRoot("Permit")>
    Public Class Permit

        <XmlElement("permitNumber")>
        Public Property PermitNumber As String

        <XmlElement("permitType")>
        Public Property PermitType As String

        <XmlElement("dateIssued")>
        Public Property DateIssued As Date

        ''' <summary>
        ''' DateValidUntil is stored exactly as received, and nothing in this class checks it
        ''' against DateIssued.
        ''' </summary>
        <XmlElement("dateValidUntil")>
        Public Property DateValidUntil As Date

        <XmlElement("stage")>
        Public Property stage As String

        <XmlElement("zone")>
        Public Property zone As String

        <XmlElement("renewalFees")>
        Public Property renewalFees As Decimal

        <XmlElement("renewable")>
        Public Property renewable As Boolean

    End Class

    <XmlRoot("CheckVehicleStatusRequest")>
    Public Class CheckVehicleStatusRequest

        <XmlElement("ticketNumber")>
        Public Property TicketNumber As String

        <XmlElement("plateNumber")>
        Public Property Reg As String

        <XmlElement("plateCountryID")>
        Public Property VehicleCountry As Integer

        <XmlElement("plateCategoryID")>
        Public Property VehicleCategory As Integer

        <XmlElement("plateTypeID")>
        Public Property VehicleType As Integer

        <XmlElement("vehicleMakeID")>
        Public Property Make As Integer

        <XmlElement("vehicleModelID")>
        Public Property Model As Integer

        <XmlElement("vehicleColourID")>
        Public Property Colour As Integer

        <XmlElement("contraventionCode")>
        Public Property ContraventionCode As Integer

        <XmlElement("locationID")>
        Public Property Location As Integer

        <XmlElement("tariff")>
        Public Property Tariff As String

        <XmlElement("attendantID")>
        Public Property Attendant As Integer

        <XmlElement("handheldID")>
        Public Property Handheld As String

        <XmlElement("softwareVersion")>
        Public Property SoftwareVersion As String

        <XmlElement("userType")>
        Public Property UserType As String

        <XmlElement("locale")>
        Public Property Locale As String

        ''' <summary>
        ''' XML element names are case-sensitive, and this one is DateTime with a capital D, unlike
        ''' the camelCase names around it.
        ''' </summary>
        <XmlElement("DateTime")>
        Public Property hhDateTime As Date

        <XmlElement("gpsLatitude")>
        Public Property Latitude As Double

        <XmlElement("gpsLongitude")>
        Public Property Longitude As Double

        <XmlElement("gpsFixType")>
        Public Property FixType As Integer

        <XmlElement("gpsSatsCount")>
        Public Property SatsCount As Integer

        <XmlElement("gpsSatsUsed")>
        Public Property SatsUsed As Integer

        <XmlElement("gpsSpeed")>
        Public Property Speed As Double

        <XmlElement("gpsHeading")>
        Public Property Heading As Integer

        <XmlElement("gpsPDop")>
        Public Property PDop As Integer

        <XmlElement("gpsVDop")>
        Public Property VDop As Integer

        <XmlElement("gpsHDop")>
        Public Property HDop As Integer

    End Class

    <XmlRoot("CheckVehicleStatusResponse")>
    Public Class CheckVehicleStatusResponse

        <XmlElement("actionToTake")>
        Public Property ActionToTake As String

        <XmlElement("issueTicket")>
        Public Property IssueTicket As Boolean

        <XmlElement("contraventionCode")>
        Public Property ContraventionCode As Integer

        <XmlElement("observedMinutes")>
        Public Property ObservedMinutes As Integer

        <XmlElement("vehicleMake")>
        Public Property Make As String

        <XmlElement("vehicleModel")>
        Public Property Model As String

        <XmlElement("vehicleColour")>
        Public Property Colour As String

        <XmlElement("summaryInfo")>
        Public Property SummaryInfo As String

        <XmlElement("detailedInfo")>
        Public Property DetailedInfo As String

        ''' <summary>
        ''' Photo is the only property bound with XmlArray rather than XmlElement. Like the String
        ''' properties, it stays Nothing when the response has no photo element.
        ''' </summary>
        <XmlArray("photo")>
        Public Property Photo As Byte()

    End Class

End Module
