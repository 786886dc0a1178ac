' Stand-in for Microsoft.Exchange.Data.Common: the MIME header reader of Microsoft.Exchange.Data.Mime
' (over MimeKit) and the HTML-to-text converter of Microsoft.Exchange.Data.TextConverters (over
' HtmlAgilityPack). Only the members the project calls.
Imports System.Text

Namespace Microsoft.Exchange.Data.Mime

    ''' <summary>
    ''' Imitates an Exchange MIME header reader and HTML-to-text converter. MimeDocument maps its
    ''' flags and limits onto MimeKit parser options, and Load wraps each header in
    ''' RootPart.Headers, using AddressHeader for address fields. HtmlToText parses the page with
    ''' HtmlAgilityPack and walks its nodes, writing text with line breaks around blocks.
    ''' </summary>
    <Flags>
    Public Enum DecodingFlags
        None = 0
        ''' <summary>Undeclared 8-bit header text is read as Latin-1 rather than UTF-8.</summary>
        CanUseDefaultAsciiLatin1 = 1
    End Enum

    Public Class MimeLimits
        Public Shared ReadOnly Property Unlimited As New MimeLimits(Integer.MaxValue)

        Private Sub New(maxPartDepth As Integer)
            Me.MaxPartDepth = maxPartDepth
        End Sub

        Friend ReadOnly Property MaxPartDepth As Integer
    End Class

    Public Enum HeaderId
        Unknown
        From
        Sender
        ReplyTo
        [To]
        Cc
        Bcc
    End Enum

    Public Class Header
        Private ReadOnly _header As MimeKit.Header

        Friend Sub New(header As MimeKit.Header)
            _header = header
            Dim id As HeaderId
            If [Enum].TryParse(header.Id.ToString(), id) Then HeaderId = id
        End Sub

        Public ReadOnly Property HeaderId As HeaderId

        Public ReadOnly Property Name As String
            Get
                Return _header.Field
            End Get
        End Property

        ''' <summary>Writes the header as it stands in the document: "Name:" and its raw (folded) value.</summary>
        Public Sub WriteTo(stream As Stream)
            Dim field As Byte() = Encoding.ASCII.GetBytes(_header.Field & ":")
            stream.Write(field, 0, field.Length)
            stream.Write(_header.RawValue, 0, _header.RawValue.Length)
        End Sub
    End Class

    Public Class AddressHeader
        Inherits Header

        Friend Sub New(header As MimeKit.Header)
            MyBase.New(header)
        End Sub
    End Class

    Public Class MimePart
        Friend Sub New(headers As IEnumerable(Of Header))
            Me.Headers = headers.ToList()
        End Sub

        Public ReadOnly Property Headers As IList(Of Header)
    End Class

    ''' <summary>Reads the header block of a MIME document (here the transport headers of a .msg).</summary>
    Public Class MimeDocument
        Private ReadOnly _options As New MimeKit.ParserOptions()

        Public Sub New(flags As DecodingFlags, limits As MimeLimits)
            If (flags And DecodingFlags.CanUseDefaultAsciiLatin1) <> 0 Then _options.CharsetEncoding = Encoding.GetEncoding("iso-8859-1")
            _options.MaxMimeDepth = limits.MaxPartDepth
        End Sub

        Private _rootPart As MimePart

        Public ReadOnly Property RootPart As MimePart
            Get
                Return _rootPart
            End Get
        End Property

        Public Sub Load(stream As Stream)
            ' This stub reads only the header block, through MimeKit's HeaderList, so RootPart has
            ' no body or child parts. The Exchange MimeDocument parses the whole message.
            _rootPart = New MimePart(MimeKit.HeaderList.Load(_options, stream).Select(
                Function(h) If(h.Id = MimeKit.HeaderId.From OrElse h.Id = MimeKit.HeaderId.Sender OrElse h.Id = MimeKit.HeaderId.ReplyTo OrElse
                               h.Id = MimeKit.HeaderId.To OrElse h.Id = MimeKit.HeaderId.Cc OrElse h.Id = MimeKit.HeaderId.Bcc,
                               New AddressHeader(h), New Header(h))))
        End Sub
    End Class

End Namespace

Namespace Microsoft.Exchange.Data.TextConverters

    ''' <summary>HTML to plain text: the text of the document without scripts and styles, a line per block.</summary>
    Public Class HtmlToText
        Private Shared ReadOnly Blocks As New HashSet(Of String)({"p", "div", "br", "tr", "li", "table", "ul", "ol", "blockquote", "pre", "hr", "h1", "h2", "h3", "h4", "h5", "h6"})

        Public Sub Convert(reader As TextReader, writer As TextWriter)
            Dim document As New HtmlAgilityPack.HtmlDocument()
            document.LoadHtml(reader.ReadToEnd())
            Dim text As New StringBuilder()
            Append(document.DocumentNode, text)
            writer.Write(text.ToString().Trim())
        End Sub

        Private Shared Sub Append(node As HtmlAgilityPack.HtmlNode, text As StringBuilder)
            Select Case node.NodeType
                Case HtmlAgilityPack.HtmlNodeType.Text
                    Dim words As String = System.Text.RegularExpressions.Regex.Replace(HtmlAgilityPack.HtmlEntity.DeEntitize(node.InnerText), "\s+", " ")
                    If text.Length = 0 OrElse text(text.Length - 1) = ControlChars.Lf Then words = words.TrimStart()
                    text.Append(words)
                Case HtmlAgilityPack.HtmlNodeType.Element, HtmlAgilityPack.HtmlNodeType.Document
                    Dim name As String = node.Name.ToLowerInvariant()
                    If name = "script" OrElse name = "style" OrElse name = "head" OrElse name = "title" Then Return
                    Dim block As Boolean = Blocks.Contains(name)
                    If block Then NewLine(text)
                    For Each child In node.ChildNodes
                        Append(child, text)
                    Next
                    If block Then NewLine(text)
                    If name = "td" OrElse name = "th" Then text.Append(vbTab)
            End Select
        End Sub

        Private Shared Sub NewLine(text As StringBuilder)
            While text.Length > 0 AndAlso text(text.Length - 1) = " "c
                text.Length -= 1
            End While
            If text.Length > 0 AndAlso text(text.Length - 1) <> ControlChars.Lf Then text.Append(Environment.NewLine)
        End Sub
    End Class

End Namespace
