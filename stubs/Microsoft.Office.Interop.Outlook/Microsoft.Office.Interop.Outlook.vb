' Stand-in for Microsoft.Office.Interop.Outlook (Outlook's COM interop, see README.md): only the
' types and members OutlookMessageReader calls. There is no Outlook (and no COM) here and nothing
' in the program creates that reader, so starting Outlook throws NotSupportedException and the
' other types only hold plain data.
Imports System.Collections

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
        olFolderJunk = 23
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlSaveAsType
        olMSGUnicode = 9
    End Enum

    ''' <summary>
    ''' Outlook itself: creating it throws, as Outlook is not installed.
    ''' </summary>
    Public Class Application
        Public Sub New()
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Sub

        Public Function GetNamespace(type As String) As [NameSpace]
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Function
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property Folders As New Folders

        Public Sub Logon(profile As Object, password As Object, showDialog As Object, newSession As Object)
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Sub

        ''' <summary>
        ''' Empty here: the real NameSpace.Logoff ends the MAPI session that Logon started.
        ''' </summary>
        Public Sub Logoff()
        End Sub

        Public Function GetDefaultFolder(folderType As OlDefaultFolders) As Folder
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Function

        Public Function GetItemFromID(entryIdItem As String) As Object
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Function
    End Class

    Public Class Folder
        Public Property FolderPath As String
        Public ReadOnly Property Folders As New Folders
        Public ReadOnly Property Items As New Items
    End Class

    ''' <summary>
    ''' The subfolders of a folder; Outlook numbers them from 1.
    ''' </summary>
    Public Class Folders
        Implements IEnumerable

        Private ReadOnly _folders As New List(Of Folder)

        Default Public ReadOnly Property Item(index As Object) As Folder
            Get
                ' Only a number works here, counted from 1. Outlook's Folders also accepts a
                ' folder name, and CInt rejects a name with InvalidCastException.
                Return _folders(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _folders.GetEnumerator()
        End Function
    End Class

    Public Class Items
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Object)

        Public Function Restrict(filter As String) As Items
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class MailItem
        Public Property LastModificationTime As Date
        Public Property UnRead As Boolean
        Public Property EntryID As String
        Public Property ReceivedTime As Date
        Public Property MessageClass As String
        Public Property Subject As String

        ''' <summary>
        ''' Does nothing and ignores saveMode. Outlook closes the item's inspector and saves,
        ''' discards or prompts as saveMode says.
        ''' </summary>
        Public Sub Close(saveMode As OlInspectorClose)
        End Sub

        Public Sub SaveAs(path As String, type As Object)
            Throw New NotSupportedException("Outlook is not available on this machine.")
        End Sub
    End Class

End Namespace
