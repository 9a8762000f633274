''' <summary>
''' Tests the Begin/End asynchronous pattern on ParkingSystemClient. BeginCheckVehicle starts the
''' check and hands its IAsyncResult, carrying the caller's state object, to the callback.
''' EndCheckVehicle then yields the check's response. A subclass whose check always throws shows how
''' End surfaces that failure.
''' </summary>
Public Class ParkingSystemClientTests

    Private Class FailingClient
        Inherits ParkingSystemClient

        Public Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Task.Yield lets the call return an unfinished task first, so the exception faults the
        ''' task after BeginCheckVehicle has returned instead of during it.
        ''' </summary>
        Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
            Await Task.Yield()
            Throw New InvalidOperationException("API down")
        End Function
    End Class

    <Fact>
    Public Sub BeginEndGiveTheCheckResultAndCallTheCallbackWithIt()
        Dim client As New ParkingSystemClient(Nothing, Nothing)
        Dim called As New TaskCompletionSource(Of IAsyncResult)
        Dim ar = client.BeginCheckVehicle(Request("AB12"), Sub(r) called.SetResult(r), "state")

        ' The callback runs on another thread, so the test waits on the TaskCompletionSource, with
        ' a five-second limit that keeps a missing callback from hanging the run.
        Assert.True(called.Task.Wait(5000))
        Assert.Same(ar, called.Task.Result)
        Assert.Equal("state", ar.AsyncState)
        Assert.Equal(CStr(ResponseCode.NOT_FOUND), client.EndCheckVehicle(ar).response_code)
    End Sub

    <Fact>
    Public Sub EndRethrowsTheCheckFault()
        Dim client As New FailingClient()
        Dim ar = client.BeginCheckVehicle(Request("AB12"), Nothing, Nothing)

        ' The fault arrives wrapped in an AggregateException, with the check's own exception as
        ' its inner exception.
        Dim thrown = Assert.Throws(Of AggregateException)(Function() client.EndCheckVehicle(ar))
        Assert.Equal("API down", thrown.InnerException.Message)
    End Sub

End Class
