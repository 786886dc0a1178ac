' Stand-in for Independentsoft.Webdav (WebDAV .NET for Exchange): property names and values
' (PropertyName, Property, Properties.ItemProperty, Properties.MessageProperty, ContentClassType), with the
' Exchange 2000/2003 schema names the readers select, read and write.
Imports System.Globalization

Namespace Independentsoft.Webdav.Exchange

  ''' <summary>A WebDAV property name: local name plus namespace, e.g. "subject" in "urn:schemas:httpmail:".</summary>
  Public Class PropertyName
    Private ReadOnly _name As String
    Private ReadOnly _namespace As String

    Public Sub New(name As String, [namespace] As String)
      _name = name
      _namespace = [namespace]
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return _name
      End Get
    End Property

    Public ReadOnly Property [Namespace] As String
      Get
        Return _namespace
      End Get
    End Property

    ''' <summary>Namespace and name joined, as Exchange store SQL names a property.</summary>
    Friend ReadOnly Property FullName As String
      Get
        Return _namespace & _name
      End Get
    End Property
  End Class

  ''' <summary>A property with its value, as read by PROPFIND/SEARCH or written by PROPPATCH.</summary>
  Public Class [Property]
    Private ReadOnly _name As String
    Private ReadOnly _namespace As String

    Public Sub New(name As String, [namespace] As String)
      _name = name
      _namespace = [namespace]
    End Sub

    Public Sub New(name As String, [namespace] As String, value As String)
      Me.New(name, [namespace])
      Me.Value = value
    End Sub

    Public Sub New(name As PropertyName, value As String)
      Me.New(name.Name, name.Namespace, value)
    End Sub

    Public Sub New(name As PropertyName, value As Date)
      Me.New(name.Name, name.Namespace, PropertyValues.FormatDate(value))
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return _name
      End Get
    End Property

    Public ReadOnly Property [Namespace] As String
      Get
        Return _namespace
      End Get
    End Property

    Public Property Value As String
  End Class

  ''' <summary>The content classes of items, as DAV:contentclass holds them.</summary>
  Public NotInheritable Class ContentClassType
    Private Sub New()
    End Sub

    Public Const Message As String = "urn:content-classes:message"
    Public Const ReportMessage As String = "urn:content-classes:reportmessage"
    Public Const DSN As String = "urn:content-classes:dsn"
    Public Const MDN As String = "urn:content-classes:mdn"
    Public Const Note As String = "urn:content-classes:note"
  End Class

  ''' <summary>How far a PROPFIND reaches below the address.</summary>
  Public Enum Depth
    ''' <summary>
    ''' Only Zero is defined in this stub, though the WebDAV Depth header also takes 1 and infinity.
    ''' </summary>
    Zero
  End Enum

  ''' <summary>How values travel as text: dates in UTC ISO 8601, flags as 1 and 0.</summary>
  Friend NotInheritable Class PropertyValues
    Private Sub New()
    End Sub

    Friend Shared Function FormatDate(value As Date) As String
      Dim utc As Date = If(value.Kind = DateTimeKind.Utc, value, value.ToUniversalTime())
      Return utc.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function FormatDate(value As DateTimeOffset) As String
      Return FormatDate(value.UtcDateTime)
    End Function

    Friend Shared Function FormatFlag(value As Boolean) As String
      Return If(value, "1", "0")
    End Function

    Friend Shared Function TryParseDate(text As String, ByRef value As Date) As Boolean
      Dim dto As DateTimeOffset
      If DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, dto) Then
        value = dto.UtcDateTime
        Return True
      End If
      Return False
    End Function
  End Class

End Namespace

Namespace Independentsoft.Webdav.Exchange.Properties

  ''' <summary>Names every item has (DAV: and httpmail: schema).</summary>
  Public NotInheritable Class ItemProperty
    Private Sub New()
    End Sub

    Public Shared ReadOnly HRef As New PropertyName("href", "DAV:")
    Public Shared ReadOnly ContentClass As New PropertyName("contentclass", "DAV:")
    Public Shared ReadOnly ContentType As New PropertyName("getcontenttype", "DAV:")
    Public Shared ReadOnly CreationDate As New PropertyName("creationdate", "DAV:")
    Public Shared ReadOnly LastModified As New PropertyName("getlastmodified", "DAV:")
    Public Shared ReadOnly IsFolder As New PropertyName("isfolder", "DAV:")
    Public Shared ReadOnly IsHidden As New PropertyName("ishidden", "DAV:")
    Public Shared ReadOnly Subject As New PropertyName("subject", "urn:schemas:httpmail:")
    Public Shared ReadOnly HtmlDescription As New PropertyName("htmldescription", "urn:schemas:httpmail:")
    Public Shared ReadOnly Body As New PropertyName("textdescription", "urn:schemas:httpmail:")
    Public Shared ReadOnly Read As New PropertyName("read", "urn:schemas:httpmail:")
  End Class

  ''' <summary>Names of message items (httpmail: and mailheader: schema).</summary>
  Public NotInheritable Class MessageProperty
    Private Sub New()
    End Sub

    Public Shared ReadOnly MessageID As New PropertyName("message-id", "urn:schemas:mailheader:")
    Public Shared ReadOnly Path As New PropertyName("path", "urn:schemas:mailheader:")
    Public Shared ReadOnly FromName As New PropertyName("fromname", "urn:schemas:httpmail:")
    Public Shared ReadOnly FromEmail As New PropertyName("fromemail", "urn:schemas:httpmail:")
    Public Shared ReadOnly DateReceived As New PropertyName("datereceived", "urn:schemas:httpmail:")
    Public Shared ReadOnly [Date] As New PropertyName("date", "urn:schemas:httpmail:")
    Public Shared ReadOnly DisplayTo As New PropertyName("displayto", "urn:schemas:httpmail:")
    Public Shared ReadOnly HasAttachment As New PropertyName("hasattachment", "urn:schemas:httpmail:")
    Public Shared ReadOnly [To] As New PropertyName("to", "urn:schemas:httpmail:")
    Public Shared ReadOnly Cc As New PropertyName("cc", "urn:schemas:httpmail:")
  End Class

End Namespace
