Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

''' <summary>
''' Builds SoapException faults for a web service. The fault code name follows the service's SOAP
''' version.
''' </summary>
Public Class BO_WebServiceException

    Private m_ServicePointer As Web.Services.WebService
    Private m_SoapFaultCode As SOAP_Code

    Public Property FaultCode() As SOAP_Code
        Get
            Return m_SoapFaultCode
        End Get
        Set(ByVal value As SOAP_Code)
            m_SoapFaultCode = value
        End Set
    End Property

    Public Sub New(ByVal service As System.Web.Services.WebService)
        m_ServicePointer = service
        ' Faults are server-side until FaultCode is changed.
        m_SoapFaultCode = SOAP_Code.Server
    End Sub

    Public Function GetException() As Web.Services.Protocols.SoapException
        Return GetException("Web Server Application Exception")
    End Function

    ''' <summary>
    ''' Builds a fault with no detail element and no actor.
    ''' </summary>
    Public Function GetException(ByVal msg As String) As Web.Services.Protocols.SoapException
        'CALLED WHEN THERE IS A PROBLEM WITH THE SOAP REQUEST AT THE WEB SERVICE LEVEL
        Return New Web.Services.Protocols.SoapException(msg, SoapFaultCode)
    End Function

    ''' <summary>
    ''' The detail holds ExceptionMessage, then ExceptionCode, then ExceptionType only when ex is
    ''' given. A current HTTP request is required, because its URL becomes the fault actor and
    ''' HttpContext.Current is Nothing outside one.
    ''' </summary>
    Public Function GetException(ByVal ErrorCode As String, ByVal msg As String, Optional ByVal ex As Exception = Nothing) As Web.Services.Protocols.SoapException

        Dim doc As XmlDocument = New XmlDocument()

        ' The detail element must use SoapException.DetailElementName for ASP.NET to emit it as
        ' the fault's detail.
        Dim newNode As XmlNode = doc.CreateNode(XmlNodeType.Element, Web.Services.Protocols.SoapException.DetailElementName.Name, Web.Services.Protocols.SoapException.DetailElementName.Namespace)
        Dim newMsg As XmlNode = doc.CreateNode(XmlNodeType.Element, "ExceptionMessage", "")
        newMsg.InnerText = msg

        Dim newCode As XmlNode = doc.CreateNode(XmlNodeType.Element, "ExceptionCode", "")
        newCode.InnerText = ErrorCode

        'These are the custom SoapException fields which we pass to the constructor
        newNode.AppendChild(newMsg)
        newNode.AppendChild(newCode)

        Dim newType As XmlNode = doc.CreateNode(XmlNodeType.Element, "ExceptionType", "")
        If Not IsNothing(ex) Then
            newType.InnerText = ex.GetType().ToString()
            newNode.AppendChild(newType)
        End If

        '************************
        'NOTE::: The client will not have access to the Detail node, only if they use SoapException 
        'by adding a reference to the namespace:
        'Imports System.Web.Services.Protocols 
        '*************************

        Dim newException As Web.Services.Protocols.SoapException = New System.Web.Services.Protocols.SoapException(msg, SoapFaultCode, System.Web.HttpContext.Current.Request.Url.ToString(), newNode)
        Return newException

    End Function

    ''' <summary>
    ''' SOAP 1.2 names the codes Receiver and Sender; every other version gets the 1.1 names Server
    ''' and Client. Any SOAP_Code other than Server or Client leaves the result as Nothing.
    ''' </summary>
    Private Function SoapFaultCode() As XmlQualifiedName

        SoapFaultCode = Nothing

        If m_ServicePointer.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap12 Then
            'SOAP 1.2 Specifies:
            'Client	Message was incorrectly formed or did not contain the appropriate information in order to succeed. For example, the message could lack the proper authentication or payment information. It is generally an indication that the message should not be resent without change.
            'DataEncodingUnknown	The SOAP mandatory attribute "encodingStyle" is missing or the value is invalid.
            'MustUnderstand	One or more mandatory SOAP header blocks were not understood.
            'VersionMismatch	Used when the SOAP message was expected to contain an element in the SOAP envelope namespace but the element was actually in a different namespace.
            'Server	Server error

            Select Case m_SoapFaultCode
                Case SOAP_Code.Server
                    SoapFaultCode = Web.Services.Protocols.Soap12FaultCodes.ReceiverFaultCode
                Case SOAP_Code.Client
                    SoapFaultCode = Web.Services.Protocols.Soap12FaultCodes.SenderFaultCode
            End Select

        Else
            'ClientFaultCode:     A SOAP error which occurs because the message is malformed or contains invalid data
            'ServerFaultCode:     Any error that causes the Web Service to terminate unexpectedly
            Select Case m_SoapFaultCode
                Case SOAP_Code.Server
                    SoapFaultCode = Web.Services.Protocols.SoapException.ServerFaultCode
                Case SOAP_Code.Client
                    SoapFaultCode = Web.Services.Protocols.SoapException.ClientFaultCode
            End Select
        End If

    End Function

End Class
