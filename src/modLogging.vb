Imports System.Configuration
''' <summary>
''' A Module, so these fields are shared process-wide. The last SetLogVars call decides what every
''' later entry is tagged with.
''' </summary>
Module modLogging

    Dim strSupplier As String
    Dim strUser As String
    Dim strInstallID As String
    Dim lngTry As Integer
    ''' <summary>
    ''' Created a Log entry in the LiveServer log file.
    ''' </summary>
    ''' <param name="strMessage">The message to be added to the log</param>
    ''' <param name="intLevel">The logging level</param>
    ''' <remarks></remarks>
    Public Sub LogEntry(ByVal strMessage As String, _
                    Optional ByVal intLevel As LogLevel = LogLevel.LowLevelLog)
        Dim objLogPtr As IO.StreamWriter = Nothing
        Dim objErr As Exception
        ' An entry is written when the configured LogLevel is at least intLevel. With LogLevel=1,
        ' Base, Low and Medium entries are written and High entries are not. A missing setting
        ' reads as 0.
        If SystemLogLevel() >= intLevel Then
            Try
                ' Get the Log Pointer.
                objLogPtr = LogWriter()
                objLogPtr.WriteLine(Format(Now, "HH:mm:ss") & " - " & _
                        strSupplier & "\" & strUser & " - " & _
                        strMessage)
                ' Close the file pointer.
                objLogPtr.Close()
            Catch objErr
                ' Up to three retries, four attempts in all, with a one-second wait before each.
                ' The message is dropped silently after that.
                lngTry = lngTry + 1
                If lngTry <= 3 Then
                    Wait(1)
                    LogEntry(strMessage, intLevel)
                End If
                ' Resetting here lets the next message start with a full set of retries.
                lngTry = 0
            Finally
                ' Closes the writer when the failure happened after it was opened but before the
                ' Close above.
                If Not objLogPtr Is Nothing Then objLogPtr.Close()
            End Try
            objLogPtr = Nothing
        End If
    End Sub
    ''' <summary>
    ''' This routine returns the logging level from the config file.
    ''' </summary>
    ''' <returns>The logging level for LiveServer</returns>
    ''' <remarks></remarks>
    Private Function SystemLogLevel() As Integer
        ' Val turns a missing or non-numeric setting into 0, which is LowLevelLog.
        SystemLogLevel = CInt(Val(ConfigurationSettings.AppSettings("LogLevel")))
    End Function
    ''' <summary>
    ''' This routine creates a StreamWriter pointer to the appropriate logfile.
    ''' If this is the first write of the day in LiveServer it will create 
    ''' a new log file.  The new file name will be constructed based on todays date.
    ''' </summary>
    ''' <returns>StreamWriter for appropriate log file.</returns>
    ''' <remarks></remarks>
    Private Function LogWriter() As IO.StreamWriter
        ' Creates the logs folder beside the application on first use.
        If Dir(AppPath() & "logs", FileAttribute.Directory) = "" Then
            MkDir(AppPath() & "logs")
        End If
        ' Opens in append mode, which creates the day's file when it does not exist yet.
        LogWriter = New IO.StreamWriter(LogFileName(), True)
    End Function
    ''' <summary>
    ''' Returns True if the daily log file exists
    ''' </summary>
    ''' <returns>True if today's log file exists.</returns>
    ''' <remarks></remarks>
    Private Function LogFileExists() As Boolean
        LogFileExists = (Dir(LogFileName, vbNormal) <> "")
    End Function
    ''' <summary>
    ''' This routine returns the name of the daily logfile based on the
    '''    AppPath and the current date.
    ''' </summary>
    ''' <returns>Name of the LiveServer log file based on the current date.</returns>
    ''' <remarks></remarks>
    Private Function LogFileName() As String
        ' One file per calendar day: "LiveServer" followed by yyyyMMdd and ".log", under the logs
        ' folder.
        LogFileName = AppPath() & "logs\LiveServer" & _
            Format(Now, "yyyyMMdd") & ".log"
    End Function
    ''' <summary>
    ''' This routine will place a message into the table of 
    '''         DataLog on the database.
    ''' </summary>
    ''' <param name="strMessage">This message will be stored on the database.</param>
    ''' <param name="strEntryType">Depending on the System configuration a small code.</param>
    ''' <remarks></remarks>
    Public Sub DataLog(ByVal strMessage As String, _
                    Optional ByVal strEntryType As String = "")
        ' Uses its own DBLayer and disposes its connection afterwards.
        Dim DB As New DBLayer()
        Dim strSQL As String


        DB.SuppressLog = True
        strSQL = "INSERT INTO DataLog (Message, UserID, " & _
            "SupplierID, InstallID, EntryType) " & _
            "VALUES (" & _
            GetValueString(strMessage) & "," & _
            GetValueString(strUser) & "," & _
            GetValueString(strSupplier) & "," & _
            GetValueString(strInstallID) & "," & _
            GetValueString(strEntryType) & ")"

        ' A failed DataLog insert is reported only to the file log, at BaseLevelLog so it is
        ' written at any configured level of -1 or higher.
        If Not DB.ExecuteQuery(strSQL) Then
            ' Unable to update the Data Log.
            LogEntry("Could not update DataLog", LogLevel.BaseLevelLog)
            LogEntry("Database errors occurred: " & DB.ADOUserErrors & _
                " ADO - " & DB.ADOErrors, LogLevel.LowLevelLog)
        End If

        If Not DB.Connection Is Nothing Then
            DB.Connection.Dispose()
        End If

        DB = Nothing


    End Sub
    ''' <summary>
    ''' This routine will allow the other Logging routines to know
    '''     who the Supplier, the User and the Installation is.
    ''' The values are used in the Data Log to specify the entry.
    ''' </summary>
    ''' <param name="strSupplierID">The current Supplier Name</param>
    ''' <param name="strUserName">The current Operator(User Name).</param>
    ''' <param name="strInstallationID">The Installation ID where LiveServer is currently running</param>
    ''' <remarks></remarks>
    Public Sub SetLogVars(ByVal strSupplierID As String, _
                    ByVal strUserName As String, _
                    ByVal strInstallationID As String)

        ' Kept until the next call, for every caller in the process.
        strSupplier = strSupplierID
        strUser = strUserName
        strInstallID = strInstallationID

    End Sub
    ''' <summary>
    ''' This routine is used to Log in the LiveServer log file and the Data Log 
    '''     numerous events/transactions on the LiveServer.
    ''' 
    ''' </summary>
    ''' <param name="strMessage">This message will be stored on the database.</param>
    ''' <param name="strEntryType">Depending on the System configuration a small code.</param>
    ''' <remarks></remarks>
    Public Sub AllLogs(ByVal strMessage As String, _
                    Optional ByVal strEntryType As String = "")

        ' Call both logs
        DataLog(strMessage, strEntryType)
        ' The DataLog row is written before the file entry. The file entry appears only when
        ' LogLevel is 0 or higher.
        LogEntry(strMessage, LogLevel.LowLevelLog)

    End Sub
End Module
