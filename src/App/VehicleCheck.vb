' Handles one handheld vehicle check as a SOAP web method. It starts Permit, PVT and HHQuery
' calls, and a parking client call unless Application "parkingClientType" is "NONE", then waits up
' to 60 seconds for them. Their results become SqlParameter lists for a clone of the DecisionMaker
' held in Application state, and its DecisionResult fills the response. Any ProcessError call sets
' serviceFailure, and later steps test that flag and jump to LastCalledTask. Log lines collect in
' logString only when debugOn is set, and are appended to the log file under a shared lock before
' every return.
#Region "Imports"

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO

Imports DecisionLibrary.Welsanex.DecisionLibrary
Imports gTicket.DAL


#End Region

''' <summary>
''' CheckVehicleStatus passes Me to ParkingClientFactory, so this class also acts as the
''' IErrorHandler that receives ProcessError and BuildLogString calls.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<WebService(Namespace:="http://gticket.example/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class VehicleCheck
    Inherits System.Web.Services.WebService
    Implements IErrorHandler

#Region "Global Variable Declaration"
    ''' <summary>
    ''' The five public settings are copied again from Application state at the start of each
    ''' CheckVehicleStatus call.
    ''' </summary>
    Public logFileName As String
    Public debugOn As Boolean
    Public serviceRevisionNumber As String
    Public writeTimeStamp As Boolean
    Public decisionLibraryConnString As String

    ''' <summary>
    ''' Created at the start of each call. ProcessError writes failure text into it, so it must
    ''' exist before any step can fail.
    ''' </summary>
    Private objResponse As CheckVehicleStatusResponse
    Private parkingSystem As ParkingSystemClient
    Private parkingRes As ParkingPaymentResponse
    Private CheckPermits As getPermitData.HHgetPermitData
    Private permitReq As getPermitData.HHGetPermitByRegRequest
    Private permitRes As getPermitData.HHGetPermitByRegResponse
    Private CheckPVTs As getPvtData.HHgetPVTData
    Private pvtReq As getPvtData.HHGetPVTsRequest
    Private pvtRes As getPvtData.HHGetPVTsResponse
    Private getDataProxy As HHQuery.HHQueryWS
    Private getDataReq As HHQuery.HHQueryWSRequest
    Private getDataRes As HHQuery.HHQueryWSResponse
    ''' <summary>
    ''' Stays Nothing unless the Permit service answers 701, so the decision module then gets an
    ''' empty permit list.
    ''' </summary>
    Private permitResponse() As Object = Nothing
    ''' <summary>
    ''' Stays Nothing unless the PVT service answers 110.
    ''' </summary>
    Private pvtResponse() As Object = Nothing
    ''' <summary>
    ''' Set by ProcessError and by the HHQuery failure branches. Once True, each later check skips
    ''' the remaining steps and goes to LastCalledTask.
    ''' </summary>
    Private serviceFailure As Boolean = False
    Private m_maker As DecisionMaker
    ''' <summary>
    ''' Copied from the request so that ProcessError can echo the contravention code in a failure
    ''' response.
    ''' </summary>
    Private contraCode As Integer
    ''' <summary>
    ''' The handheld's locale, used by ProcessError to choose the language of the failure message.
    ''' Outgoing service requests are sent with "en".
    ''' </summary>
    Private hhLocale As String
    Private tw As TextWriter
    ''' <summary>
    ''' Starts as Nothing. BuildLogString appends to it for the whole request, and the text is
    ''' written to the file in one go at LastCalledTask.
    ''' </summary>
    Private logString As String = Nothing
    ''' <summary>
    ''' Shared, so all instances in the application domain take turns appending to the same log
    ''' file.
    ''' </summary>
    Private Shared ReadOnly logFileLock As New Object
#End Region

