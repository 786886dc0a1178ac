' Saves the application's startup options to an XML file and loads them back into shared module
' fields and gSettings.GlobalSettings. XMLWriter writes a UTF-16 document whose root holds one
' Option element per setting, and each element carries a single attribute named after that
' setting. XMLReader walks such a file node by node and assigns each recognised attribute to its
' field. Credential and some Exchange values pass through CryptString on write and EnCryptString
' on read, while flags and numbers are stored as their ToString text. When MasterDB is loaded,
' XMLWriter first copies the Exchange preferences into gSettings.GlobalSettings, so both methods
' share that object as their in-memory state.
Imports GALVENO.Archive.SecurityCI.CryptEncryptCI
Imports System.Xml

Module ModXML


    Public IniFile As String
    Public INI_DatabasePath As String = String.Empty
    Public INI_StartUpLanguage As String = String.Empty
    Public INI_SQLConnection As String = String.Empty
    Public INI_ADController As String = String.Empty
    Public INI_NoExchange As Boolean = False
    Public INI_NoActiveDirectory As Boolean = False
    Public INI_PathToServerExecutable As String = String.Empty
    Public INI_ImpersonateUser As String = String.Empty
    Public INI_ImpersonatePass As String = String.Empty
    Public INI_ImpersonateDomain As String = String.Empty
    ''' <summary>
    ''' The proxy fields from here through INI_ProxyDomain are neither written by XMLWriter nor read
    ''' by XMLReader, so their values are not carried through this file.
    ''' </summary>
    Public INI_UseProxy As Boolean = False
    Public INI_ProxyAdress As String = String.Empty
    Public INI_ProxyPort As String = String.Empty
    Public INI_ProxyUser As String = String.Empty
    Public INI_ProxyPass As String = String.Empty
    Public INI_ProxyDomain As String = String.Empty
    ''' <summary>
    ''' Holds the INIVersion text read from the file; XMLWriter ignores this field and always writes
    ''' the literal 3.
    ''' </summary>
    Public INI_INIVersion As String = String.Empty
    ''' <summary>
    ''' Starts True, but XMLReader sets it to False when the stored text is not a valid Boolean.
    ''' </summary>
    Public INI_UpdateCheckAuto As Boolean = True
    Public INI_Languageselection As String = String.Empty
    ''' <summary>
    ''' XMLReader fills this list from the DefineLanguage1..n attributes in document order by
    ''' appending to it, and XMLWriter writes it back with 1-based numbering.
    ''' </summary>
    Public INI_DefineLanguage As List(Of clsLanguage) = New List(Of clsLanguage)
    ''' <summary>
    ''' -1 is both the initial value and XMLReader's fallback when the stored text is not a valid
    ''' integer.
    ''' </summary>
    Public INI_FixExchangeVersion As Integer = -1




    Public INI_StoragePageSize As Integer = 1024
    ''' <summary>
    ''' Persisted by both methods; whenever XMLReader sees the attribute it also copies the value
    ''' into ModBase.UseTLS12.
    ''' </summary>
    Public INI_UseTLS12 As Boolean = False

    ''' <summary>
    ''' Overwrites IniFile with a fresh document. The order of the Option elements does not matter
    ''' to XMLReader, because it matches by attribute name rather than by position. Any exception is
    ''' logged through Log.Info and not rethrown, so the caller gets no signal that writing failed.
    ''' </summary>
    Public Sub XMLWriter(ByVal IniFile As String)
        Dim w As XmlTextWriter = Nothing
        Try
            ' The default UnicodeEncoding produces UTF-16 little-endian with a byte order mark,
            ' and the writer declares utf-16 in the XML declaration, so XMLReader decodes the file
            ' correctly.
            Dim uniEncoding As System.Text.UnicodeEncoding = New System.Text.UnicodeEncoding()
            w = New XmlTextWriter(IniFile, uniEncoding)
            w.Formatting = Formatting.Indented
            w.Indentation = 4
            w.WriteStartDocument()
            w.WriteStartElement("Optionen")

            w.WriteStartElement("Option")
            w.WriteAttributeString("DatabasePath", INI_DatabasePath)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("PathToServerExecutable", INI_PathToServerExecutable)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("UpdateCheckAuto", INI_UpdateCheckAuto.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("LanguageSelection", INI_Languageselection)
            w.WriteEndElement()

            ' Numbering starts at 1, so a list with two entries yields attributes DefineLanguage1
            ' and DefineLanguage2.
            For i As Integer = 0 To (INI_DefineLanguage.Count - 1)
                w.WriteStartElement("Option")
                ' The value joins both fields with a semicolon, for example Recognition de and
                ' Description Deutsch become de;Deutsch, and XMLReader splits the value on that
                ' semicolon.
                w.WriteAttributeString("DefineLanguage" & (i + 1), INI_DefineLanguage.Item(i).Recognition & ";" & INI_DefineLanguage.Item(i).Description)
                w.WriteEndElement()
            Next

            w.WriteStartElement("Option")
            w.WriteAttributeString("StartupLanguage", INI_StartUpLanguage)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("SQLConnection", INI_SQLConnection)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ADController", INI_ADController)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("FixExchangeVersion", INI_FixExchangeVersion.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("NoExchange", INI_NoExchange.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("NoActiveDirectory", INI_NoActiveDirectory.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            ' The three impersonation values are written only after CryptString; XMLReader applies
            ' EnCryptString to the same three attributes.
            w.WriteAttributeString("ImpersonateUser", CryptString(INI_ImpersonateUser))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ImpersonatePass", CryptString(INI_ImpersonatePass))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ImpersonateDomain", CryptString(INI_ImpersonateDomain))
            w.WriteEndElement()


            ' This block changes gSettings.GlobalSettings itself, so saving also updates the
            ' in-memory settings. Without a MasterDB, the Exchange attributes below are written
            ' from whatever gSettings.GlobalSettings already holds.
            If Not MasterDB Is Nothing Then
                gSettings.GlobalSettings.User = ModBase.MasterDB.Preferences.Instance.ExchangeUser
                gSettings.GlobalSettings.Password = ModBase.MasterDB.Preferences.Instance.ExchangePassword
                gSettings.GlobalSettings.Domain = ModBase.MasterDB.Preferences.Instance.ExchangeDomain
                ' ExchangeServer is copied here but never written to the file; XMLReader rebuilds
                ' it from EWSServerUrl instead.
                gSettings.GlobalSettings.ExchangeServer = ModBase.MasterDB.Preferences.Instance.ExchangeServer
                gSettings.GlobalSettings.ExchangeSrvVersion = ModBase.MasterDB.Preferences.Instance.ExchangeServerVersion
                gSettings.GlobalSettings.UseSSL2010 = ModBase.MasterDB.Preferences.Instance.UseSSL2010

                gSettings.GlobalSettings.EWSMail = ModBase.MasterDB.Preferences.Instance.EWSMail
                gSettings.GlobalSettings.EWSServerUrl = ModBase.MasterDB.Preferences.Instance.EWSServerUrl
                gSettings.GlobalSettings.EWSSettingsUrl = ModBase.MasterDB.Preferences.Instance.EWSSettingsUrl
            End If

            w.WriteStartElement("Option")
            ' The literal 3 is written regardless of INI_INIVersion.
            w.WriteAttributeString("INIVersion", "3")
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("ExchangeSrvVersion", gSettings.GlobalSettings.ExchangeSrvVersion)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("UseSSL2010", gSettings.GlobalSettings.UseSSL2010.ToString)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("User", CryptString(gSettings.GlobalSettings.User))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Password", CryptString(gSettings.GlobalSettings.Password))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("Domain", CryptString(gSettings.GlobalSettings.Domain))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("EWSMail", CryptString(gSettings.GlobalSettings.EWSMail))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("EWSServerUrl", CryptString(gSettings.GlobalSettings.EWSServerUrl))
            w.WriteEndElement()

            w.WriteStartElement("Option")
            ' Unlike EWSServerUrl, this URL is written as plain text, and XMLReader reads it back
            ' with Convert.ToString, so both sides handle it the same way.
            w.WriteAttributeString("EWSSettingsUrl", gSettings.GlobalSettings.EWSSettingsUrl)
            w.WriteEndElement()

            w.WriteStartElement("Option")
            w.WriteAttributeString("UseTLS12", INI_UseTLS12.ToString)
            w.WriteEndElement()


            ' Closes the root element. Setting w to Nothing after Close keeps the Finally block
            ' from closing the writer a second time on success.
            w.WriteEndElement()
            w.Close()
            w = Nothing
        Catch ex As Exception
            Log.Info("ERROR MBox XMLWriter: Ex: " & ex.ToString)
        Finally
            ' Reached only when an exception interrupted writing, so the file handle is still
            ' released; any error from this Close is ignored.
            If w IsNot Nothing Then
                Try : w.Close() : Catch : End Try
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Updates only the settings whose attributes appear in the file, so a missing attribute leaves
    ''' the current value untouched. Unlike XMLWriter, this method lets file and XML format errors
    ''' reach the caller, after the Finally block closes the reader.
    ''' </summary>
    Public Sub XMLReader(ByVal IniFile As String)
        Dim xtr As XmlReader
        Dim strElementName As String
        Dim strAttributeName As String
        Dim strAttributeValue As String

        ' Clearing XmlResolver stops the reader from fetching any external DTD or entity that the
        ' file references.
        xtr = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}

        Try
        While xtr.Read()
            Select Case xtr.NodeType
                Case XmlNodeType.Element
                    Console.WriteLine("Es folgt ein Element vom Typ " & xtr.Name)
                    ' The element name is saved here because MoveToNextAttribute moves the reader
                    ' onto attribute nodes, after which xtr.Name returns the attribute's name.
                    strElementName = xtr.Name
                    If xtr.AttributeCount > 0 Then
                        While (xtr.MoveToNextAttribute())
                            Console.WriteLine("Feldname: " & xtr.Name & " -> Feldwert: " & xtr.Value)
                            strAttributeName = xtr.Name
                            strAttributeValue = xtr.Value
                            ' Element names match without regard to case. Any other element that
                            ' has attributes raises a message box once per attribute, while the
                            ' root Optionen has no attributes and passes without one.
                            Select Case strElementName.ToLower()
                                Case "option"
                                    ' Each Case converts the text and falls back to a fixed
                                    ' default if conversion throws. If an attribute appears twice,
                                    ' the later value wins.
                                    Select Case strAttributeName
                                        Case "DatabasePath"
                                            Try
                                                INI_DatabasePath = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_DatabasePath = String.Empty : End Try
                                        Case "PathToServerExecutable"
                                            Try
                                                INI_PathToServerExecutable = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_PathToServerExecutable = String.Empty : End Try
                                        Case "UpdateCheckAuto"
                                            Try
                                                ' Convert.ToBoolean accepts True or False in any
                                                ' case, which matches Boolean.ToString output; other
                                                ' text such as 1 throws and selects the fallback.
                                                INI_UpdateCheckAuto = Convert.ToBoolean(strAttributeValue)
                                            Catch ex As Exception : INI_UpdateCheckAuto = False : End Try
                                        Case "LanguageSelection"
                                            Try
                                                INI_Languageselection = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_Languageselection = String.Empty : End Try
                                        Case "StartupLanguage"
                                            Try
                                                INI_StartUpLanguage = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_StartUpLanguage = "de" : End Try
                                            ' Normalises the startup language to a short code: an
                                            ' empty value or deutsch becomes de, english becomes
                                            ' en, and any other text such as fr is kept unchanged.
                                            If INI_StartUpLanguage = "" Then
                                                INI_StartUpLanguage = "de"
                                            ElseIf INI_StartUpLanguage = "deutsch" Then
                                                INI_StartUpLanguage = "de"
                                            ElseIf INI_StartUpLanguage = "english" Then
                                                INI_StartUpLanguage = "en"
                                            End If
                                        Case "SQLConnection"
                                            Try
                                                INI_SQLConnection = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_SQLConnection = String.Empty : End Try
                                        Case "ADController"
                                            Try
                                                INI_ADController = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_ADController = String.Empty : End Try
                                        Case "FixExchangeVersion"
                                            Try
                                                ' Text that is not a number, or a number outside the
                                                ' Int32 range, falls back to -1.
                                                INI_FixExchangeVersion = Convert.ToInt32(strAttributeValue)
                                            Catch ex As Exception : INI_FixExchangeVersion = -1 : End Try
                                        Case "NoExchange"
                                            Try
                                                INI_NoExchange = Convert.ToBoolean(strAttributeValue)
                                            Catch ex As Exception : INI_NoExchange = False : End Try
                                        Case "NoActiveDirectory"
                                            Try
                                                INI_NoActiveDirectory = Convert.ToBoolean(strAttributeValue)
                                            Catch ex As Exception : INI_NoActiveDirectory = False : End Try
                                        Case "ImpersonateUser"
                                            Try
                                                ' The EnCryptString result replaces the field; if
                                                ' the call throws, the field becomes empty.
                                                INI_ImpersonateUser = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : INI_ImpersonateUser = String.Empty : End Try
                                        Case "ImpersonatePass"
                                            Try
                                                INI_ImpersonatePass = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : INI_ImpersonatePass = String.Empty : End Try
                                        Case "ImpersonateDomain"
                                            Try
                                                INI_ImpersonateDomain = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : INI_ImpersonateDomain = String.Empty : End Try
                                        Case "INIVersion"
                                            Try
                                                INI_INIVersion = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : INI_INIVersion = "" : End Try

                                        ' From here on, the Exchange values go straight into
                                        ' gSettings.GlobalSettings rather than into module fields.
                                        Case "ExchangeSrvVersion"
                                            Try
                                                gSettings.GlobalSettings.ExchangeSrvVersion = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.ExchangeSrvVersion = "" : End Try
                                        Case "UseSSL2010"
                                            Try
                                                gSettings.GlobalSettings.UseSSL2010 = Convert.ToBoolean(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.UseSSL2010 = True : End Try
                                        Case "User"
                                            Try
                                                gSettings.GlobalSettings.User = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.User = "" : End Try
                                        Case "Password"
                                            Try
                                                gSettings.GlobalSettings.Password = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.Password = "admin" : End Try
                                        Case "Domain"
                                            Try
                                                gSettings.GlobalSettings.Domain = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.Domain = "" : End Try
                                        Case "EWSMail"
                                            Try
                                                gSettings.GlobalSettings.EWSMail = EnCryptString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.EWSMail = "" : End Try
                                        Case "EWSServerUrl"
                                            Try
                                                gSettings.GlobalSettings.EWSServerUrl = EnCryptString(strAttributeValue)
                                                ' ExchangeServer is derived here from the loaded
                                                ' EWSServerUrl. If EnCryptString throws, only
                                                ' EWSServerUrl is reset and ExchangeServer keeps its
                                                ' earlier value.
                                                gSettings.GlobalSettings.ExchangeServer = gSettings.GlobalSettings.EWSServerUrl
                                            Catch ex As Exception : gSettings.GlobalSettings.EWSServerUrl = "" : End Try
                                        Case "EWSSettingsUrl"
                                            Try
                                                gSettings.GlobalSettings.EWSSettingsUrl = Convert.ToString(strAttributeValue)
                                            Catch ex As Exception : gSettings.GlobalSettings.EWSSettingsUrl = "" : End Try
                                        Case "UseTLS12"
                                            Try
                                                INI_UseTLS12 = Convert.ToBoolean(strAttributeValue)
                                                ' Keeps ModBase.UseTLS12 in step with the loaded
                                                ' flag; a parse failure clears both.
                                                ModBase.UseTLS12 = INI_UseTLS12
                                            Catch ex As Exception : INI_UseTLS12 = False : ModBase.UseTLS12 = False : End Try


                                        Case Else
                                            ' The prefix test ignores case, so definelanguage2
                                            ' also matches.
                                            If strAttributeName.ToLower.StartsWith("DefineLanguage".ToLower) Then
                                                ' CInt runs outside the Try, so a suffix that is not
                                                ' a number, including an empty one, raises an
                                                ' exception that leaves XMLReader.
                                                Dim Nr = CInt(strAttributeName.Substring(Len("DefineLanguage")))
                                                Try
                                                    ' Only the first two parts are used, so
                                                    ' de;Deutsch;extra gives Recognition de and
                                                    ' Description Deutsch. A value without a semicolon
                                                    ' makes Value(1) throw, and that entry is skipped
                                                    ' silently.
                                                    Dim Value() = Split(Convert.ToString(strAttributeValue), ";")
                                                    Dim LN As New clsLanguage
                                                    LN.Recognition = Value(0)
                                                    LN.Description = Value(1)
                                                    INI_DefineLanguage.Add(LN)

                                                Catch ex As Exception
                                                End Try
                                            End If
                                    End Select

                                Case Else
                                    MsgBox("XML Undefined")
                            End Select
                        End While
                    End If
                ' Text and comment nodes are only echoed to the console; they carry no settings.
                Case XmlNodeType.Text
                    Console.WriteLine("Es folgt ein Text: " & xtr.Value)
                Case XmlNodeType.Comment
                    Console.WriteLine("Es folgt ein Kommentar: " & xtr.Value)
            End Select
        End While
        Finally
            xtr.Close()
        End Try
        xtr = Nothing
    End Sub
End Module
