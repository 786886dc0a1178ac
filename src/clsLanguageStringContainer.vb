' Supplies the program's user-facing texts. Each text is a private string field that starts out in
' English, and the constructor replaces these values according to a language tag. Tags starting
' with "en" keep English and tags starting with "de" get hard-coded German texts. Any other tag,
' once CheckLngFiles approves it, has a <tag>-base.xml file parsed into a list keyed by English
' text, and GetLngValue then applies that list field by field. Callers ask for a text through the
' LngString enum, which ReturnLngString maps to a field via GetReturnLngString. XML element names
' must equal the field names, because the loader finds fields by reflection.
Imports GALVENO.Archive.modBase
Imports System.Xml

''' <summary>
''' Each instance keeps its own copy of the text fields. After construction, nothing in this class
''' changes them except direct writes to the public NotVerifiedAtCloud.
''' </summary>
Public Class clsLanguageStringContainer
    ''' <summary>
    ''' English language used as default for special cases Like:
    ''' - language itself not supported 
    ''' - or missing (corrupt) language file
    ''' </summary>
    ''' <param name="sPath">Path of language XML files</param>
    Public Sub New(ByVal sPath As String, ByVal sLanguage As String)
        ' Case is ignored through ToLower, so "EN-us" keeps the English defaults, "de-AT" gets the
        ' German block and "fr-FR" goes to the file branch. An empty tag also lands in the file
        ' branch, and a Nothing tag throws NullReferenceException at ToLower.
        If Not sLanguage.ToLower.StartsWith("en") AndAlso Not sLanguage.ToLower.StartsWith("de") Then ' Load base language 
            ' When CheckLngFiles returns False, nothing below runs and every field keeps its
            ' English initializer.
            If CheckLngFiles(sPath, "base", sLanguage) Then
                ' The file is parsed only while BaseLanguage is Nothing. When it already holds a
                ' list, reading is skipped and the assignments further down take their texts from
                ' that list.
                If BaseLanguage Is Nothing Then
                    ' sPath is joined without a separator, so it must end with one: sPath "Lng\"
                    ' with tag "fr-FR" opens "Lng\fr-fr-base.xml".
                    Dim fullPath As String = sPath & sLanguage.ToLower & "-base.xml"
                    ' Maps English-text keys to translated texts. It becomes BaseLanguage only
                    ' after the whole file has been read.
                    Dim Lngs As New SortedList(Of String, String)
                    Dim reader As New XmlTextReader(fullPath)
                    Dim sLngKey As String = String.Empty
                    Dim sLngValue As String = String.Empty

                    Try
                    With reader
                        ' With no resolver, the reader does not fetch external DTDs or entities
                        ' the file may reference, so only the file itself is read.
                        .XmlResolver = Nothing

                        ' Read visits every node of the document in order. Malformed XML makes it
                        ' throw, which leaves the constructor through the Finally block with
                        ' BaseLanguage unchanged.
                        Do While .Read()

                            ' Only start elements, text and comments are handled. End elements,
                            ' whitespace, CDATA sections and processing instructions fall through,
                            ' so text written inside CDATA is never stored.
                            Select Case .NodeType
                                Case XmlNodeType.Element

                                    ' Console trace only; it has no effect on the stored texts.
                                    Console.WriteLine("Es folgt ein Element vom Typ " & reader.Name)

                                    ' The file names each text by its field, and the texts are
                                    ' looked up by the field's English default, so the key is
                                    ' the English text of the field named by the most recent
                                    ' start element. For <root><Aborted>Abgebrochen</Aborted>
                                    ' </root>, the entry is "Aborted" -> "Abgebrochen". An
                                    ' element that names no field keeps its name as the key.
                                    Dim field = GetType(clsLanguageStringContainer).GetField(reader.Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                    ' GetField matches the name case-sensitively and searches only
                                    ' non-public instance fields. So <aborted>, or an element
                                    ' named after the public NotVerifiedAtCloud, finds no field
                                    ' and its own name becomes the key. No field has been
                                    ' reassigned yet when this runs, so GetValue returns the
                                    ' English initializer including any leading tab:
                                    ' <Processcomplete> gives a key that starts with vbTab.
                                    sLngKey = If(field Is Nothing, reader.Name, CStr(field.GetValue(Me)))
                                ' A Text node is stored under the key set by the latest start
                                ' element, so the order of elements in the file decides which
                                ' field a text belongs to. An empty element produces no Text node
                                ' and stores nothing.
                                Case XmlNodeType.Text

                                    Console.WriteLine("Es folgt ein Text: " & reader.Value)

                                    ' Value has character entities decoded, so &amp; in the
                                    ' file arrives here as &.
                                    sLngValue = reader.Value

                                    ' Fields with the same English default share one entry;
                                    ' the later text wins.
                                    Lngs(sLngKey) = sLngValue

                                ' Comments are echoed to the console and otherwise ignored.
                                Case XmlNodeType.Comment

                                    Console.WriteLine("Es folgt ein Kommentar: " & reader.Value)
                            End Select
                        Loop

                        'schließt die Verbindung zum XmlReader und gibt ihre Zuweisung zum Objekt frei.
                        .Close()

                    End With
                    Finally
                        ' Closing again here releases the file when Read throws, because the Close
                        ' inside the With block is skipped in that case.
                        reader.Close()
                    End Try

                    reader = Nothing
                    ' Reached only after the loop finishes, so a failed parse leaves BaseLanguage
                    ' as Nothing and the next construction tries the file again.
                    BaseLanguage = Lngs

                End If

                ' Each field hands its current value, still the English initializer at this point,
                ' to GetLngValue together with the list and takes back the result. This runs
                ' whether the list was parsed just now or was already held.
                ' msgLanguageFileNotExist, couldNotLogonToMailbox, msgUsernameIsEmpty,
                ' sLngContactNotFound, sLngErrorUponDownload and NotVerifiedAtCloud are not in
                ' this block and keep their English text.
                InputRequired = GetLngValue(BaseLanguage, InputRequired)
                sSubject = GetLngValue(BaseLanguage, sSubject)
                sMessage = GetLngValue(BaseLanguage, sMessage)
                sSendFeedBack = GetLngValue(BaseLanguage, sSendFeedBack)
                FeedbackWasSent = GetLngValue(BaseLanguage, FeedbackWasSent)
                [_of] = GetLngValue(BaseLanguage, [_of])
                Aborted = GetLngValue(BaseLanguage, Aborted)
                AccountNotFoundInAD = GetLngValue(BaseLanguage, AccountNotFoundInAD)
                AllMails = GetLngValue(BaseLanguage, AllMails)
                AppVersionUserCount = GetLngValue(BaseLanguage, AppVersionUserCount)
                ArchivingInProgress = GetLngValue(BaseLanguage, ArchivingInProgress)
                calculate = GetLngValue(BaseLanguage, [calculate])
                Cancelled = GetLngValue(BaseLanguage, Cancelled)
                completed = GetLngValue(BaseLanguage, completed)
                DataBaseNotFound = GetLngValue(BaseLanguage, DataBaseNotFound)
                Deleted = GetLngValue(BaseLanguage, Deleted)
                DeleteLastDate = GetLngValue(BaseLanguage, DeleteLastDate)
                DeleteLastDateUser = GetLngValue(BaseLanguage, DeleteLastDateUser)
                DeleteSelectedUser = GetLngValue(BaseLanguage, DeleteSelectedUser)
                DemoVersionUserCount = GetLngValue(BaseLanguage, DemoVersionUserCount)
                DirectoryNotFound = GetLngValue(BaseLanguage, DirectoryNotFound)
                Done = GetLngValue(BaseLanguage, Done)
                DownloadAborted = GetLngValue(BaseLanguage, DownloadAborted)
                DownloadErrorOccured = GetLngValue(BaseLanguage, DownloadErrorOccured)
                DownloadFileNotExist = GetLngValue(BaseLanguage, DownloadFileNotExist)
                Downloading = GetLngValue(BaseLanguage, Downloading)
                DownloadServerError = GetLngValue(BaseLanguage, DownloadServerError)
                Downloadspeed = GetLngValue(BaseLanguage, Downloadspeed)
                DownloadSuccesfull = GetLngValue(BaseLanguage, DownloadSuccesfull)
                Duration = GetLngValue(BaseLanguage, Duration)
                EndTime = GetLngValue(BaseLanguage, EndTime)
                ErrorInfo = GetLngValue(BaseLanguage, ErrorInfo)
                ErrorInitZip = GetLngValue(BaseLanguage, ErrorInitZip)
                Errors = GetLngValue(BaseLanguage, Errors)
                FailedtodeleteOIfolder = GetLngValue(BaseLanguage, FailedtodeleteOIfolder)
                File = GetLngValue(BaseLanguage, File)
                FileNotFound = GetLngValue(BaseLanguage, FileNotFound)
                Filesize = GetLngValue(BaseLanguage, Filesize)
                Foldernotselected = GetLngValue(BaseLanguage, Foldernotselected)
                Info = GetLngValue(BaseLanguage, Info)
                InitMainWindow = GetLngValue(BaseLanguage, InitMainWindow)
                InvalidUrl = GetLngValue(BaseLanguage, InvalidUrl)
                Load = GetLngValue(BaseLanguage, Load)
                LocalVersion = GetLngValue(BaseLanguage, LocalVersion)
                Loginfailedheader = GetLngValue(BaseLanguage, Loginfailedheader)
                MailRestored = GetLngValue(BaseLanguage, MailRestored)
                MailDeleted = GetLngValue(BaseLanguage, MailDeleted)
                MailRestoreFalied = GetLngValue(BaseLanguage, MailRestoreFalied)
                mailsfound = GetLngValue(BaseLanguage, [mailsfound])
                MsgError = GetLngValue(BaseLanguage, MsgError)
                MsgInformation = GetLngValue(BaseLanguage, MsgInformation)
                MsgQuestion = GetLngValue(BaseLanguage, MsgQuestion)
                NewPathisEmpty = GetLngValue(BaseLanguage, NewPathisEmpty)
                NoADConnection = GetLngValue(BaseLanguage, NoADConnection)
                NotAZipFile = GetLngValue(BaseLanguage, NotAZipFile)
                NotFound = GetLngValue(BaseLanguage, [NotFound])
                Objects = GetLngValue(BaseLanguage, Objects)
                Path = GetLngValue(BaseLanguage, Path)
                PleaseSelectUser = GetLngValue(BaseLanguage, PleaseSelectUser)
                PleaseWait = GetLngValue(BaseLanguage, PleaseWait)
                Processcomplete = GetLngValue(BaseLanguage, Processcomplete)
                Processingsearchresult = GetLngValue(BaseLanguage, Processingsearchresult)
                Processingstorage = GetLngValue(BaseLanguage, Processingstorage)
                Question = GetLngValue(BaseLanguage, Question)
                questionDelete = GetLngValue(BaseLanguage, questionDelete)
                ReadStructure = GetLngValue(BaseLanguage, ReadStructure)
                Registered = GetLngValue(BaseLanguage, Registered)
                RestoreComplete = GetLngValue(BaseLanguage, RestoreComplete)
                SaveAsMSG = GetLngValue(BaseLanguage, SaveAsMSG)
                Saved = GetLngValue(BaseLanguage, Saved)
                Savedsearches = GetLngValue(BaseLanguage, Savedsearches)
                Saveto = GetLngValue(BaseLanguage, Saveto)
                SearchMessages = GetLngValue(BaseLanguage, SearchMessages)
                Searchresult = GetLngValue(BaseLanguage, Searchresult)
                selectstorageandfolderfirst = GetLngValue(BaseLanguage, selectstorageandfolderfirst)
                SendSuccesfull = GetLngValue(BaseLanguage, SendSuccesfull)
                StartTime = GetLngValue(BaseLanguage, StartTime)
                Storagenotselected = GetLngValue(BaseLanguage, Storagenotselected)
                StoragePathInsert = GetLngValue(BaseLanguage, StoragePathInsert)
                Storages = GetLngValue(BaseLanguage, Storages)
                TestFailed = GetLngValue(BaseLanguage, TestFailed)
                TestSuccessfull = GetLngValue(BaseLanguage, TestSuccessfull)
                Today = GetLngValue(BaseLanguage, Today)
                UpdateAfterRestart = GetLngValue(BaseLanguage, UpdateAfterRestart)
                UsernameOrPassWrong = GetLngValue(BaseLanguage, UsernameOrPassWrong)
                Version = GetLngValue(BaseLanguage, Version)
                VersionisUpToDate = GetLngValue(BaseLanguage, VersionisUpToDate)

                ' Each assignment stands alone. For a new text to take its value from the base
                ' file, it needs its field, its enum member, its case in GetReturnLngString and a
                ' line here.
                ViewModeAdmin = GetLngValue(BaseLanguage, ViewModeAdmin)
                ViewModeUser = GetLngValue(BaseLanguage, ViewModeUser)
                ViewModeViewOnly = GetLngValue(BaseLanguage, ViewModeViewOnly)
                sLngObjectsIn = GetLngValue(BaseLanguage, sLngObjectsIn)
                sLngFoundObjects = GetLngValue(BaseLanguage, sLngFoundObjects)
                sLngNoStorageSelectedError = GetLngValue(BaseLanguage, sLngNoStorageSelectedError)
                sLngMessageRestoredOK = GetLngValue(BaseLanguage, sLngMessageRestoredOK)
                sLngMessageRestoredError = GetLngValue(BaseLanguage, sLngMessageRestoredError)
                sLngDraftFolderName = GetLngValue(BaseLanguage, sLngDraftFolderName)
                sLngActionSuccessful = GetLngValue(BaseLanguage, sLngActionSuccessful)
                SearchStopping = GetLngValue(BaseLanguage, SearchStopping)
                SearchFirstTimeError = GetLngValue(BaseLanguage, SearchFirstTimeError)

            End If
        ElseIf Not sLanguage.ToLower.StartsWith("en") AndAlso sLanguage.ToLower.StartsWith("de") Then
            ' load german language
            InputRequired = "Eingabe erforderlich"
            ' The German texts are literals and need no file. Unlike the English defaults, most of
            ' them begin with a space, which callers receive as part of the text. Version and
            ' NotVerifiedAtCloud are not assigned in this branch and keep their English values.
            sSubject = "Betreff"
            sMessage = "Nachricht"
            sSendFeedBack = "Feedback senden"
            FeedbackWasSent = "Feedback wurde gesendet"
            [_of] = " von"
            Aborted = " Abgebrochen"
            AccountNotFoundInAD = " Das Konto wurde im Active Directory nicht gefunden"
            AllMails = " Alle E-Mails in einem Ordner"
            AppVersionUserCount = " Sie haben die maximale Anzahl der Benutzer-Lizenzen erreicht. Sie benötigen ausreichend Lizenzen."
            ArchivingInProgress = " Archivierung läuft derzeit. Möchten Sie dies abbrechen?"
            calculate = " berechne"
            Cancelled = " Abbruch"
            completed = " fertiggestellt"
            DataBaseNotFound = " Datenbank nicht gefunden!"
            Deleted = " Gelöscht"
            DeleteLastDate = " Sie sind dabei das Zuletzt-Archviert-Datum aller Benutzer zu löschen. Vorgang fortsetzen?"
            DeleteLastDateUser = " Sei sind dabei das Zuletzt-Archviert-Datum für diesen Benutzer zu löschen. Vorgang fortsetzen?"
            DeleteSelectedUser = " Ausgewählten Benutzer löschen?"
            DemoVersionUserCount = " In der Demo Version sind nur 2 Benutzer erlaubt. Keine weiteren Einschränkungen."
            DirectoryNotFound = " Verzeichnis nicht gefunden:"
            Done = " Vorgang ausgeführt"
            DownloadAborted = " Download abgebrochen"
            DownloadErrorOccured = " Es ist ein Fehler aufgetreten. Mögliche Ursachen:"
            DownloadFileNotExist = " 1) Datei existiert nicht. (Prüfen Sie ob es ein Versionsupdate gibt!)"
            Downloading = " Download:"
            DownloadServerError = " 2) Remote-Server Fehler"
            Downloadspeed = " Download-Geschwindigkeit:"
            DownloadSuccesfull = " Download erfolgreich"
            Duration = " Dauer"
            EndTime = " EndZeit"
            ErrorInfo = " Fehler"
            ErrorInitZip = " Init des ZIP-Modul fehlgeschlagen!"
            Errors = " Fehler"
            FailedtodeleteOIfolder = " Failed to delete OI folder"
            File = " Datei:"
            FileNotFound = " Datei nicht gefunden:"
            Filesize = " Dateigröße:"
            Foldernotselected = " Kein Ordner ausgewählt"
            Info = " Information"
            InitMainWindow = " Initialisiere Haupt-Form"
            InvalidUrl = " Keine gültige URL für den Download"
            Load = " Lade"
            LocalVersion = " Lokale Version:"
            Loginfailedheader = " Login fehlgeschlagen"
            ' Carries the same three placeholders as the English default, so callers that fill
            ' {0}, {1} and {2} in one order get a complete text in either language.
            MailRestored = "Mail {0} in Mailbox {1} wiederhergestellt. Ordner: {2}."
            MailDeleted = "Mail(s) gelöscht."
            MailRestoreFalied = "Fehler bei der Wiederherstellung von E-Mail {0} in Mailbox {1}. Ordner: {2}"
            mailsfound = " Elemente gefunden..."
            MsgError = " Fehler"
            MsgInformation = " Information"
            MsgQuestion = " Frage"
            NewPathisEmpty = " Der neue Pfad ist leer"
            NoADConnection = " Keine Active Directory Verbindung."
            NotAZipFile = " Ungültige Zip-Datei:"
            NotFound = " nicht gefunden."
            Objects = " Elemente"
            Path = " Pfad:"
            PleaseSelectUser = " Bitte wählen Sie einen Benutzer"
            PleaseWait = " Bitte warten..."
            Processcomplete = " Vorgang ausgeführt"
            Processingsearchresult = " Verarbeite Such-Ergebnis"
            Processingstorage = " Verarbeite Datenspeicher"
            Question = " Frage"
            questionDelete = " Löschen?"
            ReadStructure = " Lese/Analysiere..."
            Registered = " Registiert für: {0}"
            RestoreComplete = " Wiederherstellung ausgeführt"
            SaveAsMSG = " EML als MSG Datei speichern?"
            Saved = " Gespeichert"
            Savedsearches = " Gespeicherte Suchanfragen"
            Saveto = " Speichern:"
            SearchMessages = " Suche Elemente"
            Searchresult = " Suchergebnis"
            selectstorageandfolderfirst = " Bitte wählen Sie zunächst ein Archiv und einen Ordner"
            SendSuccesfull = " Erfolgreich gesendet. Prüfen Sie Ihr Postfach"
            StartTime = " StartZeit"
            Storagenotselected = " Kein Archiv ausgewählt"
            StoragePathInsert = " Der angegebene Pfad ist leer oder existiert nicht"
            Storages = " Archive"
            TestFailed = " Test fehlgeschlagen."
            TestSuccessfull = " Test erfolgreich."
            Today = " Heute"
            UpdateAfterRestart = " Ihre Software wird nach dem nächsten Start aktualisiert."
            UsernameOrPassWrong = " Falscher Benutzername oder Passwort."
            VersionisUpToDate = " Diese Version ist bereits aktuell."
            ' These three texts are set only in this branch; the file branch leaves them in
            ' English.
            msgLanguageFileNotExist = "Sprachdatei nicht gefunden! "
            couldNotLogonToMailbox = "Anmeldung an Mailbox {0} fehlgeschlagen"
            msgUsernameIsEmpty = "Benutzername ist Leer"

            ViewModeAdmin = " Admin"
            ViewModeUser = " Benutzer"
            ViewModeViewOnly = " Gast"
            sLngObjectsIn = "{0} E-Mail(s) in: {1}"
            sLngFoundObjects = "{0} E-Mail(s) gefunden."
            sLngNoStorageSelectedError = "Fehler: Kein Archiv (Storage) ausgewählt."
            ' The doubled quotes put literal quotation marks around {0} in the resulting text.
            sLngMessageRestoredOK = "E-Mail ""{0}"" erfolgreich wiederhergestellt in <{1}>."
            sLngMessageRestoredError = "Fehler. E-Mail konnte nicht wiederhergestellt werden."
            sLngDraftFolderName = "Entwürfe"
            sLngActionSuccessful = "Aktion erfolgreich"
            sLngContactNotFound = "Login fehlgeschlagen. Benutzer nicht gefunden. Benutzer (Kontakte) synchronisiert und aktuell?"
            sLngErrorUponDownload = "Fehler beim Speichern der E-Mail. Bitte kontaktieren Sie den Service Desk / IT Support."
            SearchStopping = "Abbruch..."
            SearchFirstTimeError = "Fehler beim Suchen."

        End If
    End Sub
    Public Function ReturnLngString(ByVal key As LngString) As String
        Dim stmp As String = GetReturnLngString(key)
        If stmp = "@@empty" Then
            Return String.Empty
        Else
            Return stmp
        End If

    End Function
    ''' <summary>
    ''' Returns localized string for given key.<br/>
    ''' If key is not present in localization XML its English translation is returned instead.
    ''' </summary>
    ''' <returns>Localized string, or English string if localized version is not found</returns>
    Private Function GetReturnLngString(ByVal key As LngString) As String
        ' Returns the field's current value, so the result is whatever the constructor left there:
        ' the English initializer, the German literal, or GetLngValue's result from the base list.
        Select Case key
            Case LngString.InputRequired : Return InputRequired
            Case LngString.sSubject : Return sSubject
            Case LngString.sMessage : Return sMessage
            Case LngString.sSendFeedBack : Return sSendFeedBack
            Case LngString.FeedbackWasSent : Return FeedbackWasSent
            Case LngString.[_of] : Return [_of]
            Case LngString.Aborted : Return Aborted
            Case LngString.AccountNotFoundInAD : Return AccountNotFoundInAD
            Case LngString.AllMails : Return AllMails
            Case LngString.AppVersionUserCount : Return AppVersionUserCount
            Case LngString.ArchivingInProgress : Return ArchivingInProgress
            Case LngString.calculate : Return [calculate]
            Case LngString.Cancelled : Return Cancelled
            Case LngString.completed : Return completed
            Case LngString.DataBaseNotFound : Return DataBaseNotFound
            Case LngString.Deleted : Return Deleted
            Case LngString.DeleteLastDate : Return DeleteLastDate
            Case LngString.DeleteLastDateUser : Return DeleteLastDateUser
            Case LngString.DeleteSelectedUser : Return DeleteSelectedUser
            Case LngString.DemoVersionUserCount : Return DemoVersionUserCount
            Case LngString.DirectoryNotFound : Return DirectoryNotFound
            Case LngString.Done : Return Done
            Case LngString.DownloadAborted : Return DownloadAborted
            Case LngString.DownloadErrorOccured : Return DownloadErrorOccured
            Case LngString.DownloadFileNotExist : Return DownloadFileNotExist
            Case LngString.Downloading : Return Downloading
            Case LngString.DownloadServerError : Return DownloadServerError
            Case LngString.Downloadspeed : Return Downloadspeed
            Case LngString.DownloadSuccesfull : Return DownloadSuccesfull
            Case LngString.Duration : Return Duration
            Case LngString.EndTime : Return EndTime
            Case LngString.ErrorInfo : Return ErrorInfo
            Case LngString.ErrorInitZip : Return ErrorInitZip
            Case LngString.Errors : Return Errors
            Case LngString.FailedtodeleteOIfolder : Return FailedtodeleteOIfolder
            Case LngString.File : Return File
            Case LngString.FileNotFound : Return FileNotFound
            Case LngString.Filesize : Return Filesize
            Case LngString.Foldernotselected : Return Foldernotselected
            Case LngString.Info : Return Info
            Case LngString.InitMainWindow : Return InitMainWindow
            Case LngString.InvalidUrl : Return InvalidUrl
            Case LngString.Load : Return Load
            Case LngString.LocalVersion : Return LocalVersion
            Case LngString.Loginfailedheader : Return Loginfailedheader
            Case LngString.MailRestored : Return MailRestored
            Case LngString.MailDeleted : Return MailDeleted
            Case LngString.MailRestoreFalied : Return MailRestoreFalied
            Case LngString.mailsfound : Return [mailsfound]
            Case LngString.MsgError : Return MsgError
            Case LngString.MsgInformation : Return MsgInformation
            Case LngString.MsgQuestion : Return MsgQuestion
            Case LngString.NewPathisEmpty : Return NewPathisEmpty
            Case LngString.NoADConnection : Return NoADConnection
            Case LngString.NotAZipFile : Return NotAZipFile
            Case LngString.NotFound : Return [NotFound]
            Case LngString.Objects : Return Objects
            Case LngString.Path : Return Path
            Case LngString.PleaseSelectUser : Return PleaseSelectUser
            Case LngString.PleaseWait : Return PleaseWait
            Case LngString.Processcomplete : Return Processcomplete
            Case LngString.Processingsearchresult : Return Processingsearchresult
            Case LngString.Processingstorage : Return Processingstorage
            Case LngString.Question : Return Question
            Case LngString.questionDelete : Return questionDelete
            Case LngString.ReadStructure : Return ReadStructure
            Case LngString.Registered : Return Registered
            Case LngString.RestoreComplete : Return RestoreComplete
            Case LngString.SaveAsMSG : Return SaveAsMSG
            Case LngString.Saved : Return Saved
            Case LngString.Savedsearches : Return Savedsearches
            Case LngString.Saveto : Return Saveto
            Case LngString.SearchMessages : Return SearchMessages
            Case LngString.Searchresult : Return Searchresult
            Case LngString.selectstorageandfolderfirst : Return selectstorageandfolderfirst
            Case LngString.SendSuccesfull : Return SendSuccesfull
            Case LngString.StartTime : Return StartTime
            Case LngString.Storagenotselected : Return Storagenotselected
            Case LngString.StoragePathInsert : Return StoragePathInsert
            Case LngString.Storages : Return Storages
            Case LngString.TestFailed : Return TestFailed
            Case LngString.TestSuccessfull : Return TestSuccessfull
            Case LngString.Today : Return Today
            Case LngString.UpdateAfterRestart : Return UpdateAfterRestart
            Case LngString.UsernameOrPassWrong : Return UsernameOrPassWrong
            Case LngString.Version : Return Version
            Case LngString.VersionisUpToDate : Return VersionisUpToDate
            Case LngString.msgLanguageFileNotExist : Return msgLanguageFileNotExist
            Case LngString.couldNotLogonToMailbox : Return couldNotLogonToMailbox
            Case LngString.msgUsernameIsEmpty : Return msgUsernameIsEmpty
            Case LngString.ViewModeAdmin : Return ViewModeAdmin
            Case LngString.ViewModeUser : Return ViewModeUser
            Case LngString.ViewModeViewOnly : Return ViewModeViewOnly
            Case LngString.sLngObjectsIn : Return sLngObjectsIn
            Case LngString.sLngFoundObjects : Return sLngFoundObjects
            Case LngString.sLngNoStorageSelectedError : Return sLngNoStorageSelectedError
            Case LngString.sLngMessageRestoredOK : Return sLngMessageRestoredOK
            Case LngString.sLngMessageRestoredError : Return sLngMessageRestoredError
            Case LngString.sLngDraftFolderName : Return sLngDraftFolderName
            Case LngString.sLngActionSuccessful : Return sLngActionSuccessful
            Case LngString.sLngContactNotFound : Return sLngContactNotFound
            Case LngString.sLngErrorUponDownload : Return sLngErrorUponDownload
            Case LngString.SearchStopping : Return SearchStopping
            Case LngString.SearchFirstTimeError : Return SearchFirstTimeError
            ' Any LngString value without its own case, including an integer cast to the enum
            ' outside its declared members, returns this marker instead of throwing, and
            ' ReturnLngString passes it through unchanged.
            Case Else
                Return "-NOT-FOUND-"
        End Select

    End Function


    ''' <summary>
    ''' Members take values from 0 in declaration order, so [_of] is 0, Aborted is 1 and
    ''' NotVerifiedAtCloud is last. Inserting or reordering members changes the number behind each
    ''' name for any code that stores or casts them. The order here differs from the field order,
    ''' which does not matter, since GetReturnLngString matches by member.
    ''' </summary>
    Public Enum LngString
        [_of]
        Aborted
        AccountNotFoundInAD
        AllMails
        AppVersionUserCount
        ArchivingInProgress
        [calculate]
        Cancelled
        completed
        DataBaseNotFound
        Deleted
        DeleteLastDate
        DeleteLastDateUser
        DeleteSelectedUser
        DemoVersionUserCount
        DirectoryNotFound
        Done
        DownloadAborted
        DownloadErrorOccured
        DownloadFileNotExist
        Downloading
        DownloadServerError
        Downloadspeed
        DownloadSuccesfull
        Duration
        EndTime
        ErrorInfo
        ErrorInitZip
        Errors
        FailedtodeleteOIfolder
        File
        FileNotFound
        Filesize
        Foldernotselected
        Info
        InitMainWindow
        InvalidUrl
        Load
        LocalVersion
        Loginfailedheader
        MailRestored
        MailDeleted
        MailRestoreFalied
        [mailsfound]
        MsgError
        MsgInformation
        MsgQuestion
        NewPathisEmpty
        NoADConnection
        NotAZipFile
        [NotFound]
        Objects
        Path
        PleaseSelectUser
        PleaseWait
        Processcomplete
        Processingsearchresult
        Processingstorage
        Question
        questionDelete
        ReadStructure
        Registered
        RestoreComplete
        SaveAsMSG
        Saved
        Savedsearches
        Saveto
        SearchMessages
        Searchresult
        selectstorageandfolderfirst
        SendSuccesfull
        StartTime
        Storagenotselected
        StoragePathInsert
        Storages
        TestFailed
        TestSuccessfull
        Today
        UpdateAfterRestart
        UsernameOrPassWrong
        Version
        VersionisUpToDate
        msgLanguageFileNotExist
        couldNotLogonToMailbox
        msgUsernameIsEmpty
        ViewModeAdmin
        ViewModeUser
        ViewModeViewOnly
        sLngObjectsIn
        sLngFoundObjects
        sLngNoStorageSelectedError
        sLngMessageRestoredOK
        sLngMessageRestoredError
        sLngDraftFolderName
        sLngActionSuccessful
        sLngContactNotFound
        sLngErrorUponDownload
        InputRequired
        sSubject
        sMessage
        sSendFeedBack
        FeedbackWasSent
        SearchStopping
        SearchFirstTimeError
        NotVerifiedAtCloud

    End Enum

#Region "language-strings"
    ''' <summary>
    ''' Field initializers run before the constructor body, so these English values are in place
    ''' when the loader reads them as lookup keys. They remain the result for any branch that does
    ''' not replace them. ErrorInfo and MsgError both hold "Error", as do Question and MsgQuestion
    ''' with "Question", so each pair maps to a single entry in the base list.
    ''' </summary>
    Private InputRequired As String = "Input required"
    Private sSubject As String = "Subject"
    Private sMessage As String = "Message"
    Private sSendFeedBack As String = "Send feedback"
    Private FeedbackWasSent As String = "Feedback was sent"

    Private [_of] As String = "of"
    Private Aborted As String = "Aborted"
    Private AccountNotFoundInAD As String = "The Account was not found in Active Directory"
    Private AllMails As String = "All E-Mails in one Folder"
    Private AppVersionUserCount As String = "You reach the maximum count of Licence users! More Licenses required."
    Private ArchivingInProgress As String = "Archive still in process. You want to stop it?"
    Private calculate As String = "calculating"
    Private Cancelled As String = "Cancelled"
    Private completed As String = "completed"
    Private DataBaseNotFound As String = "Database not found!"
    Private Deleted As String = "Deleted"
    Private DeleteLastDate As String = "You are about to delete Last Date of all Users. Continue?"
    Private DeleteLastDateUser As String = "You are about to delete Last Date of this User. Continue?"
    Private DeleteSelectedUser As String = "Delete selected User?"
    Private DemoVersionUserCount As String = "In Demo Version are up to 2 Users allowed. No further restrictions."
    Private DirectoryNotFound As String = "Directory not found:"
    Private Done As String = "Operation performed"
    Private DownloadAborted As String = "Download aborted"
    Private DownloadErrorOccured As String = "An error occurred while downloading file. Possibe causes:"
    Private DownloadFileNotExist As String = "1) File doesn't exist"
    Private Downloading As String = "Downloading:"
    Private DownloadServerError As String = "2) Remote server error"
    Private Downloadspeed As String = "Download speed:"
    Private DownloadSuccesfull As String = "Successfully downloaded"
    Private Duration As String = "Duration"
    Private EndTime As String = "EndTime"
    Private ErrorInfo As String = "Error"
    Private ErrorInitZip As String = "Init of ZIP-Modul failed!"
    Private Errors As String = "Errors"
    Private FailedtodeleteOIfolder As String = "Failed to delete OI folder"
    Private File As String = "File:"
    Private FileNotFound As String = "File not found:"
    Private Filesize As String = "File size:"
    Private Foldernotselected As String = "Folder not selected"
    Private Info As String = "Information"
    Private InitMainWindow As String = "Initialising Main Window"
    Private InvalidUrl As String = "Please insert valid URL for download"
    Private Load As String = "Load"
    Private LocalVersion As String = "Local Version:"
    ''' <summary>
    ''' The leading tab is part of the text and therefore of the key built at load time, so the
    ''' file's &lt;Loginfailedheader&gt; entry is stored under a tab-prefixed key. MsgInformation,
    ''' Processcomplete and Processingstorage carry the same tab.
    ''' </summary>
    Private Loginfailedheader As String = vbTab & "Login failed"
    ''' <summary>
    ''' Takes three format arguments, in the same positions as MailRestoreFalied below.
    ''' </summary>
    Private MailRestored As String = "Mail {0} restored to mailbox <{1}> in folder {2}."
    Private MailDeleted As String = "Mail(s) deleted."
    Private MailRestoreFalied As String = "Failed to restore mail {0} mailbox <{1}> in folder {2}."
    Private mailsfound As String = "Elements found..."
    Private MsgError As String = "Error"
    Private MsgInformation As String = vbTab & "Information"
    Private MsgQuestion As String = "Question"
    Private NewPathisEmpty As String = "New Path is Empty"
    Private NoADConnection As String = "No connection to Active Directory."
    Private NotAZipFile As String = "Invalid Zip-File:"
    Private NotFound As String = "not found."
    Private Objects As String = "Elements"
    Private Path As String = "Path:"
    Private PleaseSelectUser As String = "Please select User"
    Private PleaseWait As String = "Please wait..."
    Private Processcomplete As String = vbTab & "Process complete"
    Private Processingsearchresult As String = "Processing search result"
    Private Processingstorage As String = vbTab & "Processing storage"
    Private Question As String = "Question"
    Private questionDelete As String = "Delete?"
    Private ReadStructure As String = "Read/Analyse..."
    Private Registered As String = "Registered for: {0}"
    Private RestoreComplete As String = "Restore Complete"
    Private SaveAsMSG As String = "Save EML as MSG File?"
    Private Saved As String = "Saved"
    Private Savedsearches As String = "Saved searches"
    Private Saveto As String = "Save to:"
    Private SearchMessages As String = "Searching for messages"
    Private Searchresult As String = "Search result"
    Private selectstorageandfolderfirst As String = "Please select storage and folder first"
    Private SendSuccesfull As String = "Send successfull. Check mailbox"
    Private StartTime As String = "StartTime"
    Private Storagenotselected As String = "Storage not selected"
    Private StoragePathInsert As String = "The Storage-Path is empth or does not exist"
    Private Storages As String = "Storages"
    Private TestFailed As String = "Test failed."
    Private TestSuccessfull As String = "Test successfully."
    Private Today As String = "Today"
    Private UpdateAfterRestart As String = "Your software will be updated after next start."
    Private UsernameOrPassWrong As String = "Wrong username or password."
    Private Version As String = "Version"
    Private VersionisUpToDate As String = "This version is already up to date."

    Private msgLanguageFileNotExist As String = "LanguageFile not exist!"
    Private couldNotLogonToMailbox As String = "Could not Logon at Mailbox {0}"
    Private msgUsernameIsEmpty As String = "Username is empty"
    Private ViewModeAdmin As String = "Admin"
    Private ViewModeUser As String = "User"
    Private ViewModeViewOnly As String = "Guest"

    Private sLngObjectsIn As String = "{0} email(s) in: {1}"
    Private sLngFoundObjects As String = "{0} email(s) found."
    Private sLngNoStorageSelectedError As String = "Error: No storage selected."
    Private sLngMessageRestoredOK As String = "Message ""{0}"" successfully restored in <{1}>."
    Private sLngMessageRestoredError As String = "Error restoring message. Please contact service desk."
    Private sLngDraftFolderName As String = "Drafts"
    Private sLngActionSuccessful As String = "Action successful"
    Private sLngContactNotFound As String = "Logon failed. User not found. Users (contacts) synched and up-to-date?"

    ''' <summary>"Error on downloading e-mail. Please contact your service desk."</summary>
    Private sLngErrorUponDownload As String = "Error on downloading e-mail. Please contact your service desk."

    Private SearchStopping As String = "Cancel..."
    Private SearchFirstTimeError As String = "Search error. Please try again."
    ''' <summary>
    ''' Public, unlike the other texts. The load-time reflection lookup searches non-public fields
    ''' only, so an element of this name never resolves to it, and the constructor assigns it in no
    ''' branch.
    ''' </summary>
    Public NotVerifiedAtCloud As String = "Not verified at GALVENO-Cloud-Portal."

#End Region
End Class