#Region "Check Vehicle Status Web Method"

    ''' <summary>
    ''' Returns objResponse on every path. It is filled either from the decision result or, after
    ''' any failure, from the failure message that ProcessError loads.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckVehicleStatus(ByVal objRequest As CheckVehicleStatusRequest) As CheckVehicleStatusResponse

        ' These are read from Application state on each call, so changes made there take effect on
        ' the next request.
        logFileName = CType(Application("logFileName"), String)
        debugOn = CType(Application("debugOn"), Boolean)
        serviceRevisionNumber = CType(Application("serviceRevisionNumber"), String)
        writeTimeStamp = CType(Application("writeTimeStamp"), Boolean)
        decisionLibraryConnString = CType(Application("decisionLibraryConnString"), String)

        ' The full request is logged up front, but only when debugOn is set, because
        ' BuildLogString does nothing otherwise.
        BuildLogString("AttendantID " & objRequest.Attendant & ", quering Vehicle Details - PlateNo:" & objRequest.Reg & ", PlateCountryID:" & objRequest.VehicleCountry & ", PlateCategoryID:" & objRequest.VehicleCategory & ", PlateTypeID:" & objRequest.VehicleType _
                        & ", TicketNumber:" & objRequest.TicketNumber & ", MakeID:" & objRequest.Make & ", ModelID:" & objRequest.Model & ", ColourID:" & objRequest.Colour & ", ContraCode:" & objRequest.ContraventionCode & ", LocationID:" & objRequest.Location _
                        & ", Tariff/Bay:" & objRequest.Tariff & ", Handheld:" & objRequest.Handheld & ", S/W version:" & objRequest.SoftwareVersion & ", UserType:" & objRequest.UserType & ", Locale:" & objRequest.Locale & ", OrgID:" & objRequest.OrganisationID _
                        & ", hhDateTime:" & objRequest.hhDateTime & ", Latitude:" & objRequest.Latitude & ", Longitude:" & objRequest.Longitude & ", FixType:" & objRequest.FixType & ", SatsCount:" & objRequest.SatsCount & ", SatsUsed:" & objRequest.SatsUsed _
                        & ", Speed:" & objRequest.Speed & ", Heading:" & objRequest.Heading & ", PDop:" & objRequest.PDop & ", VDop:" & objRequest.VDop & ", HDop:" & objRequest.HDop & ", ParkingBarcode:" & objRequest.ParkingBarcode, writeTimeStamp)

        objResponse = New CheckVehicleStatusResponse

        Dim asyncRsltPermit As IAsyncResult = Nothing
        Dim asyncRsltPvt As IAsyncResult = Nothing
        Dim asyncRsltQD As IAsyncResult = Nothing
        Dim asyncRsltParkingSystem As IAsyncResult = Nothing

        contraCode = objRequest.ContraventionCode
        hhLocale = objRequest.Locale

        CheckPermits = New getPermitData.HHgetPermitData
        permitReq = New getPermitData.HHGetPermitByRegRequest
        permitRes = New getPermitData.HHGetPermitByRegResponse

        permitReq.plateNumber = objRequest.Reg
        permitReq.vehicleCountryID = objRequest.VehicleCountry
        permitReq.vehicleCategoryID = objRequest.VehicleCategory
        ' The type is sent as -1 rather than objRequest.VehicleType. VehicleType still reaches the
        ' decision module as @intType.
        permitReq.vehicleTypeID = -1
        permitReq.locale = "en"
        permitReq.operation = "HHWebService_CheckVehicleStatus"

        BuildLogString("Invoking the Permit web service asynchronously", writeTimeStamp)
        ' No callback or state is given. Completion is detected later through AsyncWaitHandle and
        ' IsCompleted.
        asyncRsltPermit = CheckPermits.BeginHHGetPermitByReg(permitReq, Nothing, Nothing)

        CheckPVTs = New getPvtData.HHgetPVTData
        pvtReq = New getPvtData.HHGetPVTsRequest
        pvtRes = New getPvtData.HHGetPVTsResponse

        pvtReq.plateNumber = objRequest.Reg
        pvtReq.vehicleCountryID = objRequest.VehicleCountry
        pvtReq.vehicleCategoryID = objRequest.VehicleCategory
        pvtReq.vehicleTypeID = -1
        ' Only PVTs that are not closed are requested.
        pvtReq.includeClosed = False
        pvtReq.locale = "en"
        pvtReq.operation = "HHWebService_CheckVehicleStatus"

        BuildLogString("Invoking the PVT web service asynchronously", writeTimeStamp)
        asyncRsltPvt = CheckPVTs.BeginHHgetPVTsByReg(pvtReq, Nothing, Nothing)

        getDataReq = New HHQuery.HHQueryWSRequest
        getDataRes = New HHQuery.HHQueryWSResponse

        getDataReq.countryID = objRequest.VehicleCountry
        getDataReq.categoryID = objRequest.VehicleCategory
        getDataReq.typeID = -1
        getDataReq.locationID = objRequest.Location
        getDataReq.attendantID = objRequest.Attendant

        ' here we query the cache obj 'wardenNames', which contains attendantID and name pairs. If it does not contain the attendantID, the name is fetched synchronously
        Dim hashTable As System.Collections.Concurrent.ConcurrentDictionary(Of Int32, String) = Application("wardenNames")
        ' Stays "" until the cache or the synchronous call supplies it. It is passed to the
        ' parking request.
        Dim wardenName As String = ""
        Dim wardenReadSynchronously As Boolean = False
        ' On a cache miss, HHQuery must run before the parking request is built, because that
        ' request needs the warden name.
        If Not hashTable.ContainsKey(objRequest.Attendant) Then

            BuildLogString("Invoking the HHQueryWS web service synchronously to get Warden Name", writeTimeStamp)
            ' The HHQuery step below skips EndgetDataForHandheld on this path, since no
            ' asynchronous call was begun.
            wardenReadSynchronously = True

            ' A Nothing asyncRsltQD tells the wait-handle selection and the completion checks
            ' below that there is no HHQuery call to wait for.
            asyncRsltQD = Nothing
            getDataProxy = New HHQuery.HHQueryWS

            Try
                getDataRes = getDataProxy.getDataForHandheld(getDataReq)

                If getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" Then

                    BuildLogString("HHQueryWS web service has returned data successfully", writeTimeStamp)
                    wardenName = getDataRes.attendantName
                    ' The name is added to the dictionary in Application state, so later requests
                    ' for this attendant take the asynchronous branch. A request that fetched it at
                    ' the same time has already added it.
                    hashTable.TryAdd(getDataReq.attendantID, wardenName)
                    BuildLogString("Warden: " & wardenName & " saved successfully.", writeTimeStamp)

                Else
                    BuildLogString("HHQueryWS web service did not get data", writeTimeStamp)
                    ProcessError("HHQuery")
                    serviceFailure = True
                End If

            Catch ex As Exception
                BuildLogString("Error calling the HHQueryWS web service", writeTimeStamp)
                ProcessError("HHQuery", ex)
                serviceFailure = True
            End Try

            ' Jumps straight to writing the log and returning objResponse, which ProcessError has
            ' filled with the failure message. The Permit and PVT results are never read on this
            ' path.
            If serviceFailure Then GoTo LastCalledTask

            BuildLogString("Finished invoking the HHQueryWS web service", writeTimeStamp)

        Else

            ' On a cache hit the name comes from the dictionary, but HHQuery is still called
            ' asynchronously, because its country, category, type, permit zone and location name
            ' feed the decision parameters.
            wardenName = hashTable.Item(objRequest.Attendant)
            BuildLogString("Invoking the HHQueryWS web service asynchronously", writeTimeStamp)
            getDataProxy = New HHQuery.HHQueryWS
            asyncRsltQD = getDataProxy.BegingetDataForHandheld(getDataReq, Nothing, Nothing)

        End If

        'Start Invoking Parking System Vehicle Check Web Service
        Dim isCompletedParkingSystem As Boolean = True
        ' Any value other than "NONE" is handed to ParkingClientFactory to pick the client. Me is
        ' passed along as the error handler.
        If Application.Item("parkingClientType") <> "NONE" Then
            BuildLogString("Invoking the " & Application("parkingClientType") & " web service asynchronously", writeTimeStamp)
            Me.parkingSystem = ParkingClientFactory.GetParkingClient(Application("parkingClientType"), Application, Me)
            Dim parkingReq As New ParkingCheckRequest(objRequest.Reg, objRequest.ParkingBarcode, wardenName, objRequest.Location, objRequest.OrganisationID)
            asyncRsltParkingSystem = Me.parkingSystem.BeginCheckVehicle(parkingReq, Nothing, Nothing)
        End If
        'End Invoking Parking System Vehicle Check Web Service

        Dim threadDelay As Integer = 60000
        Dim waitHandles As System.Threading.WaitHandle()
        ' Permit and PVT handles are always included. HHQuery and parking are added only when they
        ' were begun, which gives four combinations. For example, with a cached warden and parking
        ' set to "NONE", the third branch waits on three handles.
        If asyncRsltQD Is Nothing And asyncRsltParkingSystem Is Nothing Then
            waitHandles = New System.Threading.WaitHandle() {
                      asyncRsltPermit.AsyncWaitHandle,
                      asyncRsltPvt.AsyncWaitHandle
                      }
        ElseIf asyncRsltQD Is Nothing Then
            waitHandles = New System.Threading.WaitHandle() {
                     asyncRsltPermit.AsyncWaitHandle,
                     asyncRsltPvt.AsyncWaitHandle,
                     asyncRsltParkingSystem.AsyncWaitHandle
                     }
        ElseIf asyncRsltParkingSystem Is Nothing Then
            waitHandles = New System.Threading.WaitHandle() {
                       asyncRsltPermit.AsyncWaitHandle,
                       asyncRsltPvt.AsyncWaitHandle,
                       asyncRsltQD.AsyncWaitHandle
                       }
        Else
            waitHandles = New System.Threading.WaitHandle() {
                       asyncRsltPermit.AsyncWaitHandle,
                       asyncRsltPvt.AsyncWaitHandle,
                       asyncRsltParkingSystem.AsyncWaitHandle,
                       asyncRsltQD.AsyncWaitHandle
                       }
        End If

        ' The Boolean returned by WaitAll is ignored. After a timeout, each call's IsCompleted
        ' flag decides whether its result is read or treated as timed out.
        System.Threading.WaitHandle.WaitAll(waitHandles, threadDelay)

        Dim isCompletedPermit As Boolean = asyncRsltPermit.IsCompleted
        Dim isCompletedPvt As Boolean = asyncRsltPvt.IsCompleted
        Dim isCompletedQD As Boolean = True
        If asyncRsltQD IsNot Nothing Then
            isCompletedQD = asyncRsltQD.IsCompleted
        End If
        If asyncRsltParkingSystem IsNot Nothing Then
            isCompletedParkingSystem = asyncRsltParkingSystem.IsCompleted
        End If

        Try

            If isCompletedPermit = True Then

                permitRes = CheckPermits.EndHHGetPermitByReg(asyncRsltPermit)

                ' Codes are compared as numbers: 700 is a service error, 701 means permits were
                ' found, and 702 means none were found. Any other code falls through with no error
                ' and leaves permitResponse as Nothing.
                If permitRes.response_code = 700.0 Then

                    BuildLogString("Error in web service when searching permits", writeTimeStamp)
                    ProcessError("Permit")

                ElseIf permitRes.response_code = 701.0 Then

                    BuildLogString("Permits found, sending to decision making module ", writeTimeStamp)
                    permitResponse = permitRes.Permits

                ElseIf permitRes.response_code = 702.0 Then

                    BuildLogString("No Permits found relating to the vehicle plate details provided", writeTimeStamp)

                End If

            Else

                ' Abort cancels the pending request on the proxy, and ProcessError then records a
                ' timeout failure.
                CheckPermits.Abort()
                BuildLogString("Call to Permit web service has timed out", writeTimeStamp)
                ProcessError("Permit")

            End If

        Catch ex As Exception

            BuildLogString("Error invoking the Permit web service: " & ex.ToString, writeTimeStamp)
            ProcessError("Permit", ex)

        Finally

            BuildLogString("Finished invoking the Permit web service", writeTimeStamp)

        End Try

        ' The empty Then branch means that everything up to the end of the If runs only while no
        ' step has failed.
        If serviceFailure Then
        Else

            Try

                If (isCompletedPvt = True) Then

                    pvtRes = CheckPVTs.EndHHgetPVTsByReg(asyncRsltPvt)

                    ' 120 is a service error, 110 means PVTs were found, and 100 means none were
                    ' found. Other codes pass silently.
                    If pvtRes.response_code = 120.0 Then

                        BuildLogString("Error in web service when searching for PVTs", writeTimeStamp)
                        ProcessError("PVT")

                    ElseIf pvtRes.response_code = 110.0 Then

                        BuildLogString("PVTs found, sending to decision making module ", writeTimeStamp)
                        pvtResponse = pvtRes.PVTs

                    ElseIf pvtRes.response_code = 100.0 Then

                        BuildLogString("No PVTs found relating to the vehicle plate details provided", writeTimeStamp)

                    End If

                Else

                    CheckPVTs.Abort()
                    BuildLogString("Call to PVT web service has timed out", writeTimeStamp)
                    ProcessError("PVT")

                End If

            Catch ex As Exception

                BuildLogString("Error invoking the PVT web service: " & ex.ToString, writeTimeStamp)
                ProcessError("PVT", ex)

            Finally

                BuildLogString("Finished invoking the PVT web service", writeTimeStamp)

            End Try

            If serviceFailure Then GoTo LastCalledTask

            'Start Calling Parking Web Service
            If Application.Item("parkingClientType") <> "NONE" Then
                Try
                    ' Parking codes are OK virtual permits found, later passed on as payments,
                    ' NOT_FOUND none found, and EXCEPTION an error carrying response_message. A
                    ' Nothing response also counts as an error.
                    If isCompletedParkingSystem = True Then
                        ' parkingRes is a field. It stays Nothing when the call timed out or was
                        ' never made, and the payment step below relies on that.
                        parkingRes = Me.parkingSystem.EndCheckVehicle(asyncRsltParkingSystem)
                        If parkingRes Is Nothing Then
                            BuildLogString("Null response error from Parking web service.", writeTimeStamp)
                            ProcessError("Parking System")
                        Else
                            If parkingRes.response_code = ResponseCode.OK Then
                                BuildLogString("Parking client found virtual permits, sending to decision making module", writeTimeStamp)
                            ElseIf parkingRes.response_code = ResponseCode.NOT_FOUND Then
                                BuildLogString("Parking client found  did not find virtual permits", writeTimeStamp)
                            ElseIf parkingRes.response_code = ResponseCode.EXCEPTION Then
                                BuildLogString("Error calling the Parking web service: " & parkingRes.response_message, writeTimeStamp)
                                ProcessError("Parking System")
                            End If
                        End If
                    Else
                        BuildLogString("Call to parking web service has timed out", writeTimeStamp)
                        ProcessError("Parking System")
                    End If
                Catch ex As Exception
                    BuildLogString("Error calling the parking web service", writeTimeStamp)
                    ProcessError("Parking System", ex)
                Finally
                    BuildLogString("Finished invoking the " & Application("parkingClientType") & " web service", writeTimeStamp)
                End Try
            End If
            If serviceFailure Then GoTo LastCalledTask

            'End Calling Parking Web Service
            Try

                If wardenReadSynchronously = False And isCompletedQD = True Then

                    getDataRes = getDataProxy.EndgetDataForHandheld(asyncRsltQD)
                    If getDataRes IsNot Nothing AndAlso getDataRes.statusMessage = "Success" Then
                        BuildLogString("HHQueryWS web service has returned data successfully, sending to decision making module", writeTimeStamp)
                    Else
                        BuildLogString("HHQueryWS web service did not get data", writeTimeStamp)
                        ProcessError("HHQuery")
                        serviceFailure = True
                    End If

                End If

            Catch ex As Exception
                BuildLogString("Error calling the HHQueryWS web service", writeTimeStamp)
                ProcessError("HHQuery", ex)
                serviceFailure = True
            Finally
                BuildLogString("Finished invoking the HHQueryWS web service", writeTimeStamp)
            End Try

            If serviceFailure Then GoTo LastCalledTask

            ' The wait handles are closed only on this path, once every result has been read.
            asyncRsltPermit.AsyncWaitHandle.Close()
            asyncRsltPvt.AsyncWaitHandle.Close()
            If Not (asyncRsltParkingSystem Is Nothing) Then asyncRsltParkingSystem.AsyncWaitHandle.Close()
            If Not (asyncRsltQD Is Nothing) Then asyncRsltQD.AsyncWaitHandle.Close()

            BuildLogString("Organising data to be sent to decision making module", writeTimeStamp)

            ' sqlParamList holds the request itself. The other three lists hold one inner
            ' parameter list for each permit, PVT or payment row.
            Dim sqlParamList As New List(Of SqlParameter)
            Dim sqlParamListPermit As New List(Of List(Of SqlParameter))
            Dim sqlParamListPVT As New List(Of List(Of SqlParameter))
            Dim sqlParamListParkingPayment As New List(Of List(Of SqlParameter))
            Dim idx As Integer = 0

            sqlParamList.Add(AddSqlParameter("@nvTicketNumber", SqlDbType.NVarChar, objRequest.TicketNumber))
            sqlParamList.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, objRequest.Reg))
            sqlParamList.Add(AddSqlParameter("@intCountry", SqlDbType.Int, objRequest.VehicleCountry))
            sqlParamList.Add(AddSqlParameter("@intCategory", SqlDbType.Int, objRequest.VehicleCategory))
            sqlParamList.Add(AddSqlParameter("@intType", SqlDbType.Int, objRequest.VehicleType))
            sqlParamList.Add(AddSqlParameter("@intMake", SqlDbType.Int, objRequest.Make))
            sqlParamList.Add(AddSqlParameter("@intModel", SqlDbType.Int, objRequest.Model))
            sqlParamList.Add(AddSqlParameter("@intColour", SqlDbType.Int, objRequest.Colour))
            sqlParamList.Add(AddSqlParameter("@intContraventionCode", SqlDbType.Int, objRequest.ContraventionCode))
            sqlParamList.Add(AddSqlParameter("@intLocation", SqlDbType.Int, objRequest.Location))
            sqlParamList.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, objRequest.Tariff))
            sqlParamList.Add(AddSqlParameter("@intAttendant", SqlDbType.Int, objRequest.Attendant))
            sqlParamList.Add(AddSqlParameter("@nvHandheld", SqlDbType.NVarChar, objRequest.Handheld))
            sqlParamList.Add(AddSqlParameter("@nvSoftwareVersion", SqlDbType.NVarChar, objRequest.SoftwareVersion))
            sqlParamList.Add(AddSqlParameter("@nvUserType", SqlDbType.NVarChar, objRequest.UserType))
            sqlParamList.Add(AddSqlParameter("@intOrganisationID", SqlDbType.Int, objRequest.OrganisationID))
            sqlParamList.Add(AddSqlParameter("@nvLocale", SqlDbType.NVarChar, objRequest.Locale))
            sqlParamList.Add(AddSqlParameter("@dtHHDateTime", SqlDbType.DateTime, objRequest.hhDateTime))
            sqlParamList.Add(AddSqlParameter("@flLatitude", SqlDbType.Float, objRequest.Latitude))
            sqlParamList.Add(AddSqlParameter("@flLongitude", SqlDbType.Float, objRequest.Longitude))
            sqlParamList.Add(AddSqlParameter("@intFixType", SqlDbType.Int, objRequest.FixType))
            sqlParamList.Add(AddSqlParameter("@intSatsCount", SqlDbType.Int, objRequest.SatsCount))
            sqlParamList.Add(AddSqlParameter("@intSatsUsed", SqlDbType.Int, objRequest.SatsUsed))
            sqlParamList.Add(AddSqlParameter("@flSpeed", SqlDbType.Float, objRequest.Speed))
            sqlParamList.Add(AddSqlParameter("@intHeading", SqlDbType.Int, objRequest.Heading))
            sqlParamList.Add(AddSqlParameter("@intPDop", SqlDbType.Int, objRequest.PDop))
            sqlParamList.Add(AddSqlParameter("@intVDop", SqlDbType.Int, objRequest.VDop))
            sqlParamList.Add(AddSqlParameter("@intHDop", SqlDbType.Int, objRequest.HDop))
            ' All five lookup parameters share one test, which is on country only. For example, a
            ' successful reply with an empty country sends DBNull for category, type, permit zone
            ' and location name as well.
            sqlParamList.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success") OrElse String.IsNullOrEmpty(getDataRes.country) = True, DBNull.Value, getDataRes.country)))
            sqlParamList.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success") OrElse String.IsNullOrEmpty(getDataRes.country) = True, DBNull.Value, getDataRes.category)))
            sqlParamList.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success") OrElse String.IsNullOrEmpty(getDataRes.country) = True, DBNull.Value, getDataRes.type)))
            sqlParamList.Add(AddSqlParameter("@nvPermitZone", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success") OrElse String.IsNullOrEmpty(getDataRes.country) = True, DBNull.Value, getDataRes.permitZone)))
            sqlParamList.Add(AddSqlParameter("@nvLocationName", SqlDbType.NVarChar, IIf((getDataRes Is Nothing OrElse getDataRes.statusMessage <> "Success") OrElse String.IsNullOrEmpty(getDataRes.country) = True, DBNull.Value, getDataRes.locationName)))

            ' permitResponse is an Object array, so the field reads are late bound. For example,
            ' two permits give sqlParamListPermit two inner lists of ten parameters each, in the
            ' service's order.
            If permitResponse IsNot Nothing Then
                Dim count As Integer = permitResponse.Length
                idx = 0
                While idx < count
                    Dim sqlParamListPerIdx As New List(Of SqlParameter)
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvPermitNumber", SqlDbType.NVarChar, permitResponse(idx).permitNumber))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvPermitType", SqlDbType.NVarChar, permitResponse(idx).permitType))
                    sqlParamListPerIdx.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, permitResponse(idx).dateIssued))
                    sqlParamListPerIdx.Add(AddSqlParameter("@dtDateValidUntil", SqlDbType.DateTime, permitResponse(idx).dateValidUntil))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, permitResponse(idx).stage))
                    sqlParamListPerIdx.Add(AddSqlParameter("@intStageID", SqlDbType.Int, permitResponse(idx).stageID))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvZone", SqlDbType.NVarChar, permitResponse(idx).zone))
                    sqlParamListPerIdx.Add(AddSqlParameter("@decRenewalFees", SqlDbType.Decimal, permitResponse(idx).renewalFees))
                    sqlParamListPerIdx.Add(AddSqlParameter("@bitRenewable", SqlDbType.Bit, permitResponse(idx).renewable))
                    sqlParamListPerIdx.Add(AddSqlParameter("@intGracePeriod", SqlDbType.Int, permitResponse(idx).gracePeriod))
                    idx += 1
                    sqlParamListPermit.Add(sqlParamListPerIdx)
                End While
            End If

            ' Each PVT becomes one inner list of eleven parameters. @nvReg and @nvCountry here
            ' come from the PVT record, not from the request.
            If pvtResponse IsNot Nothing Then
                Dim count As Integer = pvtResponse.Length
                idx = 0
                While idx < count
                    Dim sqlParamListPerIdx As New List(Of SqlParameter)
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvPvtNumber", SqlDbType.NVarChar, pvtResponse(idx).pvtNumber))
                    sqlParamListPerIdx.Add(AddSqlParameter("@dtDateIssued", SqlDbType.DateTime, pvtResponse(idx).issueDate))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvStage", SqlDbType.NVarChar, pvtResponse(idx).stage))
                    sqlParamListPerIdx.Add(AddSqlParameter("@intStageID", SqlDbType.Int, pvtResponse(idx).stageID))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvCountry", SqlDbType.NVarChar, pvtResponse(idx).vehicleCountry))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvCategory", SqlDbType.NVarChar, pvtResponse(idx).vehicleCategory))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvType", SqlDbType.NVarChar, pvtResponse(idx).vehicleType))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvReg", SqlDbType.NVarChar, pvtResponse(idx).plateNumber))
                    sqlParamListPerIdx.Add(AddSqlParameter("@nvLocation", SqlDbType.NVarChar, pvtResponse(idx).location))
                    sqlParamListPerIdx.Add(AddSqlParameter("@decAmount", SqlDbType.Decimal, pvtResponse(idx).amount))
                    sqlParamListPerIdx.Add(AddSqlParameter("@bitCanBePaid", SqlDbType.Bit, pvtResponse(idx).canBePaid))
                    idx += 1
                    sqlParamListPVT.Add(sqlParamListPerIdx)
                End While
            End If

            ' getting parking information to decision system
            If Not (parkingRes Is Nothing) AndAlso parkingRes.response_code = ResponseCode.OK Then
                ' Payments are passed only when parking returned OK. Otherwise WsPayments gets
                ' the empty list created above.
                sqlParamListParkingPayment = parkingRes.responseList
            End If

            BuildLogString("Invoking the Decision making module", writeTimeStamp)

            ' result is created before the Try so that the log line in the Catch can read its
            ' default values if Evaluate throws.
            Dim decision As DecisionMaker = Nothing
            Dim result As DecisionResult = New DecisionResult()

            Try

                ' The DecisionMaker in Application state is cloned, and this request's inputs are
                ' set only on the clone.
                decision = CType(Application("DecisionMaker"), DecisionMaker).Clone()
                decision.HhRequest = sqlParamList
                decision.WsPermits = sqlParamListPermit
                decision.WsPVTs = sqlParamListPVT
                decision.WsPayments = sqlParamListParkingPayment

                result = decision.Evaluate()

            Catch ex As Exception
                ' ProcessError sets serviceFailure, so the check below skips the response mapping
                ' and returns the failure message.
                ProcessError("DecisionMaker", ex)
                BuildLogString("Data returned from decision library... ActionToTake:" & result.actionToTake & ", IssueTicket:" & (Not result.validPayment) & ", ContraventionCode:" & result.contraventionCode & ", ObservedMinutes:" & result.observedMinutes & ", SummaryInfo:" & Replace(result.summaryInfo, vbCrLf, "") & ", DetailedInfo:" & Replace(result.detailedInfo, vbCrLf, ""), writeTimeStamp)
            End Try
            If serviceFailure Then
                GoTo LastCalledTask
            End If
            BuildLogString("Data returned from decision library... ActionToTake:" & result.actionToTake & ", IssueTicket:" & (Not result.validPayment) & ", ContraventionCode:" & result.contraventionCode & ", ObservedMinutes:" & result.observedMinutes & ", SummaryInfo:" & Replace(result.summaryInfo, vbCrLf, "") & ", DetailedInfo:" & Replace(result.detailedInfo, vbCrLf, ""), writeTimeStamp)

            BuildLogString("Finished invoking the Decision making module", writeTimeStamp)

            BuildLogString("Preparing the CheckVehicleStatus web service response", writeTimeStamp)

            ' IssueTicket is the inverse of validPayment. For example, validPayment False gives
            ' IssueTicket True.
            objResponse.ActionToTake = result.actionToTake
            objResponse.IssueTicket = Not (result.validPayment)
            objResponse.ContraventionCode = result.contraventionCode
            objResponse.ObservedMinutes = result.observedMinutes
            objResponse.SummaryInfo = result.summaryInfo
            objResponse.DetailedInfo = result.detailedInfo

            BuildLogString("Completed CheckVehicleStatus web service response. Finished call to CheckVehicleStatus web method", writeTimeStamp)

        End If

' Every path ends here. When debugOn is False, logString is still Nothing and only a line break is
' appended to the file.
LastCalledTask:
        ' writing log to file
        BuildLogString("----------------", False)
        ' create a writer and open the file, one request at a time
        SyncLock logFileLock
            tw = New StreamWriter(logFileName, True)
            tw = TextWriter.Synchronized(tw)
            tw.WriteLine(logString)
            tw.Close()
            tw = Nothing
        End SyncLock

        Return objResponse
    End Function

#End Region

#Region "Common Methods"
    ''' <summary>
    ''' The value is assigned as given, DBNull.Value included. No size or precision is set on the
    ''' parameter.
    ''' </summary>
    Private Function AddSqlParameter(ByVal name As String _
                         , ByVal dbType As SqlDbType, ByVal value As Object) As SqlParameter
        Dim sqlPara As SqlParameter = Nothing
        sqlPara = New SqlParameter(name, dbType)
        sqlPara.Value = value
        Return sqlPara
    End Function

    ''' <summary>
    ''' Loads a localized failure message for hhLocale from GTKT_SP_GetFailureMessage into
    ''' objResponse. If no row comes back, the response keeps its earlier text. Every call also
    ''' clears IssueTicket, restores the request's contravention code, logs the service name and any
    ''' exception, and sets serviceFailure.
    ''' </summary>
    Public Sub ProcessError(ByVal serviceName As String, Optional ByVal exception As Exception = Nothing, Optional ByVal reason As String = Nothing) Implements IErrorHandler.ProcessError
        'getting failure information
        Dim logMessage As String

        Dim sqlParamList(0) As SqlParameter
        sqlParamList(0) = New SqlParameter("@nvLocale", SqlDbType.NVarChar)
        sqlParamList(0).Value = hhLocale

        ' Only the first row is read, and Using closes the reader. An error from this database
        ' call propagates to whoever called ProcessError.
        Using dataReader As SqlDataReader = SqlHelper.ExecuteReader(decisionLibraryConnString, "GTKT_SP_GetFailureMessage", sqlParamList)

            If (dataReader.HasRows) Then
                dataReader.Read()
                objResponse.ActionToTake = dataReader.Item("ActionToTake")
                objResponse.SummaryInfo = dataReader.Item("SummaryInfo")
                objResponse.DetailedInfo = dataReader.Item("DetailedInfo")
            End If
        End Using

        objResponse.IssueTicket = False
        objResponse.ContraventionCode = contraCode

        If Not (exception Is Nothing) Then
            logMessage = exception.ToString
        Else
            logMessage = ""
        End If

        logMessage = "The call to the " & serviceName & " service has failed: " & logMessage
        BuildLogString(logMessage, writeTimeStamp)
        serviceFailure = True
    End Sub


    ''' <summary>
    ''' The interface overload uses the writeTimeStamp field read from Application state.
    ''' </summary>
    Public Sub BuildLogString(ByVal message As String) Implements IErrorHandler.BuildLogString
        BuildLogString(message, writeTimeStamp)
    End Sub

    ''' <summary>
    ''' The writeTimeStamp parameter shadows the field, so the closing separator line can be written
    ''' without a timestamp. Each line reads "revision : date time   message". The empty Catch
    ''' ensures that a logging error never interrupts the request.
    ''' </summary>
    Private Sub BuildLogString(ByVal STR As String, ByVal writeTimeStamp As Boolean) Implements IErrorHandler.BuildLogString
        If Not debugOn Then
            Exit Sub
        End If
        Try
            If writeTimeStamp Then
                logString = logString & serviceRevisionNumber & " : " & Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & "   " & STR & vbNewLine
            Else
                logString = logString & serviceRevisionNumber & " : " & STR & vbNewLine
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
