''' <summary>
''' Checks the New_mPark proxy's lookup of virtual permits by plate through all three calling styles
''' it offers: the synchronous call, the Begin/End pair, and the Completed event. The URL is read
''' from the test configuration and set on the proxy by hand. A plate with no permits returns an
''' empty array. The event path waits up to 30 seconds for the handler to complete a
''' TaskCompletionSource.
''' </summary>
Public Class NewmParkProxyTests
    Inherits KeepsTestConfiguration

    <Fact>
    Public Sub SyncBeginEndAndCompletedEventCallsReturnThePlatesVirtualPermits()
        Dim url = System.Configuration.ConfigurationManager.AppSettings("New_mPark.ParkingIntegrationWS")
        Dim proxy As New New_mPark.ParkingIntegrationWSService()
        ' The proxy's own lookup of that setting runs after Mono has switched to web.config files.
        proxy.Url = url

        Dim permits = proxy.getVirtualPermitByPlateNumber("MP1")
        Assert.Equal(880001L, permits.Single().vpId)
        Assert.Equal("ACTIVE", permits.Single().status)
        Assert.Empty(proxy.getVirtualPermitByPlateNumber("UNKNOWN"))

        Dim ar = proxy.BegingetVirtualPermitByPlateNumber("MP1", Nothing, Nothing)
        Assert.Equal(120, proxy.EndgetVirtualPermitByPlateNumber(ar).Single().duration)

        Dim completed As New TaskCompletionSource(Of New_mPark.virtualPermitObject())
        AddHandler proxy.getVirtualPermitByPlateNumberCompleted, Sub(sender, e) completed.SetResult(e.Result)
        proxy.getVirtualPermitByPlateNumberAsync("MP1")
        Assert.True(completed.Task.Wait(30000))
        Assert.Equal("MP1", completed.Task.Result.Single().plateNumber)
    End Sub

End Class
