''' <summary>
''' Declares the entry points of an external native zip library under sevZIP_ names, each bound to
''' its exported name by Alias. Declare statements with no charset marshal strings as ANSI. The
''' setters cover language, compression rate, root folder, temp path, which file attributes are
''' included and archive-bit reset; only SetTempPath returns a value, a Boolean. The archive
''' functions create, add to, delete from, count, inspect, check and extract zip files and return
''' Integer codes. Most of them take an overwrite mode and an hStatus handle. ZipFileInfoEx fills
''' its string buffer by reference, while CancelZip and ZipProgress take no arguments.
''' </summary>
Module modZIP30

    Declare Function sevZIP_Init Lib "sevZip30.dll" Alias "InitZip" (ByVal sInit As String) As Boolean
    ' sInit = Pub-Key#Pass-Key#Registration-Name
    Declare Sub sevZIP_SetLanguage Lib "sevZip30.dll" Alias "SetLanguage" (ByVal nLanguage As Integer)
    Declare Sub sevZIP_SetCompressionRate Lib "sevZip30.dll" Alias "SetCompressionRate" (ByVal nRate As Integer)
    Declare Sub sevZIP_SetRootDir Lib "sevZip30.dll" Alias "SaveFolderLocation" (ByVal sRootPath As String)
    Declare Function sevZIP_SetTempPath Lib "sevZip30.dll" Alias "SetTempPath" (ByVal sPath As String) As Boolean
    Declare Sub sevZIP_IncludeOnlyArchivFiles Lib "sevZip30.dll" Alias "IncludeOnlyArchivFiles" (ByVal ArchivFiles As Boolean)
    Declare Sub sevZIP_IncludeHiddenFiles Lib "sevZip30.dll" Alias "IncludeHiddenFiles" (ByVal HiddenFiles As Boolean)
    Declare Sub sevZIP_IncludeSystemFiles Lib "sevZip30.dll" Alias "IncludeSystemFiles" (ByVal SystemFiles As Boolean)
    Declare Sub sevZip_ResetArchivBit Lib "sevZip30.dll" Alias "ResetArchiveBit" (ByVal ResetArchivBitOnZip As Integer)
    Declare Function sevZIP_ZipFile Lib "sevZip30.dll" Alias "ZipFile" (ByVal sZipFile As String, ByVal sSourceFile As String, ByVal sPassword As String, ByVal nOverwrite As Integer, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_ZipAddFile Lib "sevZip30.dll" Alias "ZipAddFile" (ByVal sZipFile As String, ByVal sFilesToAdd As String, ByVal nOverwrite As Integer, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_ZipAddFileEx Lib "sevZip30.dll" Alias "ZipAddFileEx" (ByVal sZipFile As String, ByVal sFilesToAdd As String, ByVal sPassword As String, ByVal nOverwrite As Integer, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_ZipDeleteFile Lib "sevZip30.dll" Alias "ZipDeleteFile" (ByVal sZipFile As String, ByVal sFilesToDelete As String, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_ZipFolderEx Lib "sevZip30.dll" Alias "ZipFolderEx" (ByVal sZipFile As String, ByVal sSourcePath As String, ByVal sFileSpec As String, ByVal nSubFolder As Integer, ByVal sPassword As String, ByVal nOverwrite As Integer, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_ZipFileCount Lib "sevZip30.dll" Alias "ZipFileCount" (ByVal sZipFile As String) As Integer
    Declare Function sevZIP_ZipFileInfo Lib "sevZip30.dll" Alias "ZipFileInfo" (ByVal sZipFile As String, ByVal nIndex As Integer, ByVal hWnd As Integer) As Integer
    Declare Function sevZIP_ZipFileInfoEx Lib "sevZip30.dll" Alias "ZipFileInfoEx" (ByVal sZipFile As String, ByVal nIndex As Integer, ByRef sBuffer As String) As Integer
    Declare Function sevZIP_CheckZipFile Lib "sevZip30.dll" Alias "CheckZipFile" (ByVal sZipFile As String, ByVal sPassword As String) As Integer
    Declare Function sevZIP_UnzipEx Lib "sevZip30.dll" Alias "UnZipEx" (ByVal sZipFile As String, ByVal sDestPath As String, ByVal sFileSpec As String, ByVal nSubFolder As Integer, ByVal sPassword As String, ByVal nOverwriteState As Integer, ByVal hStatus As Integer) As Integer
    Declare Sub sevZIP_CancelZip Lib "sevZip30.dll" Alias "CancelZip" ()
    Declare Function sevZIP_ZipProgress Lib "sevZip30.dll" Alias "ZipProgress" () As Integer
    Declare Function sevZIP_ZipFolder Lib "sevZip30.dll" Alias "ZipFolder" (ByVal sZipFile As String, ByVal sSourcePath As String, ByVal sPassword As String, ByVal nOverwrite As Integer, ByVal hStatus As Integer) As Integer
    Declare Function sevZIP_UnZip Lib "sevZip30.dll" Alias "UnZip" (ByVal sZipFile As String, ByVal sDestPath As String, ByVal sPassword As String, ByVal nOverwriteState As Integer, ByVal hStatus As Integer) As Integer

End Module
