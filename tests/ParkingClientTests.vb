Imports System.Configuration
Imports System.Net.Http

''' <summary>
''' Every check goes through CheckWith, which reads that client's settings into fresh application
''' state, builds the client through the factory, and waits on the Begin/End pair.
''' </summary>
Public Class ParkingClientTests

    <Fact>
    Public Sub ParkMagicFindsThePlateThenTheBarcodeAndReportsNotFoundAndErrors()
        ' A known plate returns exactly one payment row.
        Dim parked = CheckWith("PARK_MAGIC", Request("PM123"))
        Assert.Equal(CStr(ResponseCode.OK), parked.response_code)
        Assert.Equal("PM123", Value(parked.responseList.Single(), "@nvPlateNumber"))
        Assert.Equal(New DateTime(2027, 12, 16, 18, 0, 0), Value(parked.responseList.Single(), "@nvExpiryTime"))
        Assert.Equal("Zone A", Value(parked.responseList.Single(), "@nvZoneName"))

        ' The returned plate differs from the one requested, which shows the match came from the
        ' barcode lookup after the plate search failed.
        Dim byBarcode = CheckWith("PARK_MAGIC", Request("PMBC1", "998877"))
        Assert.Equal(CStr(ResponseCode.OK), byBarcode.response_code)
        Assert.Equal("PMBC9", Value(byBarcode.responseList.Single(), "@nvPlateNumber"))

        ' When neither the plate nor the barcode is known, the result is NOT_FOUND rather than an
        ' error.
        Assert.Equal(CStr(ResponseCode.NOT_FOUND), CheckWith("PARK_MAGIC", Request("UNKNOWN", "000")).response_code)

        ' An unknown warden makes the service report an error, and its text comes back as
        ' response_message.
        Dim apiError = CheckWith("PARK_MAGIC", Request("PM123", warden:="Nobody"))
        Assert.Equal(CStr(ResponseCode.EXCEPTION), apiError.response_code)
        Assert.Equal("Warden not recognised.", apiError.response_message)
    End Sub

    <Fact>
    Public Sub PayZoneGivesThePaymentOrNotFoundOrAnError()
        Dim paid = CheckWith("PAY_ZONE", Request("PZ123"))
        Assert.Equal(CStr(ResponseCode.OK), paid.response_code)
        Dim row = paid.responseList.Single()
        Assert.Equal("PZ123", Value(row, "@nvPlateNumber"))
        ' Expected times go through the same Unix-time conversion the client uses, so the test
        ' does not depend on the machine's time zone.
        Assert.Equal(ParkingSystemClient.UnixTimeStampToDateTime(1827993600), Value(row, "@nvStartTime"))
        Assert.Equal(ParkingSystemClient.UnixTimeStampToDateTime(1828000800), Value(row, "@nvExpiryTime"))
        Assert.Equal("Zone B", Value(row, "@nvZoneName"))

        Assert.Equal(CStr(ResponseCode.NOT_FOUND), CheckWith("PAY_ZONE", Request("UNKNOWN")).response_code)

        ' The organisation's stored address (plain http) and credentials are used, not the settings'.
        Dim stored = CheckWith("PAY_ZONE", Request("PZ123", organisation:=2), Sub(app) app("PayzonePassWord") = "wrong")
        Assert.Equal(CStr(ResponseCode.OK), stored.response_code)

        ' An unknown client id makes the service reply with an error, and its message is returned
        ' as response_message.
        Dim otherCode = CheckWith("PAY_ZONE", Request("PZ123"), Sub(app) app("PayzoneClientId") = "9999")
        Assert.Equal(CStr(ResponseCode.EXCEPTION), otherCode.response_code)
        Assert.Equal("Unknown client or product", otherCode.response_message)
    End Sub

    <Fact>
    Public Sub PayByTextGivesThePlatesParkingsOrNotFoundOrAnError()
        Dim paid = CheckWith("PARKBYTEXT", Request("PBT1"))
        Assert.Equal(CStr(ResponseCode.OK), paid.response_code)
        Dim row = paid.responseList.Single()
        Assert.Equal("PBT1", Value(row, "@nvPlateNumber"))
        Assert.Equal(New DateTime(2027, 6, 1, 8, 0, 0), Value(row, "@nvStartTime"))
        Assert.Equal(New DateTime(2027, 6, 1, 10, 0, 0), Value(row, "@nvExpiryTime"))
        Assert.Equal("L100", Value(row, "@nvZoneName"))

        Assert.Equal(CStr(ResponseCode.NOT_FOUND), CheckWith("PARKBYTEXT", Request("UNKNOWN")).response_code)
        ' The password is read when the request is sent, so this change makes the service reject
        ' the call, which gives EXCEPTION.
        Assert.Equal(CStr(ResponseCode.EXCEPTION), CheckWith("PARKBYTEXT", Request("PBT1"), Sub(app) app("PayByTextPassWord") = "wrong").response_code)
    End Sub

    <Fact>
    Public Sub GoParkitGivesTheValidTicketsOrNotFoundOrAnError()
        Dim paid = CheckWith("GOPARKIT", Request("GP1"))
        Assert.Equal(CStr(ResponseCode.OK), paid.response_code)
        Dim row = paid.responseList.Single()
        ' The expected start is converted from UTC with ToLocalTime, as the client does, so the
        ' test holds in any time zone. The test ticket lasts 90 minutes.
        Dim start = New DateTime(2027, 6, 1, 8, 0, 0, DateTimeKind.Utc).ToLocalTime()
        Assert.Equal("GP1", Value(row, "@nvPlateNumber"))
        Assert.Equal(start, Value(row, "@nvStartTime"))
        Assert.Equal(start.AddMinutes(90), Value(row, "@nvExpiryTime"))
        Assert.Equal("Zone C", Value(row, "@nvZoneName"))

        Assert.Equal(CStr(ResponseCode.NOT_FOUND), CheckWith("GOPARKIT", Request("UNKNOWN")).response_code)
        ' A rejected login stops the check before the search, which gives EXCEPTION.
        Assert.Equal(CStr(ResponseCode.EXCEPTION), CheckWith("GOPARKIT", Request("GP1"), Sub(app) app("GoParkitPassword") = "wrong").response_code)
    End Sub

    <Fact>
    Public Sub DisposeOfConnectionDisposesTheConfiguredClient()
        ' Only the configuration is read, so the factory stores the client without running a
        ' check.
        Dim application = NewApplicationState()
        ParkingClientFactory.ReadParkingClientConfig("PARK_MAGIC", application, New AppSettingsReader())
        ' "parkMagicClient" is the application-state key under which the factory stores this
        ' client's HttpClient.
        Dim client = CType(application("parkMagicClient"), HttpClient)

        ParkingClientFactory.DisposeOfConnection("PARK_MAGIC", application)

        ' The test expects GetAsync to throw ObjectDisposedException directly, not wrapped by
        ' Wait.
        Assert.Throws(Of ObjectDisposedException)(Sub() client.GetAsync("").Wait())
    End Sub

End Class
