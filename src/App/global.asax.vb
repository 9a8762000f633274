' Starts the web application by reading app settings into fields, trimming the log file, copying
' those values into Application state and building the shared decision maker from an XML rules
' file. ReadConfigDetails must run before the fields are copied, since it is what fills them. On
' shutdown, the parking client type saved at start chooses which connection the factory disposes.
Imports System.Web.SessionState
Imports DecisionLibrary.Welsanex.DecisionLibrary
Imports System.IO

Namespace ASP
Public Class global_asax
    Inherits System.Web.HttpApplication

    Dim logFileName As String
    Dim debugOn As Boolean
    Dim serviceRevisionNumber As String
    Dim writeTimeStamp As Boolean
    Dim decisionLibraryConnString As String

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ReadConfigDetails()
        Application.Item("logFileName") = logFileName
        Application.Item("debugOn") = debugOn
        Application("serviceRevisionNumber") = serviceRevisionNumber
        Application("writeTimeStamp") = writeTimeStamp
        Application("decisionLibraryConnString") = decisionLibraryConnString
        ' Created empty once at startup; the concurrent dictionary lets requests share it without
        ' extra locking.
        Application("wardenNames") = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, String)

        'Create the decision maker
        Dim DM As DecisionMaker = Nothing
        Dim sFilePath As String = Server.MapPath("DecisionRules.xml")
        ' The rules path is resolved against the application root, so DecisionRules.xml must sit
        ' there. The connection string is set before the instance is published to Application
        ' state.
        DM = DecisionMakerBuilder.Build(sFilePath)

        'Set DB ConnectionString
        DM.ConnectionString = decisionLibraryConnString

        'Store it in the application state
        Application("DecisionMaker") = DM
    End Sub

    Private Sub ReadConfigDetails()
        Dim asrAppSettings As New System.Configuration.AppSettingsReader
        Try
            Dim strActiveParkingSystem As String
            logFileName = asrAppSettings.GetValue("logFileName", GetType(System.String))

            'check if there is a log file called LogFile in Service Folder. if not, try and create one
            If Not File.Exists(logFileName) = True Then

                'create the file
                File.Create(logFileName).Close()

            Else
                ' Runs only when the log already exists. If it archives the file, the append below
                ' creates a fresh log.
                LogMaintenance()
            End If

            Using sw As StreamWriter = New StreamWriter(logFileName, True)

                ' A missing key or a value that cannot be converted throws here, so the completion
                ' line is never written and the exception reaches the caller.
                Me.debugOn = asrAppSettings.GetValue("debugOn", GetType(System.Boolean))
                Me.serviceRevisionNumber = asrAppSettings.GetValue("serviceRevisionNumber", GetType(System.String))
                Me.writeTimeStamp = asrAppSettings.GetValue("writeTimeStamp", GetType(System.Boolean))
                Me.decisionLibraryConnString = asrAppSettings.GetValue("decisionLibraryConnString", GetType(System.String))
                strActiveParkingSystem = asrAppSettings.GetValue("activeParkingSystem", GetType(System.String))
                Application("parkingClientType") = strActiveParkingSystem
                ' Client-specific settings are read under the chosen system name; Application_End
                ' later uses the same stored name to dispose the connection.
                ParkingClientFactory.ReadParkingClientConfig(strActiveParkingSystem, Application, asrAppSettings)
                sw.WriteLine(Me.serviceRevisionNumber & " : " & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString() & _
                    "   Finished loading Configuration Values")  'write the first line
            End Using

        Catch ex As Exception
            'throw exemption to caller to put in Windows Event Logs
            Throw
        Finally
            asrAppSettings = Nothing
        End Try

    End Sub

    Private Sub LogMaintenance()
        Dim fInfo As FileInfo
        Dim iTotalBytesFile As Long
        Dim iByteMB As Long = 1048576  'one megabyte

        ' Any failure while archiving is swallowed, so startup goes on with the current log.
        Try
            fInfo = New FileInfo(logFileName)
            If fInfo.Exists = True Then
                iTotalBytesFile = fInfo.Length  'this is the file size

                ' The division is floating point, so 8.5 MB counts. For example, 9,437,184 bytes
                ' gives 9, which is at least 8, so the file is archived.
                If iTotalBytesFile / iByteMB >= 8 Then
                    'BOX definitely maxes at 10mb, But we limit it to 8mb
                    'first archive it 

                    Dim FileLastBckslash = logFileName.LastIndexOf("\")
                    ' For "C:\Logs\svc.log", the last backslash is at 7, so the length is 15-1-7=7
                    ' and Substring(8,7) gives "svc.log".
                    Dim itmpIndex = logFileName.Length - 1 - FileLastBckslash
                    Dim sFileName = logFileName.Substring(FileLastBckslash + 1, itmpIndex)
                    ' Adding ticks keeps the archive names distinct when more than one archive is
                    ' made on the same day.
                    sFileName = "Archived_" & System.DateTime.Now.ToLongDateString & "_" & System.DateTime.Now.Ticks & "_" & sFileName

                    Dim sNewPath = logFileName.Substring(0, FileLastBckslash + 1) & sFileName
                    File.Move(logFileName, sNewPath)

                    If fInfo.Exists = True Then
                        fInfo.Delete()
                    End If

                End If
            End If
        Catch ex As Exception
            'if it fails fail silently
        Finally
            fInfo = Nothing
        End Try


    End Sub
    
    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' This reads the value stored during ReadConfigDetails.
        Dim parkingClientType As String = Application("parkingClientType")
        ParkingClientFactory.DisposeOfConnection(parkingClientType, Application)
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

End Class
End Namespace
