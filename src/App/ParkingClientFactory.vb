' Turns a configured client-type string into work for one parking system. GetParkingClient
' constructs the matching ParkingSystemClient subclass, ReadParkingClientConfig runs that class's
' shared ReadConfig, and DisposeOfConnection disposes of the HttpClient kept in application state.
' "NONE" is accepted only by ReadParkingClientConfig, where it reads the base settings;
' GetParkingClient throws for it as for any unknown name.
Imports System.Configuration
Imports System.Net.Http
Imports System.Web

Public Class ParkingClientFactory

    Public Shared Function GetParkingClient(clientType As String, application As HttpApplicationState, errorHandler As IErrorHandler) As ParkingSystemClient

        Dim parkingClient As ParkingSystemClient = Nothing

        Select Case clientType

            Case "PARK_MAGIC"

                parkingClient = New ParkMagicClient(application, errorHandler)

            Case "PAY_ZONE"

                parkingClient = New PayZoneClient(application, errorHandler)

            Case "PARKBYTEXT"

                parkingClient = New ParkByTextClient(application, errorHandler)

            Case "GOPARKIT"

                parkingClient = New GoParkitClient(application, errorHandler)

            Case Else

                ' Also reached for "NONE", so with no parking system configured no client can be
                ' created.
                Throw New Exception("Invalid Parking Client name found in Web.config file.")

        End Select

        Return parkingClient

    End Function

    Public Shared Sub ReadParkingClientConfig(clientType As String, application As HttpApplicationState, configReader As AppSettingsReader)

        Select Case clientType

            Case "NONE"

                ParkingSystemClient.ReadConfig(application, configReader)

            Case "PARK_MAGIC"

                ParkMagicClient.ReadConfig(application, configReader)

            Case "PAY_ZONE"

                PayZoneClient.ReadConfig(application, configReader)

            Case "PARKBYTEXT"

                ParkByTextClient.ReadConfig(application, configReader)

            Case "GOPARKIT"

                GoParkitClient.ReadConfig(application, configReader)

            Case Else

                Throw New Exception("Invalid Parking Client name found in Web.config file.")

        End Select

    End Sub

    ''' <summary>
    ''' Only three types have an HttpClient disposed here; PAY_ZONE, NONE and unknown names fall
    ''' through and nothing is disposed.
    ''' </summary>
    Public Shared Sub DisposeOfConnection(clientType As String, application As HttpApplicationState)

        Select Case clientType

            Case "PARK_MAGIC"

                Dim client As HttpClient = CType(application("parkMagicClient"), HttpClient)
                client.Dispose()

            Case "PARKBYTEXT"

                ' This type's client is stored under "PayByTextClient", a key that differs from
                ' the type string.
                Dim clientPayByText As HttpClient = CType(application("PayByTextClient"), HttpClient)
                clientPayByText.Dispose()

            Case "GOPARKIT"

                Dim client As HttpClient = CType(application("GoParkitClient"), HttpClient)
                client.Dispose()

        End Select

    End Sub

End Class
