' Data holders for a vehicle parking check. ParkingCheckRequest gathers the registration number,
' barcode, warden name, location and organisation that describe one check. ParkingPaymentResponse
' carries the outcome as a code, a message and a list of SQL parameter lists. The request
' constructor zeroes the coordinates, so a caller that knows a position must set Latitude and
' Longitude after construction. A new response starts with no list, an empty message and the
' EXCEPTION code, so a response that no check updates reports that code.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class ParkingCheckRequest

    Private _regNumber As String
    Property RegNumber As String
        Get
            Return _regNumber
        End Get
        Set(value As String)
            _regNumber = value
        End Set
    End Property

    Private _barcode As String
    Property Barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            _barcode = value
        End Set
    End Property

    Private _wardenName As String
    Property WardenName As String
        Get
            Return _wardenName
        End Get
        Set(value As String)
            _wardenName = value
        End Set
    End Property

    Private _longitude As Double
    Property Longitude As Double
        Get
            Return _longitude
        End Get
        Set(value As Double)
            _longitude = value
        End Set
    End Property

    Private _latitude As Double
    Property Latitude As Double
        Get
            Return _latitude
        End Get
        Set(value As Double)
            _latitude = value
        End Set
    End Property

    Private _locationId As Integer
    Property LocationId As Integer
        Get
            Return _locationId
        End Get
        Set(value As Integer)
            _locationId = value
        End Set
    End Property

    Private _organisationId As Integer
    Property OrganisationId As Integer
        Get
            Return _organisationId
        End Get
        Set(value As Integer)
            _organisationId = value
        End Set
    End Property

    ''' <summary>
    ''' Coordinates are not constructor arguments; every new request starts at 0,0 until they are
    ''' assigned.
    ''' </summary>
    Sub New(regNumber As String, barcode As String, wardenName As String, locationId As Integer, organisationId As Integer)
        ' 0,0 is itself a valid position, so a zero latitude and longitude cannot on its own mark
        ' a missing position.
        Me.Latitude = 0
        Me.Longitude = 0
        Me.RegNumber = regNumber
        Me.Barcode = barcode
        Me.WardenName = wardenName
        Me.LocationId = locationId
        Me.OrganisationId = organisationId
    End Sub

End Class

Public Class ParkingPaymentResponse

    ''' <summary>
    ''' The outer list holds groups of SqlParameter objects, one inner list per group. It is Nothing
    ''' after construction, so readers must check for Nothing before iterating.
    ''' </summary>
    Private _responseList As List(Of List(Of SqlParameter))
    Property responseList As List(Of List(Of SqlParameter))
        Get
            Return _responseList
        End Get
        Set(value As List(Of List(Of SqlParameter)))
            _responseList = value
        End Set
    End Property

    Private _response_code As String
    Property response_code As String
        Get
            Return _response_code
        End Get
        Set(value As String)
            _response_code = value
        End Set
    End Property

    Private _response_message As String
    Property response_message As String
        Get
            Return _response_message
        End Get
        Set(value As String)
            _response_message = value
        End Set
    End Property

    Sub New()
        ' Leaving the list as Nothing rather than empty lets a caller tell that no results were
        ' ever attached.
        responseList = Nothing
        response_message = ""
        ' response_code is a String, so EXCEPTION is converted and the default code is "2" until a
        ' check sets it.
        response_code = ResponseCode.EXCEPTION
    End Sub

End Class
