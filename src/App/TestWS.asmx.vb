' Exposes two SOAP web methods that accept flat arguments and copy them into request objects.
' These are handed to VehicleCheck.CheckVehicleStatus and
' TicketRangeAllocation.ValidateTicketRangeAllocation, whose results are returned unchanged. Each
' call builds its own worker and request, so nothing is shared between calls.
Imports System.Web.Services
Imports System.Web.Services.Protocols

<WebService(Namespace:="http://tickets.example/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TestWS
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Arguments are renamed on the way in: plateNumber becomes Reg, CountryID VehicleCountry,
    ''' CategoryID VehicleCategory, TariffID Tariff and UserID Attendant.
    ''' </summary>
    <WebMethod()>
    Public Function CheckVehicleStatusTest(plateNumber As String, CountryID As Integer, CategoryID As Integer, ContraventionCode As Integer, Location As Integer, TariffID As String, Locale As String, UserID As Integer) As CheckVehicleStatusResponse

        Dim vehicleCheck As VehicleCheck = New VehicleCheck()
        Dim request As CheckVehicleStatusRequest = New CheckVehicleStatusRequest()
        request.Reg = plateNumber
        request.VehicleCountry = CountryID
        request.VehicleCategory = CategoryID
        request.ContraventionCode = ContraventionCode
        request.Location = Location
        request.Tariff = TariffID
        request.Locale = Locale
        request.Attendant = UserID
        ' The handheld's clock is not among the arguments; the check is made as of now.
        request.hhDateTime = DateTime.Now

        ' Whatever CheckVehicleStatus returns or throws reaches the SOAP caller directly.
        Return vehicleCheck.CheckVehicleStatus(request)

    End Function

    ''' <summary>
    ''' username fills userloginname and handheldID fills handheldid; organisationID is passed as
    ''' is.
    ''' </summary>
    <WebMethod()>
    Public Function ValidateTicketRangeAllocation(username As String,
                                             handheldID As String,
                                             organisationID As Integer) As HHQuery.ValidateTicketRangeResponse

        Dim ticketrange As TicketRangeAllocation = New TicketRangeAllocation()

        Dim req As HHQuery.ValidateTicketRangeRequest = New HHQuery.ValidateTicketRangeRequest()
        req.handheldid = handheldID
        req.userloginname = username
        req.organisationid = organisationID

        Return ticketrange.ValidateTicketRangeAllocation(req)

    End Function

End Class
