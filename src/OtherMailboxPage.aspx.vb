' Builds and handles the page where a user picks another person's mailbox archive to view instead
' of their own. On first load, Page_Load collects candidate mailboxes from four places: stored
' representative links, Exchange delegates, the selected user's delegate list, and the share
' settings of every other stored user. It merges them into one list keyed by mail and binds it to
' the grid. Later AJAX requests either switch the session-wide selected user to a listed mailbox
' or restore the saved original user. Both actions clear the cached user, storage and message
' state in gSettings and redirect to Default.aspx.
Imports System.Net
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ServiceModel
Imports Microsoft.Exchange
Imports EAGetMail
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.Configuration.ConfigurationManager
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Security.Principal
Imports GALVENO.Archive.DB
Imports Independentsoft.Exchange

Partial Public Class OtherMailboxPage
    Inherits BasePage

    ''' <summary>
    ''' Controls declared in the page markup; setLanguage, the grid binding and the AJAX handler
    ''' reach them through these fields.
    ''' </summary>
    Protected WithEvents lblOMInfo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents RadAjaxLoadingPanel1 As Global.Telerik.Web.UI.RadAjaxLoadingPanel
    Protected WithEvents RadSplitter1 As Global.Telerik.Web.UI.RadSplitter
    Protected WithEvents RadPane1 As Global.Telerik.Web.UI.RadPane
    Protected WithEvents RadToolBar1 As Global.Telerik.Web.UI.RadToolBar
    Protected WithEvents RadPane2 As Global.Telerik.Web.UI.RadPane
    Protected WithEvents RadContextMenu1 As Global.Telerik.Web.UI.RadContextMenu
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock


    ' ##################################################################################################################
    ' Verschieben der Mail
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Every later step reads mySelected_user.Mail, so a session without a selected user or
        ' without a mail is sent back to the start page, and the rest of the request ends there.
        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) Then Response.Redirect("Default.aspx", True)

        ' Captions are set on every request, postbacks included, before the grid is filled.
        setLanguage()

        If Not IsPostBack Then

            ' The grid is filled only on first load, and only while the viewer is not already
            ' looking at someone else's mailbox.
            Dim bFill As Boolean = True

            ' Wenn der User switchName ist...
            If gSettings.Save_mySelectedUser IsNot Nothing Then
                ' Save_mySelectedUser holds the user the session started with once
                ' ApplyOtherMailbox has switched. A different mail here means a foreign mailbox is
                ' in view, and the grid stays unfilled.
                If gSettings.mySelected_user.Mail <> gSettings.Save_mySelectedUser.Mail Then
                    ' nicht neu befüllen!
                    bFill = False
                End If
            End If

            If bFill Then

                ' Fill grid with users
                Dim _gDelegates As Boolean = modBase.ReadDelegateBL
                ' Each representative row links the current user to another stored user. The
                ' linked user's preferences record supplies the name and the address shown in the
                ' grid.
                Dim rOMUsers As List(Of DB.Master.UserRepresentativeData) = modBase.MasterDB.UserRepresentative.GetItemsByUserId(gSettings.CurrentUser.Id)
                ' Keyed by mail, so a mailbox found by several sources is listed once and the rows
                ' come out ordered by that key. Every source except the first loop checks
                ' ContainsKey before adding.
                Dim htOtherMailboxUsers As New SortedList(Of String, UserNameAndMail)

                For iRep As Integer = 0 To rOMUsers.Count - 1
                    Dim rUser As DB.Master.UserPreferencesData = modBase.MasterDB.UserPreferences.GetItem(rOMUsers(iRep).UserRepresentativeId)
                    If rUser IsNot Nothing Then
                        Dim u As New UserNameAndMail
                        u.Name = rUser.DisplayName
                        u.EMail = rUser.EmailAddress
                        If String.IsNullOrEmpty(u.EMail) Then
                            ' The "[name]|" prefix marks an entry without an address and keeps the
                            ' key non-empty. ApplyOtherMailbox branches on this prefix and looks the
                            ' account name after it up.
                            u.EMail = "[name]|" & rUser.sAMAccountName
                        End If
                        htOtherMailboxUsers.Add(u.EMail, u)
                    Else
                        ' A representative link whose target user record no longer resolves is
                        ' skipped and only traced.
                        TraceUtils.WriteLine("rUser is nothing: " & rOMUsers(iRep).UserRepresentativeId)
                    End If
                Next

                ' Exchange delegates of the selected mailbox are read only when the global
                ' preference allows it, because ReadDelegates opens a web service session.
                If modBase.MasterDB.Preferences.Instance.AllowDelegateOpenStore Then
                    Dim lDelegates As List(Of String) = ReadDelegates(gSettings.mySelected_user.Mail)
                    For iDel As Integer = 0 To lDelegates.Count - 1
                        Try
                            ' Blank addresses are skipped. A delegate is listed only if a stored
                            ' user has that address (Id other than -1) and that address is
                            ' non-empty and not already listed.
                            If Not String.IsNullOrEmpty(lDelegates(iDel)) Then
                                TraceUtils.WriteLine("delegate added with mail " & lDelegates(iDel))
                                Dim rDlg As New DB.Master.UserRepresentativeData
                                rDlg.Id = 0
                                rDlg.UserId = gSettings.CurrentUser.Id
                                Try
                                    Dim uRud As DB.Master.UserPreferencesData = modBase.MasterDB.UserPreferences.GetItemByEmail(lDelegates(iDel))
                                    If uRud IsNot Nothing AndAlso uRud.Id <> -1 Then
                                        rDlg.UserRepresentativeId = uRud.Id
                                        Dim u As New UserNameAndMail
                                        u.Name = uRud.DisplayName
                                        u.EMail = uRud.EmailAddress
                                        If htOtherMailboxUsers.ContainsKey(u.EMail) = False AndAlso Not String.IsNullOrEmpty(u.EMail) Then
                                            htOtherMailboxUsers.Add(u.EMail, u)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Catch ex As Exception
                            TraceUtils.WriteLine(lDelegates(iDel) & " User.delegateBL Ex: " & ex.Message)
                        End Try
                    Next
                End If


                If Not gSettings.mySelected_user.delegateBL Is Nothing Then
                    TraceUtils.WriteLine("DelegateBL Count: " & gSettings.mySelected_user.delegateBL.Count - 1)
                    ' When the directory is not connected, delegateBL strings are parsed by hand.
                    ' Each entry is handled in its own Try, so one malformed entry does not stop
                    ' the rest.
                    For i As Integer = 0 To gSettings.mySelected_user.delegateBL.Count - 1
                        Try
                            If Not modBase.ADConnected Then
                                Dim sName As String = String.Empty
                                Dim sEmail As String = String.Empty
                                Try
                                    Dim ssFullName As String = gSettings.mySelected_user.delegateBL(i)
                                    ' Splits "Display [mail]" at the first bracket. For "AB [x]",
                                    ' IndexOf("[") is 3, the name is Substring(0, 2) = "AB" with
                                    ' the space dropped, and the mail is "x]" cut at "]" to give
                                    ' "x". An entry without "[" leaves the mail empty and is not
                                    ' listed.
                                    If ssFullName.IndexOf("[") > -1 Then
                                        sName = ssFullName.Substring(0, ssFullName.IndexOf("[") - 1)
                                        sEmail = ssFullName.Substring(ssFullName.IndexOf("[") + 1)
                                        sEmail = sEmail.Substring(0, sEmail.IndexOf("]"))
                                    Else
                                        sEmail = String.Empty
                                    End If
                                    If Not String.IsNullOrEmpty(sEmail) Then
                                        ssFullName = sEmail
                                    End If

                                Catch ex As Exception
                                End Try

                                Dim u As New UserNameAndMail
                                u.Name = sName
                                u.EMail = sEmail

                                If Not String.IsNullOrEmpty(u.EMail) Then
                                    If htOtherMailboxUsers.ContainsKey(u.EMail) = False Then
                                        ' Parsed addresses are listed only if a stored user has
                                        ' them, so free text in delegateBL cannot add an unknown
                                        ' mailbox.
                                        If modBase.MasterDB.UserPreferences.GetItemByEmail(u.EMail) IsNot Nothing Then
                                            htOtherMailboxUsers.Add(u.EMail, u)
                                        End If
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            TraceUtils.WriteLine("DelegateBL entry " & i.ToString & " Ex: " & ex.Message)
                        End Try
                    Next
                End If

                Dim CurrentUser As DB.Master.UserPreferencesData = gSettings.CurrentUser

                TraceUtils.WriteLine("Search for user: " & startMod.strLoggedInUser)

                Dim cUserAD As User = Nothing

                ' Read OtherMailboxTarget-Users
                cUserAD = gSettings.mySelected_user
                Dim rUOM As New List(Of DB.Master.UserRepresentativeData)

                If CurrentUser IsNot Nothing Then


                    Dim clsr As New clsReplacement

                    ' Configured Users
                    For iuomT As Integer = 0 To modBase.MasterDB.UserPreferences.Count() - 1
                        ' Walks every stored user except the current one. A user is listed as soon
                        ' as any one of Share1, Share2 or Share3 matches, since each check can
                        ' only set bAdd to True.
                        Dim u As DB.Master.UserPreferencesData = modBase.MasterDB.UserPreferences.ElementAtOrDefault(iuomT)
                        If u IsNot Nothing AndAlso u.Id <> CurrentUser.Id Then

                            Dim bAdd As Boolean = False
                            ' check share
                            Dim s1 As String = String.Empty
                            If Not String.IsNullOrEmpty(u.Share1) Then
                                ' After variable replacement the rule is lower-cased, so the
                                ' "$grp=" test and the group-name match are case-insensitive.
                                s1 = clsr.ReplaceTxTVariable(cUserAD, u.Share1).ToLower
                                If s1.ToLower.StartsWith("$grp=") Then

                                    ' A "$grp=" rule names a group per mailbox owner: the text
                                    ' after the prefix plus the owner's account name. For
                                    ' "$grp=mbx_" and account "ab", the group is "mbx_ab", and it
                                    ' matches a MemberOf entry that starts with "cn=mbx_ab".
                                    Dim sGroupName As String = (s1.Substring(5) & u.sAMAccountName).ToLower

                                    TraceUtils.WriteLine("Share1 GroupToFind value: " & sGroupName)

                                    'check member of
                                    For iSM As Integer = 0 To cUserAD.MemberOf.Count - 1
                                        If cUserAD.MemberOf(iSM).ToLower.StartsWith("cn=" & sGroupName) Then
                                            bAdd = True
                                            Exit For
                                        End If
                                    Next

                                Else
                                    TraceUtils.WriteLine("Share1 value: " & s1)

                                    ' Share1 without the "$grp=" prefix, Share2 and Share3 are all
                                    ' decided by CheckIfUserInMemberOrOU with the replaced,
                                    ' lower-cased text.
                                    If modBase.CheckIfUserInMemberOrOU(cUserAD, s1) = True Then
                                        bAdd = True
                                    End If
                                End If

                            End If

                            Dim s2 As String = String.Empty
                            If Not String.IsNullOrEmpty(u.Share2) Then
                                s2 = clsr.ReplaceTxTVariable(cUserAD, u.Share2).ToLower
                                TraceUtils.WriteLine("Share2 value: " & s2)

                                If modBase.CheckIfUserInMemberOrOU(cUserAD, s2) = True Then
                                    bAdd = True
                                End If

                            End If

                            Dim s3 As String = String.Empty
                            If Not String.IsNullOrEmpty(u.Share3) Then
                                s3 = clsr.ReplaceTxTVariable(cUserAD, u.Share3).ToLower

                                TraceUtils.WriteLine("Share3 value: " & s3)

                                If modBase.CheckIfUserInMemberOrOU(cUserAD, s3) = True Then
                                    bAdd = True
                                End If
                            End If

                            If bAdd Then
                                Dim sUser As New UserNameAndMail
                                sUser.Name = modBase.MasterDB.UserPreferences.ElementAtOrDefault(iuomT).DisplayName
                                sUser.EMail = modBase.MasterDB.UserPreferences.ElementAtOrDefault(iuomT).EmailAddress
                                ' As with representatives, an owner without an address gets the
                                ' "[name]|" key, so the row still has a non-empty key and
                                ' ApplyOtherMailbox can resolve it by account name.
                                If String.IsNullOrEmpty(sUser.EMail) Then
                                    sUser.EMail = "[name]|" & modBase.MasterDB.UserPreferences.ElementAtOrDefault(iuomT).sAMAccountName
                                End If
                                If htOtherMailboxUsers.ContainsKey(sUser.EMail) = False AndAlso Not String.IsNullOrEmpty(sUser.EMail) Then
                                    htOtherMailboxUsers.Add(sUser.EMail, sUser)
                                End If
                            End If
                        End If
                    Next
                End If


                Dim dtGrid As New DataTable
                ' Column names are the field names the grid binds to. The email column carries the
                ' key value, including any "[name]|" form.
                dtGrid.Columns.AddRange(New DataColumn() {New DataColumn("Name"), New DataColumn("email_Adress")})

                For Each u As KeyValuePair(Of String, UserNameAndMail) In htOtherMailboxUsers
                    dtGrid.Rows.Add(u.Value.Name, u.Value.EMail)
                Next

                If dtGrid.Rows.Count > 0 Then
                    RadGrid1.DataSource = dtGrid
                    RadGrid1.DataBind()
                Else
                    ' With no candidates, one blank row is bound instead of an empty source.
                    dtGrid.Rows.Add(dtGrid.NewRow)
                    RadGrid1.DataSource = dtGrid
                    RadGrid1.DataBind()
                End If
            End If
        End If

        ' Moved here because of mode-switch
        RadContextMenu1.DataBind()

        If Not IsPostBack Then
            ' The first row is selected only on first load, so that SelectedEMailin_OM has a value
            ' before any AJAX request arrives.
            SelectFirstGridRow()
        End If

    End Sub

    ''' <summary>
    ''' Returns the primary SMTP addresses of the Exchange delegates of sMail. Every failure is
    ''' traced or swallowed, so callers get a list that is empty or partial rather than an
    ''' exception.
    ''' </summary>
    Private Function ReadDelegates(ByVal sMail As String) As List(Of String)

        Dim rList As New List(Of String)

        Try
            ' Create new webservice connector
            If gSettings.cWS Is Nothing Then gSettings.cWS = New clsWebService(gSettings.GlobalSettings.User, gSettings.GlobalSettings.Password, gSettings.GlobalSettings.Domain, False, modBase.DebugMode)
            If gSettings.cWS.InitSession2010(gSettings.GlobalSettings.EWSMail) = False Then
                Return rList
            End If

            ' The splash text follows the start-up language: English for "en…", German otherwise.
            If modXML.INI_StartUpLanguage.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
                startMod.ShowSplasher("Read Delegate - Please wait...", "")
            Else
                startMod.ShowSplasher("Lese Stellvertreter - Bitte warten...", "")
            End If

            TraceUtils.WriteLine($"Readdelegates: {Now.ToString}")
            TraceUtils.WriteLine("Line3")

            Try
                TraceUtils.WriteLine("Getdelegate:" & sMail)

                Dim dlg As New Independentsoft.Exchange.Mailbox(sMail)

                ' If the session left no service object, a second session is opened for the
                ' current user's own address before the delegate query.
                If gSettings.cWS.ewsService Is Nothing Then gSettings.cWS.InitSession2010(gSettings.CurrentUser.EmailAddress)

                ' The second argument is passed as True to GetDelegate. A null response or null
                ' user list is traced, and the result stays empty.
                Dim responce As Independentsoft.Exchange.DelegateResponse = gSettings.cWS.ewsService.GetDelegate(dlg, True)
                TraceUtils.WriteLine("Line4")
                If responce IsNot Nothing Then

                    TraceUtils.WriteLine("Line5")

                    Dim delegateUserResponce = responce.DelegateUserResponses

                    TraceUtils.WriteLine("Line6")

                    If delegateUserResponce IsNot Nothing Then

                        TraceUtils.WriteLine("delegateUserResponce Count: " & (delegateUserResponce.Count - 1).ToString)

                        For iDel As Integer = 0 To delegateUserResponce.Count - 1

                            Dim _DUser As Independentsoft.Exchange.DelegateUser = delegateUserResponce(iDel).DelegateUser
                            If _DUser IsNot Nothing Then

                                TraceUtils.WriteLine("Try to get user (" & iDel.ToString & "): " & _DUser.UserId.PrimarySmtpAddress)

                                TraceUtils.WriteLine("User / Level = " & _DUser.UserId.DisplayName & " [" & _DUser.UserId.PrimarySmtpAddress & "] / " & _DUser.InboxFolderPermissionLevel.ToString)

                                ' The inbox permission level is compared as an integer. Delegates
                                ' at level 4 or higher are traced and left out; only lower levels
                                ' are returned.
                                If CInt(_DUser.InboxFolderPermissionLevel) < 4 Then
                                    rList.Add(_DUser.UserId.PrimarySmtpAddress)
                                Else
                                    TraceUtils.WriteLine("User not added because Level >= " & _DUser.InboxFolderPermissionLevel.ToString)
                                End If

                                TraceUtils.WriteLine("User = " & _DUser.UserId.DisplayName)
                            Else
                                TraceUtils.WriteLine("_DUser = NOTHING")
                            End If
                        Next
                    Else
                        TraceUtils.WriteLine("delegateUserResponce is nothing")
                    End If
                Else
                    TraceUtils.WriteLine("responce is nothing")
                End If

            Catch ex_sre As Independentsoft.Exchange.ServiceRequestException
                TraceUtils.WriteLine("Error SRE: " & ex_sre.Message)

            Catch ex_we As WebException
                TraceUtils.WriteLine("Error WE: " & ex_we.Message)
            Catch ex_ge As Exception
                TraceUtils.WriteLine("Error: " & ex_ge.Message)
            End Try

            ' Splasher schließen
            Splasher.Close()

            TraceUtils.WriteLine($"ReadDelegates done: {Now.ToString}")

        Catch ex As Exception
        End Try

        Return rList
    End Function

    ''' <summary>
    ''' Marks the first data row as selected and stores its fourth cell's text as the preselected
    ''' mailbox. With no data rows, SelectedEMailin_OM is reset to an empty string.
    ''' </summary>
    Private Sub SelectFirstGridRow()
        Dim oFirstRow As Telerik.Web.UI.GridDataItem = RadGrid1.Items.OfType(Of Telerik.Web.UI.GridDataItem).FirstOrDefault
        Dim email_address As String = String.Empty
        If Not oFirstRow Is Nothing Then
            oFirstRow.Selected = True
            email_address = oFirstRow.Cells(3).Text
        End If
        gSettings.SelectedEMailin_OM = email_address
    End Sub


    ''' <summary>
    ''' English captions are set first as the default. "de" languages get fixed German captions, and
    ''' any other language reads captions from FormLanguageList by key.
    ''' </summary>
    Protected Sub setLanguage()

        RadGrid1.Columns(0).HeaderText = "Name"
        RadGrid1.Columns(1).HeaderText = "Email Adress"

        RadToolBar1.FindButtonByCommandName("applyom").Text = "Apply"
        RadToolBar1.FindButtonByCommandName("cancelom").Text = "Cancel"
        lblOMInfo.Text = "Select shared or fullaccess mailbox-archieve from other users."

        'Translations
        If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
            If gSettings.UserLanguage.ToLower.StartsWith("de") Then
                RadGrid1.Columns(0).HeaderText = "Name"
                RadGrid1.Columns(1).HeaderText = "E-Mail Adresse"

                RadToolBar1.FindButtonByCommandName("applyom").Text = "Übernehmen"
                RadToolBar1.FindButtonByCommandName("cancelom").Text = "Abbrechen"
                lblOMInfo.Text = "Wählen Sie hier aus geteilten bzw. Vollzugriff-Archiven von anderen Benutzern."
            Else
                'CUSTOM
                RadGrid1.Columns(0).HeaderText = modBase.GetLngValue(modBase.FormLanguageList, "lblName")
                RadGrid1.Columns(1).HeaderText = modBase.GetLngValue(modBase.FormLanguageList, "lbltxtEmail")

                RadToolBar1.FindButtonByCommandName("applyom").Text = modBase.GetLngValue(modBase.FormLanguageList, "lblbtnAccept")
                RadToolBar1.FindButtonByCommandName("cancelom").Text = modBase.GetLngValue(modBase.FormLanguageList, "lblCancel")
                lblOMInfo.Text = modBase.GetLngValue(modBase.FormLanguageList, "lblSelectShared")

            End If
        End If


    End Sub

    ''' <summary>
    ''' The client sends one JSON-like string holding the mail and a row count. "0" applies the
    ''' chosen mailbox, "1" cancels, and anything else, or an argument without a comma, is ignored.
    ''' </summary>
    Protected Sub RadAjaxManager1_AjaxRequest(sender As Object, e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest

        If Not String.IsNullOrEmpty(e.Argument) Then

            ' The whole argument is lower-cased, so the mail arrives lower-case. IsListedMailbox
            ' compares without regard to case, so a listed mailbox still matches.
            Dim arEmail_Rowcount As String = e.Argument.ToLower
            If arEmail_Rowcount.Contains(",") Then

                ' e.Argument = {"email_address":"<mail address>","rowcount":"4"}
                Dim iLastComma As Integer = arEmail_Rowcount.LastIndexOf(","c)
                ' Splitting at the last comma keeps any comma inside the mail part in the first
                ' half.
                Dim Email_Rowcount_arr As String() = {arEmail_Rowcount.Substring(0, iLastComma), arEmail_Rowcount.Substring(iLastComma + 1)}

                ' Each half is split on colons and its second piece is taken as the value. Quotes
                ' are then stripped from the mail, and the closing brace is stripped from the row
                ' count.
                Dim Email_arr As String() = Email_Rowcount_arr(0).Split(New [Char]() {":"c})
                Dim Rowcount_arr As String() = Email_Rowcount_arr(1).Split(New [Char]() {":"c})

                Dim Email As String = Email_arr(1).Replace("""", "")
                Dim Rowcount As String = Rowcount_arr(1).Replace("}", "").ToLower
                Select Case Rowcount
                    Case "0" ' Apply

                        ' Only a mailbox that appears in the grid can be applied, so a crafted
                        ' argument cannot switch to a mailbox this user was not offered.
                        If Not IsListedMailbox(Email) Then Exit Sub

                        gSettings.SelectedEMailin_OM = Email
                        ApplyOtherMailbox(gSettings.SelectedEMailin_OM)

                    Case "1" ' Cancel
                        CancelOtherMailbox()
                    Case Else
                        ' do nothing...
                        Exit Sub
                End Select

            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares sMail with the email cell of each grid data row, trimmed and ignoring case. The
    ''' cell text is HTML-decoded first because the grid renders encoded text. An empty sMail is
    ''' never listed.
    ''' </summary>
    Private Function IsListedMailbox(ByVal sMail As String) As Boolean
        If String.IsNullOrEmpty(sMail) Then Return False
        For Each oItem As Telerik.Web.UI.GridDataItem In RadGrid1.Items.OfType(Of Telerik.Web.UI.GridDataItem)()
            Dim sListed As String = HttpUtility.HtmlDecode(oItem.Cells(3).Text)
            If Not String.IsNullOrEmpty(sListed) AndAlso String.Equals(sListed.Trim, sMail.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Restores the user saved at the first switch, if any, and returns to the start page.
    ''' </summary>
    Private Sub CancelOtherMailbox()
        If gSettings.Save_mySelectedUser IsNot Nothing Then
            gSettings.mySelected_user = gSettings.Save_mySelectedUser
        End If
        ' The viewer reads the record, storages and mails of the mailbox now in view afresh.
        gSettings.CurrentUser = Nothing
        gSettings.CurrentStorage = Nothing
        gSettings.MyMessages = Nothing
        ' Redirect with True ends the request, so nothing after this call runs.
        Response.Redirect("Default.aspx", True)
    End Sub

    ''' <summary>
    ''' Switches the session's selected user to the mailbox in sMailBox. The value is either a mail
    ''' address or "[name]|" plus an account name, and it is resolved both in the stored preferences
    ''' and, for mail addresses, in the address list. On any failure before the redirect, the
    ''' previous selection is restored and an alert is shown.
    ''' </summary>
    Private Sub ApplyOtherMailbox(ByVal sMailBox As String)
        ' Besides an empty string, the literal text "null" is treated as no selection.
        If Not sMailBox = "null" Then
            If Not String.IsNullOrEmpty(sMailBox) Then

                Dim uDB As DB.Master.UserPreferencesData = Nothing

                ' The "[name]|" prefix means the row had no address, so the stored user is found
                ' by the account name after the prefix instead of by mail.
                If sMailBox.StartsWith("[name]|") Then
                    uDB = modBase.MasterDB.UserPreferences.GetItemBySAMAccountName(sMailBox.Replace("[name]|", ""))
                Else
                    uDB = modBase.MasterDB.UserPreferences.GetItemByEmail(sMailBox)
                End If

                Dim u As User = Nothing

                ' Get User from GAL
                Try
                    If sMailBox.StartsWith("[name]|") Then
                        u = New User(sMailBox.Replace("[name]|", ""))
                    Else
                        ' A mail value is looked up in the address list through the shared web
                        ' service connector.
                        u = gSettings.cWS.GetGALUserBysAMAccountName(sMailBox)
                    End If
                Catch ex As Exception
                    ' If the address-list lookup throws, a User is built from the stored record
                    ' when one exists. Without a record the switch is abandoned with the error
                    ' shown.
                    If uDB IsNot Nothing Then
                        u = New User(uDB.sAMAccountName)
                        u.Mail = uDB.EmailAddress
                        u.ExchangeID = CStr(uDB.Id)
                    Else
                        RadAjaxManager1.Alert(ex.Message)
                        Exit Sub
                    End If
                End Try

                ' save user
                If Not u Is Nothing Then
                    ' The previous state is kept so that a failed switch can restore both the
                    ' selected and the saved user.
                    Dim uPrevSelected = gSettings.mySelected_user
                    Dim uPrevSaved = gSettings.Save_mySelectedUser
                    ' Only the first switch saves the original user. Switching again from one
                    ' foreign mailbox to another keeps the same saved user, so Cancel returns to
                    ' the user the session began with.
                    If gSettings.Save_mySelectedUser Is Nothing Then gSettings.Save_mySelectedUser = gSettings.mySelected_user

                    Try
                        gSettings.mySelected_user = u
                        If sMailBox.StartsWith("[name]|") Then
                            Dim cu As DB.Master.UserPreferencesData = modBase.MasterDB.UserPreferences.GetItemBySAMAccountName(sMailBox.Replace("[name]|", ""))
                            ' For an account-name entry, the mail is set to the "[name]|" value
                            ' itself, which is also how Page_Load later compares it against the
                            ' saved user.
                            gSettings.mySelected_user.ExchangeID = CStr(cu.Id)
                            gSettings.mySelected_user.Mail = sMailBox
                            gSettings.mySelected_user.DisplayName = cu.DisplayName
                        Else
                            ' ExchangeID is set from the stored user's Id. If no stored user has
                            ' the selected mail, this throws and the selection is rolled back.
                            gSettings.mySelected_user.ExchangeID = CStr(modBase.MasterDB.UserPreferences.GetItemByEmail(gSettings.mySelected_user.Mail).Id)
                        End If
                        ' The viewer reads the record, storages and mails of the mailbox now in view afresh.
                        gSettings.CurrentUser = Nothing
                        gSettings.CurrentStorage = Nothing
                        gSettings.MyMessages = Nothing
                        ' Redirect with True ends the request by raising ThreadAbortException. The
                        ' When filter lets that exception pass, so a successful switch is not
                        ' rolled back.
                        Response.Redirect("Default.aspx", True)
                    Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException
                        gSettings.mySelected_user = uPrevSelected
                        gSettings.Save_mySelectedUser = uPrevSaved
                        RadAjaxManager1.Alert(ex.Message)
                    End Try
                End If
            End If
        End If

    End Sub


End Class
