' Writes timestamped, tab-separated entries to one log file per name, day and machine, and
' collects errors and per-archiver results into an HTML report that is sent as a mail message. The
' shared Log methods refresh the main LogItem's folder from AppSettings and then call it.
' LogItem.WriteEntry appends to disk and also feeds the shared AppMailLog, which records each log
' file name and the error text for each source. MailLog turns those records, plus archiver
' statistics, into the report and an optional zip of the log files. CleanAndMoveLogs later moves
' log files that are at least five days old into per-date storage containers.
Imports System.Text.RegularExpressions
Imports GALVENO.ArchiveDB
Imports GALVENO.MailPolicy.Core
Imports HtmlAgilityPack
Imports System.Net.Mail
Imports Independentsoft.Webdav
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports SolFS

Public Class Log
    Private Shared Delimiter As String = String.Empty.PadLeft(80, "-")
    Private Shared _instance As LogItem = New LogItem(AppSettings.LogFolder, "log")
    Private Shared _usrLogs As UserLogsCollection = New UserLogsCollection
    Private Shared _logFileRegex As Regex = New Regex("(.*)_(20\d\d\d\d\d\d)_(.*)\.log", RegexOptions.Singleline Or RegexOptions.Compiled)
    ''' <summary>
    ''' Passes the enum value as a format argument, so it only shows up in the text if msg contains
    ''' a "{0}" placeholder or a brace that String.Format rejects.
    ''' </summary>
    Public Shared Sub Debug(msg As String)
        Info(msg, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Maps event log levels onto the three logging paths: Warning and Error get their own
    ''' handlers, and every other level is logged as Information.
    ''' </summary>
    Public Shared Sub Debug(msg As String, EventType As EventLogEntryType)
        If EventType = EventLogEntryType.Warning Then
            Warning(msg)
        Else
            If EventType = EventLogEntryType.Error Then
                [Error](Nothing, msg)
            Else
                Info(msg, EventLogEntryType.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Never throws on a bad pattern: if String.Format fails, for example on a stray brace or an
    ''' index beyond the arguments, it returns the raw format followed by the arguments joined with
    ''' "; ". For example, SafeFormat("Size {x}", 5) returns "Size {x} 5". Null arguments become
    ''' empty strings, and a null args array leaves only the format.
    ''' </summary>
    Public Shared Function SafeFormat(format As String, ParamArray args() As Object) As String
        Try
            Return String.Format(format, args)
        Catch ex As Exception
            Dim result As String = format
            If args IsNot Nothing Then
                Dim values As New List(Of String)
                For Each arg In args
                    values.Add(If(arg Is Nothing, String.Empty, arg.ToString()))
                Next
                result = result & " " & String.Join("; ", values.ToArray())
            End If
            Return result
        End Try
    End Function

    ''' <summary>
    ''' The private constructor makes Log a purely shared entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes to files named &lt;path&gt;\&lt;filename&gt;_&lt;yyyyMMdd&gt;_&lt;machine&gt;.log, so
    ''' each name gets a new file every day on every machine.
    ''' </summary>
    Public Class LogItem
        Private Shared Delimiter As String = String.Empty.PadLeft(80, "-")
        Private _filename As String
        Private _path As String

        Sub New(path As String, filename As String)
            _filename = filename
            _path = path
        End Sub

        ''' <summary>
        ''' Writable so the shared wrappers can point the main instance at the current
        ''' AppSettings.LogFolder before each write.
        ''' </summary>
        Public Property Path() As String
            Get
                Return _path
            End Get
            Set
                _path = Value
            End Set
        End Property

#Region "Write"
        Public Sub Info(format As String, ParamArray args() As Object)
            WriteEntry(TraceEventType.Information, Nothing, format, args)
        End Sub

        Public Sub Warning(ex As Exception, format As String, ParamArray args() As Object)
            WriteEntry(TraceEventType.Warning, ex, format, args)
        End Sub

        Public Sub Warning(format As String, ParamArray args() As Object)
            WriteEntry(TraceEventType.Warning, Nothing, format, args)
        End Sub

        Public Sub [Error](ex As Exception, format As String, ParamArray args() As Object)
            WriteEntry(TraceEventType.Error, ex, format, args)
        End Sub

        Public Sub [Event](eventType As TraceEventType, ex As Exception, format As String, ParamArray args() As Object)
            WriteEntry(eventType, ex, format, args)
        End Sub

        ''' <summary>
        ''' Per-instance lock: it serialises writes through the same LogItem, but separate LogItems
        ''' do not block one another.
        ''' </summary>
        Private WriteLock As New Object

        ''' <summary>
        ''' Every entry goes to the daily file, and Error entries also go to a shared "errors" file
        ''' in the same folder. All IO failures are swallowed, so logging never throws to the
        ''' caller.
        ''' </summary>
        Private Sub WriteEntry(eventType As TraceEventType, ex As Exception, ByVal format As String, ParamArray args() As Object)
            SyncLock (WriteLock)
                Try
                    ' An empty path is not created. The file name then starts with a backslash and
                    ' resolves against the current drive's root.
                    If Not String.IsNullOrEmpty(_path) AndAlso Not Directory.Exists(_path) Then
                        Directory.CreateDirectory(_path)
                    End If

                    Dim logFile As String = String.Format("{0}\{1}_{2}_{3}.log", _path, _filename, Date.Now.ToString("yyyyMMdd"), Environment.MachineName)
                    Using w As StreamWriter = File.AppendText(logFile)
                        w.WriteLine(String.Format("{1}{0}{2}{0}{3}", vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), eventType, SafeFormat(format, args)))
                        If ex IsNot Nothing Then
                            w.WriteLine(FormatExceptionString(ex))
                        End If
                    End Using

                    ' Errors are passed to the mail log only in the second block, so each error is
                    ' recorded there once. Non-error calls still register the source name even
                    ' though MailLog keeps their text out of the report.
                    If eventType <> TraceEventType.Error Then
                        AppMailLog.WriteEntry(Me._filename, eventType, ex, format, args)
                    End If
                    ' Records the file so the mail report can zip it. Duplicates are ignored by
                    ' MailLog.
                    AppMailLog.WriteLogFilename(logFile)
                Catch e As Exception
                End Try


                ' Runs even if the first block failed, so an error still reaches
                ' errors_<yyyyMMdd>_<machine>.log and the mail report when the main file cannot be
                ' written.
                If eventType = TraceEventType.Error Then
                    Try
                        If Not String.IsNullOrEmpty(_path) AndAlso Not Directory.Exists(_path) Then
                            Directory.CreateDirectory(_path)
                        End If
                        Using w As StreamWriter = File.AppendText(String.Format("{0}\{1}_{2}_{3}.log", _path, "errors", Date.Now.ToString("yyyyMMdd"), Environment.MachineName))
                            w.WriteLine(String.Format("{1}{0}{2}{0}{3}", vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), eventType, SafeFormat(format, args)))
                            If ex IsNot Nothing Then
                                w.WriteLine(FormatExceptionString(ex))
                            End If
                        End Using
                        AppMailLog.WriteEntry(Me._filename, eventType, ex, format, args)

                    Catch e As Exception
                    End Try

                End If

            End SyncLock
        End Sub
#End Region

        ''' <summary>
        ''' Walks the exception and its InnerException chain, adding two spaces of indent per level.
        ''' The outer exception starts at column 0, its inner exception at 2 and the next at 4. When
        ''' includeInnerException is False, only the outermost exception is written.
        ''' </summary>
        Public Shared Function FormatExceptionString(ex As Exception, Optional includeInnerException As Boolean = True, Optional includeStackTrace As Boolean = True, Optional includeSource As Boolean = True) As String
            Dim sb As New StringBuilder
            Dim indent As Integer = 0

            Do While (ex IsNot Nothing)
                Dim exceptionIndent As String = String.Empty.PadRight(indent)
                ' The type argument is ignored because the format has no placeholder. The type
                ' name is printed on the next line.
                sb.AppendLine(exceptionIndent & String.Format("*** Exception Information ***", ex.GetType))
                sb.AppendLine(exceptionIndent & String.Format("{0}", ex.GetType))
                sb.AppendLine(exceptionIndent & String.Format("Message     : {0}", ex.Message))
                If includeSource Then sb.AppendLine(exceptionIndent & String.Format("Source      : {0}", ex.Source))
                If includeStackTrace Then sb.AppendLine(exceptionIndent & String.Format("Stack trace : {0}", ex.StackTrace))
                If ex.Data IsNot Nothing AndAlso ex.Data.Count > 0 Then
                    sb.AppendLine(exceptionIndent & String.Format("Exception data:"))
                    ' Exception.Data is a non-generic IDictionary, so each item is cast to
                    ' DictionaryEntry to read its key and value.
                    For Each dictObject In ex.Data
                        Dim dictEntry = CType(dictObject, DictionaryEntry)
                        sb.AppendLine(exceptionIndent & String.Format(" Name: {0}. Value: {1}.", dictEntry.Key, dictEntry.Value))
                    Next
                End If

                indent += 2
                If Not includeInnerException Then Exit Do
                ex = ex.InnerException
            Loop

            Return sb.ToString()
        End Function
    End Class

    ''' <summary>
    ''' All four shared wrappers reset Path from AppSettings.LogFolder on each call, so a changed
    ''' setting takes effect on the next entry without recreating _instance.
    ''' </summary>
    Public Shared Sub Info(format As String, ParamArray args() As Object)
        _instance.Path = AppSettings.LogFolder
        _instance.Info(format, args)
    End Sub

    Public Shared Sub Warning(ex As Exception, format As String, ParamArray args() As Object)
        _instance.Path = AppSettings.LogFolder
        _instance.Warning(ex, format, args)
    End Sub

    Public Shared Sub Warning(format As String, ParamArray args() As Object)
        _instance.Path = AppSettings.LogFolder
        _instance.Warning(format, args)
    End Sub

    Public Shared Sub [Error](ex As Exception, format As String, ParamArray args() As Object)
        _instance.Path = AppSettings.LogFolder
        _instance.Error(ex, format, args)

    End Sub

    ''' <summary>
    ''' Creates one LogItem per user on first request and keeps it, so repeated lookups for the same
    ''' name share one instance and one write lock. The folder is fixed from
    ''' AppSettings.UserLogsFolder at creation and, unlike the main log, is not refreshed later.
    ''' </summary>
    Public Class UserLogsCollection
        Private _syncLock As New Object
        Private _logTable As New Dictionary(Of String, LogItem)
        Default ReadOnly Property Item(ByVal user As String) As LogItem
            Get
                SyncLock (_syncLock)
                    ' The check and the add happen under one lock, so two threads asking for a new
                    ' user cannot both add it and trigger a duplicate-key exception.
                    If Not _logTable.ContainsKey(user) Then
                        _logTable.Add(user, New LogItem(AppSettings.UserLogsFolder, user))
                    End If
                    Return _logTable(user)
                End SyncLock
            End Get
        End Property
    End Class
    Public Shared ReadOnly Property Users() As UserLogsCollection
        Get
            Return _usrLogs
        End Get
    End Property

    ''' <summary>
    ''' Fills an HTML template from the resources: rows go into tables with the ids ErrorInfo,
    ''' GeneralInfo and ArchiveInfo. It keeps error text per source name and the list of log files
    ''' written, for PrepareSmtpMailReport.
    ''' </summary>
    Public Class MailLog
        Private _htmlReport As HtmlDocument
        Private _logs As List(Of String) = New List(Of String)
        ''' <summary>
        ''' Keyed by source name, which is a LogItem's file name or an archiver's LogName. An empty
        ''' list means the source ran but had no errors.
        ''' </summary>
        Private _logsErrors As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
        Public Sub New()

            _htmlReport = New HtmlDocument()
            _htmlReport.LoadHtml(My.Resources.MailReport)
        End Sub

        Public Sub WriteLogFilename(filename As String)
            If (Not _logs.Contains(filename)) Then
                _logs.Add(filename)
            End If
        End Sub

        ''' <summary>
        ''' Registers the source even for non-error events, but only Error events add text: the
        ''' formatted line plus, when an exception is given, its full description as a second item.
        ''' </summary>
        Public Sub WriteEntry(source As String, eventType As TraceEventType, ex As Exception, ByVal format As String, ParamArray args() As Object)
            If Not _logsErrors.ContainsKey(source) Then
                _logsErrors.Add(source, New List(Of String))
            End If
            If (eventType = TraceEventType.Error) Then
                _logsErrors(source).Add(SafeFormat("{1}{0}{2}{0}{3}", vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), eventType, SafeFormat(format, args)))
                If ex IsNot Nothing Then
                    _logsErrors(source).Add(Log.LogItem.FormatExceptionString(ex))
                End If
            End If
        End Sub

        Public Sub WriteErrorInfo(name As String, value As String)
            Dim tr = _htmlReport.CreateElement("tr")
            tr.InnerHtml = String.Format("<td width=""200px"">{0}</td><td>{1}</td>", name, value)
            _htmlReport.DocumentNode.SelectSingleNode("//table[@id='ErrorInfo']").AppendChild(tr)
        End Sub
        Public Sub WriteGeneralInfo(name As String, value As String)
            Dim tr = _htmlReport.CreateElement("tr")
            tr.InnerHtml = String.Format("<td width=""300px"">{0}</td><td>{1}</td>", name, value)
            _htmlReport.DocumentNode.SelectSingleNode("//table[@id='GeneralInfo']").AppendChild(tr)
        End Sub

        ''' <summary>
        ''' Updates the shared archiver counters and adds one summary row per archiver, green
        ''' without errors and red with them. In compact report mode, the row is skipped for
        ''' archivers without errors.
        ''' </summary>
        Public Sub WriteArchiverInfo(archiver As Archiver)
            If Not _logsErrors.ContainsKey(archiver.LogName) Then
                _logsErrors.Add(archiver.LogName, New List(Of String))
            End If
            Dim hasErrors = _logsErrors(archiver.LogName).Count > 0
            AppArchiversProceeded += 1
            If (hasErrors) Then
                AppArchiversWithErrors += 1
            End If
            If Not MasterDB.Preferences.Instance.ReportOptions.ReportCompact OrElse _logsErrors(archiver.LogName).Count > 0 Then

                Dim tr = _htmlReport.CreateElement("tr")
                ' IIf returns Object, so the chosen style string is cast back to String.
                tr.Attributes.Append("style", CType(IIf(Not hasErrors, "background:#afe9b1", "background:#ffa2a2"), String))
                ' Elapsed time is turned into a Date from its ticks so HH:mm:ss can format it: 1 h
                ' 2 min 3 s shows as "01:02:03", and durations over 24 h wrap around. The last
                ' numeric column is processed minus saved minus failed: 10, 7 and 1 give 2. Size
                ' uses 1,000,000 bytes per MB, so 2,500,000 bytes shows 2.5.
                tr.InnerHtml = String.Format("<td>{0}</td><td>{1:HH:mm:ss}</td><td>{2}</td><td>{3} ({7} MBytes)</td><td style=""{6}"">{4}</td><td>{5}</td>",
                                             archiver.LogName, New Date(Date.Now.Subtract(archiver.StartTime).Ticks), archiver.ProcessedMessages, archiver.SavedMessages, archiver.FailedMessages, archiver.ProcessedMessages - archiver.SavedMessages - archiver.FailedMessages, CType(IIf(archiver.FailedMessages > 0, "color:Red;", "color:Green;"), String), Math.Round(archiver.SavedMessagesSize / 1000000, 2))
                _htmlReport.DocumentNode.SelectSingleNode("//table[@id='ArchiveInfo']").AppendChild(tr)
            End If
            ' Adds at most the first five stored items. An error with an exception takes two
            ' items, so fewer than five errors may appear.
            If _logsErrors(archiver.LogName).Count > 0 Then
                Dim j = 0
                While j < _logsErrors(archiver.LogName).Count AndAlso j < 5
                    Dim trErr = _htmlReport.CreateElement("tr")
                    trErr.Attributes.Append("style", "background:#ffa2a2")
                    trErr.InnerHtml = String.Format("<td colspan=""6"">{0}</td>", FormatHTML(_logsErrors(archiver.LogName)(j)))
                    j += 1
                    _htmlReport.DocumentNode.SelectSingleNode("//table[@id='ArchiveInfo']").AppendChild(trErr)
                End While
            End If


        End Sub

        ''' <summary>
        ''' Turns line breaks into HTML breaks so exception text keeps its lines inside a table
        ''' cell.
        ''' </summary>
        Private Shared Function FormatHTML(ByVal source As String) As String
            Return source.Replace(Environment.NewLine, "</br>")
        End Function

        ''' <summary>
        ''' Works on a copy of the accumulated HTML, so calling it again does not add the error
        ''' rows, images or compact note twice to _htmlReport.
        ''' </summary>
        Public Function PrepareSmtpMailReport() As MailMessage
            Dim document As HtmlDocument = New HtmlDocument()
            document.LoadHtml(_htmlReport.DocumentNode.OuterHtml)

            ' Only the "log" source, which is the main shared LogItem, fills the general ErrorInfo
            ' table. Without such errors, the whole ErrorsSection div is removed from the copy.
            If _logsErrors.ContainsKey("log") AndAlso _logsErrors("log").Count > 0 Then
                Dim trErrors = document.DocumentNode.SelectSingleNode("//table[@id='ErrorInfo']")
                Dim j = 0
                While j < _logsErrors("log").Count

                    Dim trErr = document.CreateElement("tr")
                    trErr.Attributes.Append("style", "background:#ffa2a2")
                    trErr.InnerHtml = String.Format("<td>{0}</td>", FormatHTML(_logsErrors("log")(j)))
                    j += 1
                    trErrors.AppendChild(trErr)

                End While
            Else
                Dim sectionErrors = document.DocumentNode.SelectSingleNode("//div[@id='ErrorsSection']")
                If sectionErrors IsNot Nothing Then
                    sectionErrors.ParentNode.RemoveChild(sectionErrors)
                End If
            End If


            Dim MailMsg = New MailMessage()
            MailMsg.Subject = "ci-Archive Message Report"
            Dim logoMemoryStream As MemoryStream = New MemoryStream()
            My.Resources.logo.Save(logoMemoryStream, ImageFormat.Jpeg)
            logoMemoryStream.Position = 0
            Dim attLogo = New Attachment(logoMemoryStream, "logo.jpg", "image/jpeg")
            ' The ContentId lets the HTML body reference the image inline through a cid: link
            ' instead of showing it only as a file.
            attLogo.ContentId = "E2A74616-5E7A-40e1-B352-7B0C58683EC7"
            MailMsg.Attachments.Add(attLogo)

            logoMemoryStream = New MemoryStream()
            Dim descriptionElement = document.DocumentNode.SelectSingleNode("//div[@id='ArchiveDescription']")

            ' HasErrors looks at every source, including archivers, so one failing archiver
            ' switches the banner to the error image and text.
            If HasErrors Then
                My.Resources.errorbig.Save(logoMemoryStream, ImageFormat.Png)
                logoMemoryStream.Position = 0
                descriptionElement.InnerHtml += "Archive finished with errors."
            Else
                My.Resources.successbig.Save(logoMemoryStream, ImageFormat.Png)
                logoMemoryStream.Position = 0
                descriptionElement.InnerHtml += "Archive finished succesfully."
            End If
            attLogo = New Attachment(logoMemoryStream, "description.png", "image/png")
            attLogo.ContentId = "2BF2EB60-DB7A-4832-8795-9D5C74CF54B3"
            MailMsg.Attachments.Add(attLogo)
            ' In compact mode, archivers without errors have no rows, so one summary row replaces
            ' them when the shared error counter is zero.
            If MasterDB.Preferences.Instance.ReportOptions.ReportCompact AndAlso AppArchiversWithErrors = 0 Then
                Dim tr = document.CreateElement("tr")
                tr.Attributes.Append("style", "background:#afe9b1")
                tr.InnerHtml = String.Format("<td colspan = ""6"">{0}</td>", "All GALVENO-Archive Users Archived successfully (COMPACT REPORT)")
                document.DocumentNode.SelectSingleNode("//table[@id='ArchiveInfo']").AppendChild(tr)

            End If

            ' Any failure while zipping, such as the zip library not starting, drops the
            ' attachment without an error, and the mail is still returned.
            Try
                If MasterDB.Preferences.Instance.ReportOptions.AttachLogFiles Then
                    Dim CodeString As String = "<SEVZIP_LICENSE_KEY>"
                    If sevZIP_Init(CodeString) Then
                        ' Skips the first recorded file name. If nothing has been recorded, Count
                        ' - 1 is -1, GetRange throws, and the catch below leaves out the
                        ' attachment.
                        Dim logFiles = _logs.GetRange(1, _logs.Count - 1)
                        Dim zipFile = Path.GetTempFileName()
                        Zip_Files(logFiles, zipFile)
                        ' The zip is read fully into memory before the temporary file is deleted,
                        ' so the attachment does not depend on the file that is deleted right
                        ' after.
                        Dim attLogs = New Net.Mail.Attachment(New MemoryStream(File.ReadAllBytes(zipFile)), "logs.zip", "application/zip")
                        File.Delete(zipFile)
                        attLogs.Name = "logs.zip"
                        MailMsg.Attachments.Add(attLogs)
                    End If

                End If
            Catch ex As Exception
            End Try


            Dim htmlReport = document.DocumentNode.OuterHtml
            MailMsg.IsBodyHtml = True
            MailMsg.Body = htmlReport
            Return MailMsg
        End Function
        ''' <summary>
        ''' True as soon as any source holds at least one stored item. Sources registered only by
        ''' non-error calls do not count.
        ''' </summary>
        Public ReadOnly Property HasErrors() As Boolean
            Get
                For Each logsError In _logsErrors
                    If logsError.Value.Count > 0 Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds the files one by one to ZipFileName. The folder of the first file becomes the
        ''' archive root, so entries are stored relative to it. An empty list returns after the
        ''' settings are applied, without creating anything.
        ''' </summary>
        Private Sub Zip_Files(ByVal Files As List(Of String), ByVal ZipFileName As String)
            Dim Password As String = String.Empty
            Dim Cancelled As Boolean
            Dim ZipFile As String
            sevZIP_SetLanguage(1)
            sevZIP_SetCompressionRate(6)
            sevZIP_IncludeSystemFiles(True)
            sevZIP_IncludeHiddenFiles(True)
            sevZIP_IncludeOnlyArchivFiles(False)
            sevZip_ResetArchivBit(0)
            ZipFile = ZipFileName
            If Files.Count = 0 Then
                Exit Sub
            End If

            Dim RootDir As String
            ' Takes everything before the last backslash: C:\Logs\a.log gives C:\Logs. A path
            ' without a backslash makes LastIndexOf return -1, and Substring throws.
            RootDir = Files(0).Substring(0, Files(0).LastIndexOf("\"))

            sevZIP_SetRootDir(RootDir)
            Dim Result As Integer
            Result = sevZIP_ZipAddFileEx(ZipFile, Files(0), Password, 3, 0)

            ' A failure on the first file stops the whole zip after a critical message box.
            If Result < 0 Then
                MsgBox("Fehler beim Erstellen des Zip-Files!", MsgBoxStyle.Critical)
                Exit Sub
            End If
            Dim i As Int32
            For i = 1 To Files.Count - 1
RetryFile:
                Result = sevZIP_ZipAddFileEx(ZipFile, Files(i), Password, 3, 0)

                If Result < 0 Then

                    ' For later files the user chooses: Abort cancels the zip and leaves the loop,
                    ' Ignore skips the file, and Retry jumps back to add the same file again, as
                    ' often as it keeps failing.
                    Select Case MsgBox("Beim Zippen der Datei '" + Files(i) + "' ist ein Fehler aufgetreten!", MsgBoxStyle.Critical Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question)
                        Case MsgBoxResult.Abort
                            Cancelled = True
                            sevZIP_CancelZip()
                        Case MsgBoxResult.Ignore
                        Case Else
                            GoTo RetryFile
                    End Select
                End If
                If Cancelled Then Exit For

            Next
        End Sub

        ''' <summary>
        ''' Zips the whole folder with the same compression settings as Zip_Files. Subfolders are
        ''' included only when ZipSubfolders is True, and a failure only shows a message box.
        ''' </summary>
        Private Sub Zip_Folder(ByVal FolderToZip As String, ByVal ZipFileName As String, ByVal ZipSubfolders As Boolean)
            sevZIP_SetLanguage(1)
            sevZIP_SetCompressionRate(6)
            sevZIP_IncludeSystemFiles(True)
            sevZIP_IncludeHiddenFiles(True)
            sevZIP_IncludeOnlyArchivFiles(False)
            sevZip_ResetArchivBit(0)
            Dim ZipFile As String
            Dim RootDir As String
            RootDir = FolderToZip
            ZipFile = ZipFileName
            sevZIP_SetRootDir(RootDir)
            Dim Result As Integer
            Result = sevZIP_ZipFolderEx(ZipFile, RootDir, "*.*", IIf(ZipSubfolders, 1, 0), "", 1, 0)
            If Result < 0 Then
                MsgBox("Beim Erstellen des Zip-Files ist ein Fehler aufgetreten!", MsgBoxStyle.Critical)
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Only the file name is matched, so folders are ignored. A name fits when it ends in
    ''' _&lt;eight digits starting with 20&gt;_&lt;anything&gt;.log.
    ''' </summary>
    Public Shared Function IsLogFile(fileName As String) As Boolean
        Return _logFileRegex.IsMatch(Path.GetFileName(fileName))
    End Function

    ''' <summary>
    ''' Group 2 holds the yyyyMMdd part. Callers must check IsLogFile first, because a name that
    ''' does not match gives an empty string and ParseExact throws.
    ''' </summary>
    Public Shared Function LogDate(fileName) As Date
        Return Date.ParseExact(_logFileRegex.Match(Path.GetFileName(fileName)).Groups(2).Value, "yyyyMMdd", CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Searches the log folder and all subfolders. Files that are not log files are left alone.
    ''' </summary>
    Public Shared Sub CleanAndMoveLogs()
        Dim i As Int32 = MailStorage.MaxOpenStorages
        For Each logFile In Directory.GetFiles(AppSettings.LogFolder, "*.*", SearchOption.AllDirectories)
            Try
                If IsLogFile(logFile) Then
                    ' LogDate is midnight of the file's day, so a file from four days ago is
                    ' skipped and one from five days ago is moved.
                    If (Date.Today.Subtract(LogDate(logFile)).TotalDays < 5) Then
                        Continue For
                    End If
                    ' One container per log date. It is created once with full compression and
                    ' AES-256 encryption, then closed and reopened below for writing.
                    If Not File.Exists(AppSettings.GetLogContainerFile(LogDate(logFile))) Then

                        Using storage = New SolFSStorage()
                            storage.FileName = AppSettings.GetLogContainerFile(LogDate(logFile))
                            storage.PathSeparator = "/"c
                            storage.UseTransactions = False
                            storage.UseAccessTime = False
                            storage.StoragePassword = AppSettings.StoragePass
                            storage.Compression = SolFSCompression.COMPRESS_ALL
                            storage.PageSize = 4096
                            storage.CompressionLevel = 9
                            storage.Open(StorageOpenMode.somCreateAlways)
                            storage.SetEncryption(SolFSEncryption.ENCRYPT_AES_256, "", AppSettings.StoragePass)
                            storage.Close()
                        End Using
                    End If
                    Using storage = New SolFSStorage()
                        storage.FileName = AppSettings.GetLogContainerFile(LogDate(logFile))
                        storage.PathSeparator = "/"c
                        storage.UseTransactions = False
                        storage.UseAccessTime = False
                        storage.StoragePassword = AppSettings.StoragePass
                        storage.ReadOnly = False
                        storage.Open(StorageOpenMode.somOpenAlways)
                        ' A file whose name is already in the container is neither copied nor
                        ' deleted, so it stays on disk and is checked again on the next run.
                        If Not storage.FileExists(Path.GetFileName(logFile)) Then
                            Using sw = New SolFSStream(storage, Path.GetFileName(logFile), True, False, True, True, True, "", SolFSEncryption.ENCRYPT_NONE, 0)
                                Dim ba = File.ReadAllBytes(logFile)
                                sw.Write(ba, 0, ba.Length)
                                ' The original is deleted only after its bytes have been written
                                ' to the container stream. Any failure jumps to the catch, which
                                ' skips this file and continues with the next one.
                                File.Delete(logFile)
                            End Using
                        End If

                    End Using
                End If
            Catch ex As Exception

            End Try

        Next
    End Sub
End Class
