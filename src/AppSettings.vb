Imports System.Web

''' <summary>
''' Shared holder for folder paths and storage settings. The private constructor keeps it from being
''' instantiated.
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' Shared by every request in the app domain. Once set, LogFolder ignores the preferences path
    ''' until the application restarts.
    ''' </summary>
    Private Shared _logsFolderFailed As Boolean = False

    ''' <summary>
    ''' One list for the whole app domain, so every session sees the same entries.
    ''' </summary>
    Private Shared _viewOnlyStorages As New List(Of MailStorage)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Path for storing temporary mail- and note-Files.
    ''' </summary>
    Public Shared ReadOnly Property MailsTempFolder() As String
        Get
            ' The folder is cached per session. The first call builds it from the selected user's
            ' mail hash and creates it.
            If (Not String.IsNullOrEmpty(CStr(HttpContext.Current.Session("CIArchiveTempPath")))) Then
                Return CStr(HttpContext.Current.Session("CIArchiveTempPath"))
            Else
                ' UserTempFolder always ends with a backslash, so no separator is needed. Each
                ' mail address gets its own subfolder.
                Dim strPath As String = String.Format("{0}MailsTemp\{1}", UserTempFolder, CalculateMD5Hash(gSettings.mySelected_user.Mail))
                Try
                    If (Not IO.Directory.Exists(strPath)) Then
                        IO.Directory.CreateDirectory(strPath)
                    End If
                    ' The path is cached only after the folder exists. If creation fails, the path
                    ' is still returned but not cached, so the next call tries again.
                    HttpContext.Current.Session("CIArchiveTempPath") = strPath
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR in MailsTempFolder: " & ex.ToString())
                End Try
                Return strPath
            End If
        End Get
    End Property

    Public Shared ReadOnly Property OutlookTempFolder() As String
        Get
            Dim strPath As String = String.Format("{0}\ci-solution\archive\OutlookTemp", AppSettings.UserTempFolder)
            If (Not IO.Directory.Exists(strPath)) Then IO.Directory.CreateDirectory(strPath)
            Return strPath
        End Get
    End Property

    Public Shared ReadOnly Property UserLogsFolder() As String
        Get
            Dim strPath As String = String.Format("{0}\Users", AppSettings.LogFolder)
            If (Not IO.Directory.Exists(strPath)) Then IO.Directory.CreateDirectory(strPath)
            Return strPath
        End Get
    End Property

    Public Shared Function GetLogContainerFile(datetime As DateTime) As String
        ' Every date in the same year maps to the same system_yyyy.cis file in the app folder.
        Return String.Format("{0}\system_{1:yyyy}.cis", AppSettings.AppFolder, datetime)
    End Function

    Public Shared ReadOnly Property LogFolder() As String
        Get
            '       Returns the LogFolder. The standard LogFolder is the Logs folder under the app folder.
            Dim strPath As String = String.Format("{0}\Logs", AppSettings.AppFolder)

            '   If there is something in the database for the path to the log.
            If (Not MasterDB Is Nothing AndAlso Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.PathToLog)) Then
                ' Exit Try jumps past End Try, so the default Logs path is kept.
                Try
                    '   And if it has not yet failed, check if it exists.
                    If _logsFolderFailed Then
                        'We keep the standard value, because we had an error accessing the path.
                        Exit Try
                    End If

                    'The path is directly stored in preferences.
                    If (Not System.IO.Directory.Exists(MasterDB.Preferences.Instance.PathToLog)) Then System.IO.Directory.CreateDirectory(MasterDB.Preferences.Instance.PathToLog)
                    strPath = MasterDB.Preferences.Instance.PathToLog
                Catch ex As Exception
                    ' Any failure with the preferences path disables it for the rest of the app
                    ' domain's life.
                    _logsFolderFailed = True
                End Try
            End If

            '   In every case, try if the folder exists.
            Try
                ' This check runs for both the default and the preferences path. On failure the
                ' default path is returned without being created again.
                If (Not System.IO.Directory.Exists(strPath)) Then System.IO.Directory.CreateDirectory(strPath)
            Catch ex As Exception
                strPath = String.Format("{0}\Logs", AppSettings.AppFolder)
            End Try

            Return strPath
        End Get
    End Property

    'Logs en tempfolder is nu niet meer hetzelfde / logs en tempfolder wordt niet meer samengevoegd.
    Public Shared ReadOnly Property AppFolder() As String
        Get
            ' This is the folder of the loaded assembly. With ASP.NET shadow copying, that can be
            ' the shadow-copy folder.
            Return New System.IO.FileInfo(GetType(AppSettings).Assembly.Location).DirectoryName
        End Get
    End Property

    Public Shared ReadOnly Property UserTempFolder() As String
        Get
            Dim strPath As String = String.Empty

            ' The web.config value takes priority. A trailing backslash is added so callers can
            ' append names directly. This property never creates the folder.
            If (Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("CIArchiveTempPath"))) Then
                strPath = System.Configuration.ConfigurationManager.AppSettings("CIArchiveTempPath")
                If (Not strPath.EndsWith("\")) Then strPath = strPath & "\"

                TraceUtils.WriteLine("AppSettings UserTempFolder -- use path from web.config: " & strPath)
                Return strPath
            Else
                ' If TEMP is not set, the format yields a path that starts with "\ci-solution".
                strPath = String.Format("{0}\ci-solution\archive\", System.Environment.GetEnvironmentVariable("TEMP"))
                TraceUtils.WriteLine("AppSettings UserTempFolder -- TempPath in web.config not set. Use: " & strPath)
                Return strPath
            End If
        End Get
    End Property

    Public Shared ReadOnly Property ViewOnlyStorages As List(Of MailStorage)
        Get
            ' This is the live shared list, not a copy. List(Of T) does not synchronize concurrent
            ' writes.
            Return _viewOnlyStorages
        End Get
    End Property

    ''' <summary>
    ''' Standardpasswort für Storage.
    ''' </summary>
    Public Shared ReadOnly Property StoragePass As String
        Get
            Return "STORAGE_PASSWORD_PLACEHOLDER"
        End Get
    End Property

End Class
