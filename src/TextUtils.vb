' Reduces email bodies to compact text for search indexing. GetOptimisedBodyForSearch parses HTML
' with HtmlAgilityPack, removes comments, script, style and meta nodes, decodes entities, and then
' reduces the text to sorted, distinct, lowercase words; its Exchange overload only picks which
' body text to feed in. BodyOptimize is a separate route that writes into a MessageInfo: it
' prefers the plain-text body, strips tags by regex, drops base64-looking lines, collapses
' whitespace and removes repeated words in first-seen order, logging lengths and timings to the
' console.
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports System.Net.Mail
Imports System.Web
Imports GALVENO.Archive.MessageReaders

Public Class TextUtils
    ''' <summary>
    ''' The constructor is private because the class holds only shared members and is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Sub DeleteComments(node As HtmlNode)
        ' The children are copied with ToList so that removing a comment does not disturb the
        ' loop, and every child that is not a comment is searched recursively, so nested comments
        ' are removed too.
        For Each n In node.ChildNodes.Cast(Of HtmlNode).ToList()
            If n.NodeType = HtmlNodeType.Comment Then
                node.RemoveChild(n)
            Else : DeleteComments(n)
            End If
        Next
    End Sub

    Public Shared Function GetOptimisedBodyForSearch(body As String) As String
        ' An empty input becomes a single space, and the empty-result check further down keeps the
        ' output at " " rather than an empty string.
        If (String.IsNullOrEmpty(body)) Then
            body = " "
        End If

        Try
            Dim bodyText As String
            Dim doc = New HtmlDocument()
            doc.LoadHtml(body)

            ' A document with no html or body element is treated as plain text, so its raw string,
            ' tags included, goes straight to word reduction.
            If (doc.DocumentNode.SelectNodes("//html") Is Nothing OrElse doc.DocumentNode.SelectNodes("//body") Is Nothing) Then
                bodyText = TextUtils.RemoveDoubledStringsNew(TextUtils.RemoveDoubledStringsNew(body))
            Else
                DeleteComments(doc.DocumentNode)

                Dim nodesToDelete = doc.DocumentNode.SelectNodes("//script|//style|//meta")

                If (Not nodesToDelete Is Nothing) Then
                    Dim nodes As List(Of HtmlNode) = nodesToDelete.Cast(Of HtmlNode)().ToList()

                    ' Each removal has its own try, so a failure on one node is swallowed and the
                    ' remaining nodes are still removed.
                    nodes.ForEach(Sub(node)
                                      Try
                                          'Set aside these nodes that we have filtered.
                                          node.ParentNode.RemoveChild(node)
                                      Catch ex As Exception
                                          'Just ignore and move on. Nothing to deal with.
                                      End Try
                                  End Sub)
                End If

                ' Entities are decoded only after the markup is gone, so "&lt;b&gt;" ends up as
                ' the word "<b>" rather than being read as a tag.
                bodyText = HttpUtility.HtmlDecode(doc.DocumentNode.InnerText)
                bodyText = RemoveDoubledStringsNew(RemoveDoubledStringsNew(bodyText))
            End If

            If (String.IsNullOrEmpty(bodyText)) Then
                bodyText = " "
            End If

            Return bodyText

        Catch ex As Exception
            ' The input is returned unchanged, or " " if it was empty, so a parse failure still
            ' yields indexable text.
            Log.Error(ex, "Failed to optimise body: {0}", body)
            Return body
        End Try
    End Function

    Public Shared Function GetOptimisedBodyForSearch(message As Independentsoft.Exchange.Message) As String
        ' TextBody is preferred, and the main Body is used only when the text body is missing or
        ' empty; when neither exists, "" ends up as " ".
        Dim body = If(message.TextBody IsNot Nothing, message.TextBody.Text, "")

        If (String.IsNullOrEmpty(body)) Then
            If message.Body Is Nothing Then Return GetOptimisedBodyForSearch(body)
            Dim bodyType = message.Body.Type
            ' were not deliting reference to avoid problems with estimation
            Return GetOptimisedBodyForSearch(message.Body.Text)
        End If

        Return GetOptimisedBodyForSearch(body)
    End Function

    ''' <summary>
    ''' For example, "Hello, world; hello World" splits into four words, lowercases to two distinct
    ''' ones, and returns "hello world" sorted.
    ''' </summary>
    Public Shared Function RemoveDoubledStringsNew(ByVal orginaltext As String) As String
        Try
            Dim sep As String = " "
            ' Only the full Environment.NewLine sequence acts as a separator, so a lone line feed
            ' stays inside a token.
            Dim words As String() = orginaltext.Split(New String() {" ", ",", ";", vbTab, Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Dim dictValues = words.[Select](Function(x) x.ToLower()).Distinct()

            Return String.Join(sep, dictValues.OrderBy(Function(x) x).ToArray()).Trim()

        Catch ex As Exception
            Return orginaltext
        End Try
    End Function

    ''' <summary>
    ''' The result is stored in info.Body and also returned; when message.Body is Nothing, info.Body
    ''' is returned untouched.
    ''' </summary>
    Public Shared Function BodyOptimize(info As MessageInfo, message As Independentsoft.Exchange.Message) As String
        If message.Body IsNot Nothing Then
            Try
                ' oldLen is reset before each stage so that every log line compares the length
                ' before and after that single stage.
                Dim oldLen As String = message.Body.Text.Length.ToString()
                Console.WriteLine(String.Format("*** NEW Message --- type: {1} - length: {0}", oldLen, message.Body.Type))

                If message.Body.Type = Independentsoft.Exchange.BodyType.Html Then
                    If message.TextBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(message.TextBody.Text) Then
                        info.Body = message.TextBody.Text
                        Console.WriteLine(String.Format("use message.TextBody -- length {0} ({1})", info.Body.Length.ToString(), oldLen))
                    Else
                        info.Body = message.Body.Text
                        info.Body = StripHTML(info.Body)
                        Console.WriteLine(String.Format("No message.TextBody -> strip html -- length {0} ({1})", info.Body.Length.ToString(), oldLen))
                    End If
                Else
                    info.Body = message.Body.Text
                    Console.WriteLine(String.Format("use regular body -- length {0} ({1})", info.Body.Length.ToString(), oldLen))
                End If

                Dim sw = Stopwatch.StartNew()
                oldLen = info.Body.Length.ToString()

                ' This removes lines of 76 to 80 base64-alphabet characters ending in CRLF, the
                ' usual MIME base64 line width, so that encoded content does not bloat the body.
                info.Body = New Regex("[A-Za-z0-9+/=]{76,80}\r\n", RegexOptions.IgnoreCase).Replace(info.Body, String.Empty)

                Dim elapsed_time = sw.Elapsed
                Console.WriteLine(String.Format("base64 removed ({2}) -- length {0} ({1})", info.Body.Length.ToString(), oldLen, elapsed_time))

                sw = Stopwatch.StartNew()
                oldLen = info.Body.Length.ToString()

                ' This must run after the base64 pass, because it turns CR/LF runs into spaces and
                ' that regex needs the CRLF. For example, "a\t\tb\r\n\r\nc" becomes "a  b c" and
                ' then "a b c".
                info.Body = stripEmptySpaces(info.Body)

                elapsed_time = sw.Elapsed
                Console.WriteLine(String.Format("spaces stripped ({2}) -- length {0} ({1})", info.Body.Length.ToString(), oldLen, elapsed_time))


                sw = Stopwatch.StartNew()
                oldLen = info.Body.Length.ToString()

                info.Body = RemoveDoubledStrings(info.Body)

                elapsed_time = sw.Elapsed

                Dim sBuff = String.Empty
                Console.WriteLine(String.Format("double strings removed ({3}) -- length {0} ({1}){2}", info.Body.Length.ToString(), oldLen, vbNewLine, elapsed_time))

            Catch ex As Exception
                ' Any failure discards the partial work and falls back to the raw body text.
                info.Body = message.Body.Text
            End Try
        End If

        Return info.Body
    End Function

    Private Shared Function StripHTML(source As String) As String

        Try

            ' A tag matches only when "<" is followed by a letter, digit, +, /, - or !, so text
            ' such as "a < b" survives; entities are left encoded.
            Return New Regex("<[A-Za-z0-9+/\-!][^>]*>", RegexOptions.IgnoreCase).Replace(source, String.Empty)

        Catch
            Return source

        End Try
    End Function

    Private Shared Function stripEmptySpaces(source As String) As String
        Try

            Return New Regex("[ ]{2,}", RegexOptions.IgnoreCase).Replace(New Regex("[\r\n]{1,}", RegexOptions.IgnoreCase).Replace(source.Replace(vbTab, " "), " "), " ")

        Catch
            Return source

        End Try
    End Function

    ''' <summary>
    ''' Unlike RemoveDoubledStringsNew, this keeps the original case and first-seen order, and it
    ''' leaves a trailing space: "a b a, B" gives "a b B ".
    ''' </summary>
    Private Shared Function RemoveDoubledStrings(ByVal orginaltext As String) As String


        Try
            Dim words As String() = orginaltext.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim dictValues = New Dictionary(Of String, Object)

            Dim sBuff = New System.Text.StringBuilder()
            For Each sVal As String In words

                If Not dictValues.ContainsKey(sVal) Then
                    dictValues.Add(sVal, True)
                    sBuff.Append(sVal + Convert.ToString(" "))
                End If
            Next

            Return sBuff.ToString()

        Catch
            Return orginaltext

        End Try
    End Function
End Class
