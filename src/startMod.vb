' Holds process-wide state and helpers for the archive application: command-line flag checks,
' option fields, a version table, user filtering and storage resync. Because a Module's members
' are Shared, every field here is a single value for the whole process and is seen by all requests
' and threads. UserFromDBbyMail turns a stored preferences row into a User and builds its display
' name through buildOurDisplayname, while CheckForAddUser decides which directory users qualify.
' ResyncStorageFolders walks the storage folders on disk and inserts database rows for storages
' not yet linked to a user, and GetMessageReader gives page code a reader for a user's
' preferences.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Telerik.Web.UI
Imports ExchangeSupport
Imports System.Web
Imports GALVENO.Archive.DB.Master

Module startMod

    Public Date_MaintenanceDate As Date
    Public myWebcode As String
    Public myCustomerID As String

    ''' <summary>
    ''' Ok is 0 and the error values run from 10 to 14, so a test against Ok separates success from
    ''' every listed failure.
    ''' </summary>
    Public Enum ErrorCodes
        Ok = 0
        NoAdController = 10
        ErrOpenMailbox = 11
        NoStorage = 12
        NoMail = 13
        ErrOpenStorage = 14
    End Enum

    Public Enum ViewMode
        ViewOnly = 0
        UserView = 1
        AdminView = 2
    End Enum
    ''' <summary>
    ''' Defaults to ViewOnly, the lowest value of ViewMode.
    ''' </summary>
    Public CurrentViewMode As ViewMode = ViewMode.ViewOnly

    ' Unabhängiger 7Zip Key 
    Public Const sevZipSerial As String = "0000-0000-0000-0000"
    ' The Storage
    Public Storage As SolFS.SolFSStorage = Nothing
    Public UserConnProvider As GALVENO.Archive.DB.AccessDatabase
    Public isLocal As Boolean = False
    Public isConnectTestSystem As Boolean = False
    Public myADcontroller As ADController

    Private Const MAX_SESSION_INSTANCES As Integer = 1
    Private Const SEMAPHORE_NAME As String = "{7C1010C6-3D9B-4ecc-BB8C-8B46163249A4}"

    'AppcontextVars
    Private _mailLog As New Log.MailLog
    ''' <summary>
    ''' Wraps _mailLog, which is created when the module is first used, so the getter returns a log
    ''' even if the setter is never called, unless Nothing is assigned.
    ''' </summary>
    Public Property AppMailLog As Log.MailLog
        Get
            Return _mailLog
        End Get
        Set(ByVal Value As Log.MailLog)
            _mailLog = Value
        End Set
    End Property
    Public AppArchiversProceeded As Integer = 0
    Public AppArchiversWithErrors As Integer = 0
    Public AppStartupTime As Date = Date.Now
    Public AppEndTime As Date = Date.Now
    Public myAppRecheckDb As Boolean = False
    Private myDoNotAddUsers As Boolean = False
    Public myAppSimulateArchive As Boolean = False
    Public myAppNoViewSearch As Boolean = False
    Public myAppRunHidden As Boolean = False
    Public myAppRestore As Boolean = False
    Public myAppShowMailsFromOI() As String = Nothing
    Public myAppRestoreToInbox As Boolean = False
    Public myAppStorage As String = String.Empty
    Public myAppMailGuid As String = String.Empty
    Public myAppEnableArchiveOptions As Boolean = False
    Public myViewSize As Integer = 500
    Public myAppArchiveSecondMailbox As Boolean = False
    Public myAppExPrio As Boolean = False
    Public myAppArchive As Boolean = False
    Public myAppArchiveOutlook As Boolean = False
    Public myAppArchiveLoggedOnUser As Boolean = False
    Public myAppArchiveAll As Boolean = False
    Public myAppMailbox As String = String.Empty
    Public myAppFilter1 As String = String.Empty
    Public myAppFilter2 As String = String.Empty
    Public myAppFilter3 As String = String.Empty
    Public myAppSimulateDelete As Boolean = False
    Public AdminLogin As Boolean = False
    Public xDetail As Boolean = False
    Public animationWhileStarting_Duration As Integer = 500
    Public durationToShowAlertPopupValue As Integer = 3000
    Public animationWhileClosing_Duration As Integer = 500
    Public conStr As String = String.Empty
    Public ForceDeleteRange As Boolean = False
    Public NoExchange As Boolean = False
    Public NoActiveDirectory As Boolean = False
    Public PublicFolderPath As String = String.Empty
    Public markItemAsDeleted As Boolean = True
    Public NoImapLog As Boolean = False
    ''' <summary>
    ''' Both user lists start empty rather than Nothing, so code that iterates them before they are
    ''' filled sees no items instead of failing.
    ''' </summary>
    Public AppAllUsers As New List(Of User)
    Public AppAllOnlyUsers As New List(Of User)
    Public LastSucessFullADController As String = String.Empty
    Public lastSIEServer As String = String.Empty
    Public strLoggedInUser As String = String.Empty
    Public Demoversion As Boolean = True
    Public DBPath As String = String.Empty
    Public PathForOpen As String = String.Empty
    Public OfflineMode As Boolean = False
    Public UseOtherLdap As String = String.Empty
    Public UseOtherRootLdap As String = String.Empty
    Public UseOnlyThisExchange As String = String.Empty
    Public OnlyAddThisExchange As String = String.Empty
    Public OtherLoginDomain As String = String.Empty
    Public ForceServer As String = String.Empty
    Public blnAuthenticated As Boolean = False
    Public bUsrAdmin As Boolean = False
    Public LogInRequired As Boolean = False
    Public UserDialog_User As String = String.Empty
    Public ShowOnlyUserdialog As Boolean = False

    Private _appProcessManager As ProcessManager

    ''' <summary>
    ''' Two-dimensional string table with one row per release: column 0 holds the version string and
    ''' column 1 its release date as day.month.year text. Rows are in ascending version order, so
    ''' the row at GetUpperBound(0) is the newest.
    ''' </summary>
    Public Versionen(,) As String = { _
    {"1.0.0.0", "21.03.2010"}, _
    {"1.0.0.20", "07.05.2010"}, _
    {"1.0.0.21", "11.05.2010"}, _
    {"1.0.0.22", "12.05.2010"}, _
    {"1.0.0.23", "13.05.2010"}, _
    {"1.0.0.24", "14.05.2010"}, _
    {"1.0.0.25", "15.05.2010"}, _
    {"1.0.0.26", "16.05.2010"}, _
    {"1.0.0.27", "17.05.2010"}, _
    {"1.0.0.28", "18.05.2010"}, _
    {"1.0.0.29", "19.05.2010"}, _
    {"1.0.0.30", "20.05.2010"}, _
    {"1.0.0.31", "21.05.2010"}, _
    {"1.0.0.32", "22.05.2010"}, _
    {"1.0.0.33", "23.05.2010"}, _
    {"1.0.0.34", "24.05.2010"}, _
    {"1.0.0.35", "02.07.2010"}, _
    {"1.0.0.36", "12.07.2010"}, _
    {"1.0.0.37", "13.07.2010"}, _
    {"1.0.0.38", "14.07.2010"}, _
    {"1.0.0.39", "15.07.2010"}, _
    {"1.0.0.40", "16.07.2010"}, _
    {"1.0.0.41", "23.07.2010"}, _
    {"1.0.0.42", "28.07.2010"}, _
    {"1.0.0.43", "30.07.2010"}, _
    {"1.0.0.44", "06.08.2010"}, _
    {"1.0.0.45", "10.08.2010"}, _
    {"1.0.0.46", "16.08.2010"}, _
    {"1.0.0.47", "17.08.2010"}, _
    {"1.0.0.48", "24.08.2010"}, _
    {"1.0.0.49", "26.08.2010"}, _
    {"1.0.0.50", "31.08.2010"}, _
    {"1.0.0.51", "02.09.2010"}, _
    {"1.0.0.52", "03.09.2010"}, _
    {"1.0.0.53", "04.09.2010"}, _
    {"1.0.0.54", "06.09.2010"}, _
    {"1.0.0.55", "08.09.2010"}, _
    {"1.0.0.56", "13.09.2010"}, _
    {"1.0.0.57", "14.09.2010"}, _
    {"1.0.0.58", "15.09.2010"}, _
    {"1.0.0.59", "30.09.2010"}, _
    {"1.0.0.60", "27.10.2010"}, _
    {"1.0.0.61", "28.10.2010"}, _
    {"1.0.0.62", "29.10.2010"}, _
    {"1.0.0.63", "01.11.2010"}, _
    {"1.0.0.64", "17.11.2010"}, _
    {"1.0.0.65", "20.11.2010"}, _
    {"1.0.0.66", "21.11.2010"}, _
    {"1.0.0.67", "02.12.2010"}, _
    {"1.0.0.68", "03.12.2010"}, _
    {"1.0.0.69", "06.12.2010"}, _
    {"1.0.0.70", "22.12.2010"}, _
    {"1.0.0.71", "03.01.2011"}, _
    {"1.0.0.72", "04.01.2011"}, _
    {"1.0.0.73", "06.01.2011"}, _
    {"1.0.0.74", "08.01.2011"}, _
    {"1.0.0.75", "11.01.2011"}, _
    {"1.0.0.76", "16.01.2011"}, _
    {"1.0.0.77", "18.01.2011"}, _
    {"1.0.0.78", "20.01.2011"}, _
    {"1.0.0.79", "24.01.2011"}, _
    {"1.0.0.80", "25.01.2011"}, _
    {"1.0.0.81", "26.01.2011"}, _
    {"1.0.0.82", "27.01.2011"}, _
    {"1.0.0.83", "28.01.2011"}, _
    {"1.0.0.84", "29.01.2011"}, _
    {"1.0.0.85", "05.02.2011"}, _
    {"1.0.0.86", "10.02.2011"}, _
    {"1.0.0.87", "14.02.2011"}, _
    {"1.0.0.88", "16.02.2011"}, _
    {"1.0.0.89", "17.02.2011"}, _
    {"1.0.0.90", "19.02.2011"}, _
    {"1.0.0.91", "24.02.2011"}, _
    {"1.0.0.92", "01.03.2011"}, _
    {"1.0.0.93", "02.03.2011"}, _
    {"1.0.0.94", "03.03.2011"}, _
    {"1.0.0.95", "08.03.2011"}, _
    {"1.0.0.96", "22.03.2011"}, _
    {"1.0.0.97", "23.03.2011"}, _
    {"1.0.0.98", "23.03.2011"}, _
    {"1.0.0.99", "28.03.2011"}, _
    {"1.0.0.100", "11.04.2011"}, _
    {"1.0.0.101", "22.04.2011"}, _
    {"1.0.0.102", "18.05.2011"}, _
    {"1.0.0.103", "20.05.2011"}, _
    {"1.0.0.104", "20.06.2011"}, _
    {"1.0.0.105", "22.06.2011"}, _
    {"1.0.0.106", "23.06.2011"}, _
    {"1.0.0.107", "24.06.2011"}, _
    {"1.0.0.108", "27.06.2011"}, _
    {"1.0.0.109", "29.06.2011"}, _
    {"1.0.0.110", "11.07.2011"}, _
    {"1.0.0.111", "28.07.2011"}, _
    {"1.0.0.112", "02.08.2011"}, _
    {"1.0.0.113", "10.08.2011"}, _
    {"1.0.0.114", "30.08.2011"}, _
    {"1.0.0.115", "31.08.2011"}, _
    {"1.0.0.116", "02.09.2011"}, _
    {"1.0.0.117", "07.09.2011"}, _
    {"1.0.0.118", "11.09.2011"}, _
    {"1.0.0.119", "12.09.2011"}, _
    {"1.0.0.120", "13.09.2011"}, _
    {"1.0.0.121", "14.09.2011"}, _
    {"1.0.0.122", "15.09.2011"}, _
    {"1.0.0.123", "16.09.2011"}, _
    {"1.0.0.124", "23.09.2011"}, _
    {"1.0.0.125", "25.09.2011"}, _
    {"1.0.0.126", "26.09.2011"}, _
    {"1.0.0.127", "27.09.2011"}, _
    {"1.0.0.128", "28.09.2011"}, _
    {"1.0.0.129", "29.09.2011"}, _
    {"1.0.0.130", "06.10.2011"}, _
    {"1.0.0.131", "10.10.2011"}, _
    {"1.0.0.132", "13.10.2011"}, _
    {"1.0.0.133", "20.10.2011"}, _
    {"1.0.0.134", "21.10.2011"}, _
    {"2.0.0.0", "09.12.2011"}, _
    {"2.0.0.1", "22.12.2011"}, _
    {"2.0.0.2", "12.01.2012"}, _
    {"2.0.0.3", "16.01.2012"}, _
    {"2.0.0.4", "13.03.2012"}, _
    {"2.0.0.5", "14.03.2012"}, _
    {"2.0.0.6", "15.03.2012"}, _
    {"2.0.0.7", "12.04.2012"}, _
    {"2.0.0.8", "17.04.2012"}, _
    {"2.0.0.9", "24.04.2012"}, _
    {"2.0.0.10", "25.04.2012"}, _
    {"2.0.0.11", "26.04.2012"}, _
    {"2.0.0.12", "27.04.2012"}, _
    {"2.0.0.13", "04.05.2012"}, _
    {"2.0.0.14", "31.05.2012"}, _
    {"2.0.0.15", "03.06.2012"}, _
    {"2.0.0.16", "14.06.2012"}, _
    {"2.0.0.17", "18.06.2012"}, _
    {"2.0.0.18", "19.06.2012"}, _
    {"2.0.0.19", "05.07.2012"}, _
    {"2.0.0.20", "18.07.2012"}, _
    {"2.0.0.21", "24.07.2012"}, _
    {"2.0.0.22", "14.08.2012"}, _
    {"2.0.0.23", "22.08.2012"}, _
    {"2.0.0.24", "05.09.2012"}, _
    {"2.0.0.25", "14.09.2012"}, _
    {"2.0.0.26", "15.09.2012"}, _
    {"2.0.0.27", "25.09.2012"}, _
    {"2.0.0.28", "26.09.2012"}, _
    {"2.0.0.29", "27.09.2012"}, _
    {"2.0.0.30", "01.01.2013"}, _
    {"2.0.0.31", "31.01.2013"}, _
    {"2.0.0.32", "18.02.2013"}, _
    {"2.0.0.33", "09.03.2013"}, _
    {"2.0.0.34", "27.03.2013"}, _
    {"2.0.0.35", "04.04.2013"}, _
    {"2.0.0.36", "16.04.2013"}, _
    {"2.0.0.37", "29.04.2013"}, _
    {"2.0.0.38", "27.05.2013"}, _
    {"2.0.0.39", "23.06.2013"}, _
    {"2.0.0.40", "03.07.2013"}, _
    {"2.0.0.41", "27.07.2013"}, _
    {"2.0.0.42", "20.08.2013"}, _
    {"2.0.0.43", "26.08.2013"}, _
    {"2.0.0.44", "09.10.2013"}, _
    {"2.0.0.45", "10.10.2013"}, _
    {"2.0.0.46", "11.10.2013"}, _
    {"2.0.0.47", "12.10.2013"}, _
    {"2.0.0.48", "17.10.2013"}, _
    {"2.0.0.49", "21.10.2013"}, _
    {"2.0.0.50", "21.10.2013"}, _
    {"2.0.0.51", "31.10.2013"}, _
    {"2.0.0.52", "14.11.2013"}, _
    {"2.0.0.53", "15.11.2013"}, _
    {"2.0.0.54", "29.11.2013"}, _
    {"2.0.0.55", "30.11.2013"}, _
    {"2.0.0.56", "03.12.2013"}, _
    {"2.0.0.57", "16.12.2013"}, _
    {"2.0.0.58", "15.01.2014"}, _
    {"2.0.0.59", "28.01.2014"}, _
    {"2.0.0.60", "27.03.2014"}, _
    {"2.0.0.61", "16.04.2014"}, _
    {"2.0.0.62", "29.05.2014"}, _
    {"2.0.0.63", "02.06.2014"}, _
    {"2.0.0.64", "11.07.2014"}, _
    {"2.0.0.65", "31.07.2014"}, _
    {"2.0.0.66", "11.08.2014"} _
    }


    ''' <summary>
    ''' GetProcessesByName includes the current process, so UBound is 0 when it runs alone and the
    ''' result is True only when at least one other process has the same name.
    ''' </summary>
    Private Function PrevInstance() As Boolean
        Return UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0
    End Function

    ''' <summary>
    ''' Scans every command-line argument, the program path at index 0 included, for /userdialog,
    ''' comparing without regard to case, so /UserDialog also returns True.
    ''' </summary>
    Public Function IsShowSplash() As Boolean

        For Each arg As String In Environment.GetCommandLineArgs
            If String.Compare(arg, "/userdialog", True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as any argument is /restore or /auto, ignoring case; either flag counts
    ''' as a hidden run.
    ''' </summary>
    Public Function IsHidden() As Boolean
        For Each arg As String In Environment.GetCommandLineArgs
            If String.Compare(arg, "/restore", True) = 0 Then
                Return True
            End If
            If String.Compare(arg, "/auto", True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function


    Public Sub RunAutoArchive(ByVal onlyUsers As List(Of String))

    End Sub

    Dim _canShow As Boolean = False
    Dim _hideSplash As Boolean = False


    Private SingleInstanceSemaphore As Semaphore = Nothing



    <STAThread()> _
    Function Main() As Integer

    End Function

    ''' <summary>
    ''' Clears the authentication and admin flags, then decides whether a login is needed. When no
    ''' dialog user is set, it falls back to the Windows user name of the process. Both branches
    ''' make the same comparison, so LogInRequired is False only when strLoggedInUser equals the
    ''' dialog user. Example: with UserDialog_User and strLoggedInUser both empty, the dialog user
    ''' becomes the process user name, which differs from the empty string, so LogInRequired becomes
    ''' True.
    ''' </summary>
    Public Sub JustShowUserdialog()

        blnAuthenticated = False
        ShowOnlyUserdialog = True
        bUsrAdmin = False

        If UserDialog_User = "" Then
            UserDialog_User = Environment.UserName.ToString

            If strLoggedInUser = UserDialog_User Then
                LogInRequired = False
            Else
                LogInRequired = True
            End If
        Else
            If strLoggedInUser = UserDialog_User Then
                LogInRequired = False
            Else
                LogInRequired = True
            End If
        End If

        ShowOnlyUserdialog = True

    End Sub


    ''' <summary>
    ''' True only when the master database holds a user with this sAMAccountName; MasterDB must
    ''' already be connected because it is dereferenced directly.
    ''' </summary>
    Private Function CheckNormalUser(ByVal user As String) As Boolean

        If MasterDB.Users.GetItemBySAMAccountName(user) IsNot Nothing Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Converts a database value to Integer. DBNull (VarType vbNull) yields 0, and On Error Resume
    ''' Next turns any failed conversion, such as non-numeric text or a value beyond the Integer
    ''' range, into the function's default of 0. CInt rounds halves to even, so 2.5 gives 2, 3.5
    ''' gives 4 and "12" gives 12.
    ''' </summary>
    Public Function ZahlAuslesen(ByVal v) As Integer
        On Error Resume Next
        If VarType(v) = vbNull Then
            ZahlAuslesen = 0
        Else
            ZahlAuslesen = CInt(v)
        End If
    End Function

    ''' <summary>
    ''' String counterpart of ZahlAuslesen: DBNull becomes an empty string and anything else goes
    ''' through CStr. A failed conversion leaves the function's default, which is Nothing rather
    ''' than an empty string.
    ''' </summary>
    Public Function auslesen(ByVal v) As String
        On Error Resume Next
        If VarType(v) = vbNull Then
            auslesen = ""
        Else
            auslesen = CStr(v)
        End If
    End Function
    ''' <summary>
    ''' Waits by polling the clock until at least the given number of seconds has passed, keeping
    ''' the calling thread busy the whole time. Zero or a negative value exits on the first check.
    ''' The return value is simply the argument.
    ''' </summary>
    Public Function Delay(ByVal seconds As Integer) As Integer
        Dim strt As Date = Date.Now
        Do
            Dim curTime As Date = Date.Now
            Dim span As TimeSpan = curTime.Subtract(strt)
            If span.TotalSeconds >= seconds Then
                Exit Do
            End If
        Loop
        Delay = seconds
    End Function


    Public ReadOnly Property AppProcessManager() As ProcessManager
        Get
            Return _appProcessManager
        End Get
    End Property

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
    End Sub


    Public Sub ShowSplasher(ByVal sStateLine1 As String, ByVal sStateLine2 As String)
        Splasher.Show()
    End Sub

    ''' <summary>
    ''' For each user's preferences, looks in the default open path and the default closed path for
    ''' storages belonging to that user. It inserts a database row for any storage whose name has no
    ''' case-insensitive match among that user's stored storages. Each storage is handled in its own
    ''' Try, so a failure is logged and the scan moves on to the next one.
    ''' </summary>
    Private Sub ResyncStorageFolders()
        Log.Info("Resyncing folders")

        For Each up In MasterDB.UserPreferences
            Log.Info("Processing {0} storages in {1}", up.DisplayName, MasterDB.Preferences.Instance.ArchiveOptions.DefaultPath)

            For Each st In MailStorage.ListUserStoragesInPath(MasterDB.Preferences.Instance.ArchiveOptions.DefaultPath, up)
                Try
                    Log.Info("Checking storage {0}", st)

                    Dim exists = False
                    ' Reads the user's storage rows again for each storage found and compares
                    ' names ignoring case, so a storage named Box1 on disk matches a row named
                    ' BOX1.
                    For Each dbstorage In MasterDB.Storages.GetItemsByUserPreferencesId(up.Id)
                        If String.Compare(dbstorage.Name, st, True) = 0 Then
                            Log.Info("Storage {0} already in database", st)
                            exists = True
                            Exit For
                        End If
                    Next

                    If exists = False Then
                        Log.Info("Found storage {0} that not connected to user. Trying to add it to database", st)
                        Dim dbstorage As New StoragesData
                        dbstorage.Name = st
                        dbstorage.Path = MasterDB.Preferences.Instance.ArchiveOptions.DefaultPath
                        dbstorage.StorageSize = MailStorage.GetStorageAndIndexSize(dbstorage.Path, dbstorage.Name)
                        ' The Closed flag comes from the folder being scanned: False here for the
                        ' default path, and True in the second loop for the closed path.
                        dbstorage.Closed = False
                        dbstorage.UserPreferencesId = up.Id
                        dbstorage.StorageSize = MailStorage.GetStorageSize(dbstorage.Path, dbstorage.Name)
                        dbstorage.IndexSize = MailStorage.GetIndexSize(dbstorage.Path, dbstorage.Name)
                        dbstorage.LastWriteTime = MailStorage.GetLastWriteTime(dbstorage.Path, dbstorage.Name)
                        MasterDB.Storages.InsertItem(dbstorage)
                    End If
                Catch ex As Exception
                    Log.Error(ex, "Failed to sync storage {0}", st)
                End Try
            Next

            Log.Info("Processing {0} storages in {1}", up.DisplayName, MasterDB.Preferences.Instance.ArchiveOptions.DefaultClosedPath)

            ' Uses the same matching as above against the closed path; the lookup covers all of
            ' this user's rows regardless of path, so a name already stored from either folder is
            ' skipped.
            For Each st In MailStorage.ListUserStoragesInPath(MasterDB.Preferences.Instance.ArchiveOptions.DefaultClosedPath, up)
                Try
                    Log.Info("Checking storage {0}", st)

                    Dim exists = False
                    For Each dbstorage In MasterDB.Storages.GetItemsByUserPreferencesId(up.Id)
                        If String.Compare(dbstorage.Name, st, True) = 0 Then
                            Log.Info("Storage {0} already in database", st)
                            exists = True
                            Exit For
                        End If
                    Next

                    If exists = False Then
                        Log.Info("Found storage {0} that not connected to user. Trying to add it to database", st)
                        Dim dbstorage As New StoragesData
                        dbstorage.Name = st
                        dbstorage.Path = MasterDB.Preferences.Instance.ArchiveOptions.DefaultClosedPath
                        dbstorage.StorageSize = MailStorage.GetStorageAndIndexSize(dbstorage.Path, dbstorage.Name)
                        dbstorage.Closed = True
                        dbstorage.UserPreferencesId = up.Id
                        dbstorage.StorageSize = MailStorage.GetStorageSize(dbstorage.Path, dbstorage.Name)
                        dbstorage.IndexSize = MailStorage.GetIndexSize(dbstorage.Path, dbstorage.Name)
                        MasterDB.Storages.InsertItem(dbstorage)
                    End If
                Catch ex As Exception
                    Log.Error(ex, "Failed to sync storage {0}", st)
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds a User from the preferences row found by e-mail address rather than from the
    ''' directory. Login, display name and mail come from that row, OurDisplayName is built from
    ''' them, and ExchangeVersion is set to a fixed value.
    ''' </summary>
    Public Function UserFromDBbyMail(ByVal email As String) As User

        Dim up = MasterDB.UserPreferences.GetItemByEmail(email)
        Dim user As New User(up.sAMAccountName)
        user.DisplayName = up.DisplayName
        user.Mail = up.EmailAddress
        'brauchen wir hier nicht
        user.OurDisplayName = buildOurDisplayname(user)
        ' Falls das relevant waere den ExchangeVersion Key auf 2010 setzen oder so
        user.ExchangeVersion = "2010"
        Return user

    End Function


    ''' <summary>
    ''' Builds "surname, given name" from sn and givenName, trimming both, and falls back to
    ''' DisplayName when neither yields text. It stores the name in user.OurDisplayName and returns
    ''' it with the mail in brackets. Example: sn "A " and givenName "B" with mail m give
    ''' OurDisplayName "A, B" and return "A, B [m]". When sn is empty, givenName is appended without
    ''' a comma to whatever OurDisplayName already held.
    ''' </summary>
    Public Function buildOurDisplayname(ByVal user As User) As String
        'Angabe von AD fuer spaetere Vergleiche in Archiv Info, warum immer neu ermittlen ?
        If Not String.IsNullOrEmpty(user.sn) Then
            user.OurDisplayName = user.sn.Trim
        End If
        If Not String.IsNullOrEmpty(user.givenName) Then
            ' The comma separator is added only when sn has text, so a given name alone carries no
            ' leading ", ".
            user.OurDisplayName = user.OurDisplayName & IIf(String.IsNullOrEmpty(user.sn), "", ", ") & user.givenName.Trim
        End If
        If String.IsNullOrEmpty(user.OurDisplayName) Then
            user.OurDisplayName = user.DisplayName
        End If
        'Du kannst gar nicht ueber user.Mail gehen, wenn das hier bereits MailAliae sind..
        buildOurDisplayname = user.OurDisplayName & " [" & user.Mail & "]"
    End Function


    'Kleiner Anstoss damit verborgene Empfaenger nicht aufgenommen werden, die Zeiten sind wohl lang vorbei
    Function CheckForAddUser(ByVal user As User) As Boolean
        ' Starts at True and lets each check below lower it. Order matters: the "+" attribute
        ' check resets the result to True after the hidden and system-mailbox checks, while the
        ' empty-mail check after it still decides last. Example: a hidden user with "+" and a mail
        ' address is added, but the same user with no mail is not.
        CheckForAddUser = True

        Try
            Log.Info("User {0} checked for Add", user.Login)
            If user.HideFromAddressLists Then
                Log.Info("User {0} is HideFromAddressLists", user.Login)
                CheckForAddUser = False
            End If

            If String.IsNullOrEmpty(user.Mail) Then
                Log.Info("User {0} Mail is Empty", user.Login)
                CheckForAddUser = False
            End If
            ' A Nothing DisplayName, UserPrincipalName or Mail throws here. The Catch then
            ' excludes the user.
            If user.DisplayName.StartsWith("SystemMailbox") Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                CheckForAddUser = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                CheckForAddUser = False
            End If
            If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                CheckForAddUser = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then
                Log.Info("User {0} is HealthMailbox", user.Login)
                CheckForAddUser = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then
                Log.Info("User {0} is DiscoverySearchMailbox", user.Login)
                CheckForAddUser = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then
                Log.Info("User {0} is FederatedEmail", user.Login)
                CheckForAddUser = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then
                Log.Info("User {0} is Migration.", user.Login)
                CheckForAddUser = False
            End If

            ' xData is indexed by the extension attribute name configured in the preferences; a
            ' value of "-" excludes the user.
            If String.Compare(user.xData(MasterDB.Preferences.Instance.XtensionAttribut), "-", True) = 0 Then
                Log.Info("User {0} Extensionattribut is set to '-'", user.Login)
                CheckForAddUser = False
            End If

            If String.Compare(user.xData(MasterDB.Preferences.Instance.XtensionAttribut), "+", True) = 0 Then
                Log.Info("User {0} Extensionattribut is set to '+'", user.Login)
                CheckForAddUser = True
            End If
            ' Repeats the earlier empty-mail test so that a "+" attribute cannot re-admit a user
            ' who has no mail address.
            If String.IsNullOrEmpty(user.Mail) Then
                Log.Info("User {0} not added because EMPTY Mail Adress", user.Login)
                CheckForAddUser = False
            End If

        Catch e As Exception
            Log.Error(e, "User {0} check failed", user.Login)
            CheckForAddUser = False
        End Try

        ' Also logged when a check threw, showing the result False.
        Log.Info("User {0} checkresult {1}", user.Login, CheckForAddUser.ToString)

    End Function


    ''' <summary>
    ''' Delegates to the factory, which creates a reader for the given preferences; ArchiveUserPage
    ''' uses it to give its Archiver a MessageReader.
    ''' </summary>
    Public Function GetMessageReader(ByVal up As DB.Master.UserPreferencesData) As MessageReaders.IMessageReader
        Return MessageReaderFactory.CreateMessageReader(up)
    End Function

End Module
