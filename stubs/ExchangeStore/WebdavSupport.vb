' Stand-in for the Exchange server itself, addition for the WebDAV stand-in (Independentsoft.Webdav): properties
' written to a folder (PROPPATCH on a collection, e.g. DAV:getcontenttype), kept beside the folder's items in
'   <folder>/folder.xml    <folder><property name="{namespace}{name}">value</property>...</folder>
' (no item id is named "folder", so the items of the folder stay as they are).
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Namespace ExchangeStore

    Public Module WebdavSupport
        Public Const FolderFileName As String = "folder.xml"

        ''' <summary>The properties written to the folder, by full name ("DAV:getcontenttype").</summary>
        <Extension>
        Public Function GetFolderProperties(folder As StoreFolder) As Dictionary(Of String, String)
            Dim r As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim f = IO.Path.Combine(folder.FullPath, FolderFileName)
            If File.Exists(f) Then
                For Each e In XDocument.Load(f).Root.Elements("property")
                    r(CStr(e.Attribute("name"))) = e.Value
                Next
            End If
            Return r
        End Function

        ''' <summary>Sets a property of the folder; Nothing removes it.</summary>
        <Extension>
        Public Sub SetFolderProperty(folder As StoreFolder, name As String, value As String)
            Dim values = folder.GetFolderProperties()
            If value Is Nothing Then values.Remove(name) Else values(name) = value
            Dim x As New XElement("folder")
            For Each kv In values
                x.Add(New XElement("property", New XAttribute("name", kv.Key), kv.Value))
            Next
            Directory.CreateDirectory(folder.FullPath)
            x.Save(IO.Path.Combine(folder.FullPath, FolderFileName))
        End Sub
    End Module

End Namespace
