Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Callers build the log text with BuildLogString first, then ProcessError reports it under a
''' service name.
''' </summary>
Public Interface IErrorHandler

    Sub ProcessError(serviceName As String, Optional exception As Exception = Nothing, Optional reason As String = Nothing)

    Sub BuildLogString(message As String)

    Sub BuildLogString(message As String, writeTimestamp As Boolean)

End Interface

Public Enum SOAP_Code

    Server
    Client

End Enum

''' <summary>
''' For parking Tickets response. Returns OK , NOT_FOUND, EXCEPTION
''' </summary>
Public Enum ResponseCode

    ''' <summary>
    ''' Order gives OK=0, NOT_FOUND=1, EXCEPTION=2; CType to String yields these digits, so
    ''' reordering changes reported codes.
    ''' </summary>
    OK
    NOT_FOUND
    EXCEPTION

End Enum

Partial Public Class ParkingSystemClient

    ''' <summary>
    ''' Performs Check Vehicle on a given Parking System
    ''' </summary>
    Public Overridable Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        ' Default for clients that do not override: always NOT_FOUND with an empty, non-null
        ' result list.
        Dim paymentResponse = New ParkingPaymentResponse With {
            .response_code = ResponseCode.NOT_FOUND,
            .responseList = New List(Of List(Of SqlParameter))
        }

        Return paymentResponse

    End Function

End Class
