Imports System.Configuration
Module modCommon
    ''' <summary>
    ''' This routine will return the current application directory for LiveServer.
    ''' </summary>
    ''' <returns>It will always end with a '\'</returns>
    ''' <remarks></remarks>
    Public Function AppPath() As String
        ' LogWriter and LogFileName append "logs" directly to this value, so they depend on it
        ' ending in a separator.
        AppPath = Replace(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, _
                            "/", "\")
        ' A host may set ApplicationBase without the closing separator.
        If Not AppPath.EndsWith("\") Then AppPath = AppPath & "\"
    End Function
    ''' <summary>
    ''' This routine will create a directory or set of directories in the
    '''             application directory.
    ''' </summary>
    ''' <param name="strPath">The directory or set of Directories that
    '''      will be created in the Application Directory</param>
    ''' <remarks></remarks>
    Public Sub CreateFolders(ByVal strPath As String)
        ' Creates any missing parent folders and does nothing if the folder exists. A relative
        ' path resolves against the application directory.
        IO.Directory.CreateDirectory(IO.Path.Combine(AppPath(), strPath))
    End Sub
    ''' <summary>
    ''' This routine returns the application name of LiveServer
    ''' </summary>
    ''' <returns>The Application Name of LiveServer</returns>
    ''' <remarks></remarks>
    Public Function AppName() As String
        AppName = AppDomain.CurrentDomain.SetupInformation.ApplicationName
    End Function
    ''' <summary>
    ''' This routine will obtain and retun any value from the AppSettings Key
    '''         as Specified in the Config File.
    ''' It will also return a default value in the case there is not AppSetting key.
    ''' </summary>
    ''' <param name="strKey">The AppSetting key in the Key File</param>
    ''' <param name="strDefault">The default value in case the AppSetting key is not
    '''      found</param>
    ''' <returns>The AppSetting value, or the default value.</returns>
    ''' <remarks></remarks>
    Public Function GetAppSetting(ByVal strKey As String, Optional ByVal strDefault As String = "") As String
        Dim strResult As String
        strResult = ConfigurationSettings.AppSettings(strKey)
        ' An empty value is treated like a missing key and returns strDefault.
        If Not strResult = "" Then
            GetAppSetting = strResult
            Exit Function
        End If
        GetAppSetting = strDefault
    End Function
    ''' <summary>
    ''' This routine will wait the specified number of seconds before
    '''     resuming.
    ''' </summary>
    ''' <param name="dblSeconds">Number of seconds</param>
    ''' <remarks></remarks>
    Public Sub Wait(ByVal dblSeconds As Double)
        Dim datUntil As Date

        ' Polls the clock until dblSeconds have passed, keeping the thread busy meanwhile.
        datUntil = Date.UtcNow.AddSeconds(dblSeconds)
        Do While datUntil > Date.UtcNow
            ' Loop
        Loop
    End Sub
End Module
