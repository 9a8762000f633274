Imports System.Reflection
Imports System.Web.Services
Imports System.Web.Services.Protocols

''' <summary>
''' Each test installs a fake HttpContext that tells WebService which SOAP version to report.
''' Dispose clears it, and the base class restores the test configuration.
''' </summary>
Public Class BO_WebServiceExceptionTests
    Inherits KeepsTestConfiguration

    Public Overrides Sub Dispose()
        ' Cleared so the next test does not inherit this request or its SOAP version.
        HttpContext.Current = Nothing
        MyBase.Dispose()
    End Sub

    Private Shared Function ServiceSpeaking(version As SoapProtocolVersion) As WebService
        ' The request URL given here is what the built faults report as their Actor.
        HttpContext.Current = New HttpContext(New HttpRequest("VehicleCheck.asmx", "http://127.0.0.1:8080/VehicleCheck.asmx", ""), New HttpResponse(New StringWriter()))
        ' Reads the non-public key under which WebService looks up the SOAP version in
        ' HttpContext.Items, so the version can be set without a real SOAP call.
        Dim slot = CStr(GetType(WebService).GetField("SoapVersionContextSlot", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        HttpContext.Current.Items(slot) = version
        Return New WebService()
    End Function

    <Fact>
    Public Sub Soap11FaultsCarryServerOrClientCodeAndDetailWithoutType()
        Dim builder As New BO_WebServiceException(ServiceSpeaking(SoapProtocolVersion.Soap11))
        Dim serverFault = builder.GetException("E42", "Plate missing")
        ' Changing FaultCode affects only later GetException calls. The fault already built keeps
        ' the server code.
        builder.FaultCode = SOAP_Code.Client
        Dim clientFault = builder.GetException("Bad request")

        Assert.Equal(SoapException.ServerFaultCode, serverFault.Code)
        Assert.Equal(SoapException.ClientFaultCode, clientFault.Code)
        Assert.Equal("http://127.0.0.1:8080/VehicleCheck.asmx", serverFault.Actor)
        Assert.Equal("Plate missing", serverFault.Detail("ExceptionMessage").InnerText)
        Assert.Equal("E42", serverFault.Detail("ExceptionCode").InnerText)
        ' Under SOAP 1.1 the detail carries the message and code but no ExceptionType element.
        Assert.Null(serverFault.Detail("ExceptionType"))
    End Sub

    <Fact>
    Public Sub Soap12FaultsCarryReceiverOrSenderCodeAndTheExceptionType()
        Dim builder As New BO_WebServiceException(ServiceSpeaking(SoapProtocolVersion.Soap12))
        Dim receiverFault = builder.GetException("E1", "Lookup failed", New InvalidOperationException())
        builder.FaultCode = SOAP_Code.Client

        Assert.Equal(Soap12FaultCodes.ReceiverFaultCode, receiverFault.Code)
        ' With no arguments, the fault still takes the code set on the builder, which here is
        ' Sender.
        Assert.Equal(Soap12FaultCodes.SenderFaultCode, builder.GetException().Code)
        Assert.Equal("System.InvalidOperationException", receiverFault.Detail("ExceptionType").InnerText)
    End Sub

End Class
