Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GALVENO.Archive.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft aller Ressourcenzuordnungen für diese
        '''  stark typisierte Ressourcenklasse, indem für alle Ressourcenzuordnungen die
        '''  CurrentUICulture-Eigenschaft des aktuellen Threads festgelegt wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property _error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _of() As String
            Get
                Return ResourceManager.GetString("_of", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Aborted() As String
            Get
                Return ResourceManager.GetString("Aborted", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AccountNotFoundInAD() As String
            Get
                Return ResourceManager.GetString("AccountNotFoundInAD", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AllMails() As String
            Get
                Return ResourceManager.GetString("AllMails", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property AppVersionUserCount() As String
            Get
                Return ResourceManager.GetString("AppVersionUserCount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property blankdb() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("blankdb", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property cabinet_open() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cabinet_open", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property calculate() As String
            Get
                Return ResourceManager.GetString("calculate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property check() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("check", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ci_anim_rotate50() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ci_anim_rotate50", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cloud() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cloud", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property completed() As String
            Get
                Return ResourceManager.GetString("completed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property compress_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("compress_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_add() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_add", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_delete", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_edit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_edit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_find() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_find", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_floppy_disk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_floppy_disk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_gear() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_gear", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_information() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_information", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_loaded() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_loaded", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_lock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_lock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_out() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_out", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_preferences() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_preferences", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property data_unloaded() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("data_unloaded", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DataBaseNotFound() As String
            Get
                Return ResourceManager.GetString("DataBaseNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Deleted() As String
            Get
                Return ResourceManager.GetString("Deleted", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DeleteLastDate() As String
            Get
                Return ResourceManager.GetString("DeleteLastDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DeleteLastDateUser() As String
            Get
                Return ResourceManager.GetString("DeleteLastDateUser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DeleteSelectedUser() As String
            Get
                Return ResourceManager.GetString("DeleteSelectedUser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DemoVersionUserCount() As String
            Get
                Return ResourceManager.GetString("DemoVersionUserCount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DirectoryNotFound() As String
            Get
                Return ResourceManager.GetString("DirectoryNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property document_attachment() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("document_attachment", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Done() As String
            Get
                Return ResourceManager.GetString("Done", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadAborted() As String
            Get
                Return ResourceManager.GetString("DownloadAborted", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadErrorOccured() As String
            Get
                Return ResourceManager.GetString("DownloadErrorOccured", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadFileNotExist() As String
            Get
                Return ResourceManager.GetString("DownloadFileNotExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Downloading() As String
            Get
                Return ResourceManager.GetString("Downloading", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadServerError() As String
            Get
                Return ResourceManager.GetString("DownloadServerError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Downloadspeed() As String
            Get
                Return ResourceManager.GetString("Downloadspeed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DownloadSuccesfull() As String
            Get
                Return ResourceManager.GetString("DownloadSuccesfull", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Duration() As String
            Get
                Return ResourceManager.GetString("Duration", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EndTime() As String
            Get
                Return ResourceManager.GetString("EndTime", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property environment_error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("environment_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property environment_information() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("environment_information", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property errorbig() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("errorbig", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorInfo() As String
            Get
                Return ResourceManager.GetString("ErrorInfo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorInitZip() As String
            Get
                Return ResourceManager.GetString("ErrorInitZip", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Errors() As String
            Get
                Return ResourceManager.GetString("Errors", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FailedtodeleteOIfolder() As String
            Get
                Return ResourceManager.GetString("FailedtodeleteOIfolder", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property File() As String
            Get
                Return ResourceManager.GetString("File", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FileNotFound() As String
            Get
                Return ResourceManager.GetString("FileNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Filesize() As String
            Get
                Return ResourceManager.GetString("Filesize", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property floppy_disk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("floppy_disk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folder_closed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder_closed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folder_document() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder_document", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property folders() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folders", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property history() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Info() As String
            Get
                Return ResourceManager.GetString("Info", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property information() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("information", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property InitMainWindow() As String
            Get
                Return ResourceManager.GetString("InitMainWindow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InvalidUrl() As String
            Get
                Return ResourceManager.GetString("InvalidUrl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property junkfolders() As String
            Get
                Return ResourceManager.GetString("junkfolders", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Load() As String
            Get
                Return ResourceManager.GetString("Load", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LocalVersion() As String
            Get
                Return ResourceManager.GetString("LocalVersion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Loginfailedheader() As String
            Get
                Return ResourceManager.GetString("Loginfailedheader", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mail_error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mail_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property mail_warning() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mail_warning", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MailReport() As String
            Get
                Return ResourceManager.GetString("MailReport", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailRestored() As String
            Get
                Return ResourceManager.GetString("MailRestored", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailRestoreFalied() As String
            Get
                Return ResourceManager.GetString("MailRestoreFalied", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property mailsfound() As String
            Get
                Return ResourceManager.GetString("mailsfound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MsgError() As String
            Get
                Return ResourceManager.GetString("MsgError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MsgInformation() As String
            Get
                Return ResourceManager.GetString("MsgInformation", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MsgQuestion() As String
            Get
                Return ResourceManager.GetString("MsgQuestion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property nav_left_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nav_left_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nav_right_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nav_right_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property NewPathisEmpty() As String
            Get
                Return ResourceManager.GetString("NewPathisEmpty", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NoADConnection() As String
            Get
                Return ResourceManager.GetString("NoADConnection", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NotAZipFile() As String
            Get
                Return ResourceManager.GetString("NotAZipFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NotFound() As String
            Get
                Return ResourceManager.GetString("NotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Objects() As String
            Get
                Return ResourceManager.GetString("Objects", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Path() As String
            Get
                Return ResourceManager.GetString("Path", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PleaseSelectUser() As String
            Get
                Return ResourceManager.GetString("PleaseSelectUser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PleaseWait() As String
            Get
                Return ResourceManager.GetString("PleaseWait", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property preferences() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preferences", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Processcomplete() As String
            Get
                Return ResourceManager.GetString("Processcomplete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Processingsearchresult() As String
            Get
                Return ResourceManager.GetString("Processingsearchresult", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Processingstorage() As String
            Get
                Return ResourceManager.GetString("Processingstorage", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Question() As String
            Get
                Return ResourceManager.GetString("Question", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property questionDelete() As String
            Get
                Return ResourceManager.GetString("questionDelete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property read() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("read", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ReadStructure() As String
            Get
                Return ResourceManager.GetString("ReadStructure", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Registered() As String
            Get
                Return ResourceManager.GetString("Registered", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RestoreComplete() As String
            Get
                Return ResourceManager.GetString("RestoreComplete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property safe() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("safe", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property safe_error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("safe_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property safe_ok() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("safe_ok", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Saved() As String
            Get
                Return ResourceManager.GetString("Saved", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Savedsearches() As String
            Get
                Return ResourceManager.GetString("Savedsearches", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Saveto() As String
            Get
                Return ResourceManager.GetString("Saveto", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SearchMessages() As String
            Get
                Return ResourceManager.GetString("SearchMessages", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Searchresult() As String
            Get
                Return ResourceManager.GetString("Searchresult", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SendSuccesfull() As String
            Get
                Return ResourceManager.GetString("SendSuccesfull", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property server_mail() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("server_mail", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property server_mail1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_mail1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StartTime() As String
            Get
                Return ResourceManager.GetString("StartTime", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property StoragePathInsert() As String
            Get
                Return ResourceManager.GetString("StoragePathInsert", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Storages() As String
            Get
                Return ResourceManager.GetString("Storages", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property successbig() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("successbig", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TestFailed() As String
            Get
                Return ResourceManager.GetString("TestFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TestSuccessfull() As String
            Get
                Return ResourceManager.GetString("TestSuccessfull", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Today() As String
            Get
                Return ResourceManager.GetString("Today", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property toolbox() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("toolbox", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UpdateAfterRestart() As String
            Get
                Return ResourceManager.GetString("UpdateAfterRestart", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property user_delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_delete", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_into() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_into", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_lock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_lock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_refresh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user1_add() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user1_add", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user1_preferences() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user1_preferences", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UserCorrupt() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UserCorrupt", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UsernameOrPassWrong() As String
            Get
                Return ResourceManager.GetString("UsernameOrPassWrong", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property users3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("users3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VersionisUpToDate() As String
            Get
                Return ResourceManager.GetString("VersionisUpToDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property view() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("view", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ViewModeAdmin() As String
            Get
                Return ResourceManager.GetString("ViewModeAdmin", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ViewModeUser() As String
            Get
                Return ResourceManager.GetString("ViewModeUser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ViewModeViewOnly() As String
            Get
                Return ResourceManager.GetString("ViewModeViewOnly", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property warning() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("warning", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property window_environment() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("window_environment", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
