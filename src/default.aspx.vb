Imports Telerik.Web.UI.Upload
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.DB.Mailbox
Imports Telerik.Web.UI
Imports TelerikWeb = Telerik.Web
Imports System.Text.RegularExpressions

''' <summary>
''' Code-behind of the archive viewer page: a tree of the signed-in user's storages and their
''' folders, a grid of messages, and a detail pane for the selected message. The grid always binds
''' from gSettings.MyMessages, which folder selection, folder search and full-text search each
''' replace before calling RadGrid1.Rebind. Searches run through MailSearcher, whose SearchStarted,
''' MailsFound and SearchCompleted handlers set gSettings.SearchIsRunning, refresh MyMessages and
''' push batches as JSON to the progress context. Session state in gSettings (current user, storage,
''' folder, displayed ID, last search string) carries the view across postbacks.
''' </summary>
Public Class DefaultPage
    Inherits BasePage

    ' Starts False: the flag is shared by the whole application, so the first search after a start
    ' (whoever ran it) was cut after its first batch and answered with an error.
    Private Shared IsFirstSearch As Boolean = False
    ''' <summary>
    ''' Holds the text HighlightKeyword is working on. ReplaceKeyword runs as a MatchEvaluator and
    ''' receives only the Match, so it reads this field to look ahead in the whole source for the
    ''' next angle bracket. Each HighlightKeyword call overwrites it.
    ''' </summary>
    Dim _higlightSource As String


    ''' <summary>
    ''' Taken from the current request when the page is constructed; MailSearcher_MailsFound writes
    ''' each batch of results to its PrimaryValue as JSON.
    ''' </summary>
    Private _context As RadProgressContext = RadProgressContext.Current
    ''' <summary>
    ''' Runs on every request in a fixed order: users without a selected mailbox are sent to
    ''' logon.aspx, MasterDB is connected, the UI language is applied, and gSettings.CurrentUser is
    ''' aligned with the selected user. Only the first load builds the tree, restores or clears the
    ''' previous search results, binds the grid, shows the first message and applies the
    ''' reading-pane orientation stored in the cookie; postbacks rely on view state and the event
    ''' handlers.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' A user object whose Mail is empty counts as not signed in, the same as no user at all.
        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) Then
            Try
                ' Passing True ends the response. If the redirect throws, the Ajax manager's
                ' redirect is tried so that an Ajax request also reaches the logon page; failures
                ' of both are swallowed and the method goes on.
                Response.Redirect("logon.aspx", True)
            Catch ex As Exception
                Try
                    RadAjaxManager1.Redirect("logon.aspx")
                Catch ex1 As Exception
                End Try
            End Try
        End If

        ' The tree, the storage lookups and the user lookup below all read MasterDB, so it is
        ' connected before them.
        If MasterDB Is Nothing Then connectMasterDB()
        ' Called before the IsPostBack check, so toolbar, grid, menu and label texts are set on
        ' postbacks as well as on the first load.
        SetLanguage()

        Try
            ' Preferences are loaded only once per session, but the Id is overwritten with the
            ' ExchangeID on every request; storage lists are later fetched with CurrentUser.Id, so
            ' they follow the ExchangeID of the selected user.
            If gSettings.CurrentUser Is Nothing Then gSettings.CurrentUser = MasterDB.UserPreferences.GetItem(gSettings.mySelected_user.ExchangeID)
            gSettings.CurrentUser.Id = gSettings.mySelected_user.ExchangeID
        Catch ex As Exception
            ' Without a signed-in user both are Nothing: under Mono the code can still get here after the redirect above.
            Trace.Warn(String.Format("Error: default.aspx Page_Load -- Error assigning ExchangeID ({0}) to CurrentUser.Id ({1}) -- details: {2}", gSettings.mySelected_user?.ExchangeID, gSettings.CurrentUser?.Id, ex.Message))
        End Try

        If Not IsPostBack Then
            ' The tree must exist before the search-restore branch below, which re-checks storage
            ' nodes by their values.
            PopulateTree()


            'check if we are coming directly from a search by clicking 'back' on the IE browser
            If Not Request.UrlReferrer Is Nothing AndAlso Request.Url.AbsolutePath = Request.UrlReferrer.AbsolutePath Then
                ' The referrer has the same path as this page, e.g. after going back from a
                ' search; the results still held in gSettings.MyMessages are kept and their count
                ' is shown in the toolbar.
                Try
                    Dim msg As String = String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngFoundObjects), gSettings.MyMessages.Count)
                    ' We are coming directly from a search, let's reload the search results
                    setToolbarInformationLabel(msg, False)
                    ' Refills the search box so it shows the text that produced the kept results.
                    CType(RadToolBar1.FindItemByText("searchTextBoxButton").FindControl("RadTbSearchString"), TelerikWeb.UI.RadTextBox).Text = gSettings.LastSearchString
                    ' Written by FulltextSearch; each stored storage name is turned back into its
                    ' node value, "storagenode-" plus the name, and names with no matching node
                    ' are skipped.
                    If Session("SearchStorages") IsNot Nothing Then
                        Dim storages As List(Of String) = Session("SearchStorages")
                        For Each c In storages
                            Dim nd = RadTreeView1.FindNodeByValue("storagenode-" & c)
                            If nd IsNot Nothing Then
                                Dim ndCheck As RadTreeNode = nd
                                ndCheck.Checked = True
                            End If

                        Next
                    End If
                Catch ex As Exception
                    ' Any failure here is only traced; the grid is still bound below from whatever
                    ' MyMessages holds.
                    Trace.Warn("Page_Load search result error", ex.Message)
                End Try

            Else
                'We are not coming directly from a search, let get all mails an reset search query.
                gSettings.MyMessages = Nothing
            End If
            ' Rebind raises NeedDataSource, which reads gSettings.MyMessages; when it was just set
            ' to Nothing the grid is empty and shows NoMasterRecordsText.
            RadGrid1.Rebind()


            ' Selects the first row of the current page and fills the detail pane with its
            ' message.
            SelectFirstGridRow()

            Dim o As Orientation = Orientation.Horizontal

            ' The cookie value is written by the two switch buttons; when it is missing or does
            ' not parse as an Orientation name, the splitter keeps the orientation from the
            ' markup.
            If Orientation.TryParse(getCookieValue(Request, modBase.Cookies.Cookie_User, "ReadPaneAlign"), o) Then
                RadSplitter2.Orientation = o
            End If

        End If

    End Sub
    ''' <summary>
    ''' Sets English texts first and then overrides them: languages starting with "de" get built-in
    ''' German strings, and any other language not starting with "en" gets strings from
    ''' FormLanguageList via GetLngValue. For example "de-AT" takes the German branch, "fr-FR" the
    ''' lookup branch, and "en-GB" keeps English. Grid texts come from SetLanguageForGrid, which
    ''' runs first.
    ''' </summary>
    Private Sub SetLanguage()
        SetLanguageForGrid()

        'Telerik components

        ' Looked up by its command: the language changes its text, and the toolbar keeps the text
        ' of a postback in its view state.
        RadToolBar1.FindButtonByCommandName("selectStorage").Text = "Select storage"
        ' The label sits inside a toolbar template item found by its text "toolbarInfoSection1";
        ' setToolbarInformationLabel uses the same lookup.
        CType(RadToolBar1.FindItemByText("toolbarInfoSection1").FindControl("lblSearch"), Label).Text = "Search:"
        RadToolBar1.FindButtonByCommandName("showFilter").Text = "Filter"
        RadToolBar1.FindButtonByCommandName("selectAll").Text = "Select all"
        RadToolBar1.FindButtonByCommandName("selectNone").Text = "Select none"
        RadToolBar1.FindButtonByCommandName("selectInvert").Text = "Invert"
        ' Sets the placeholder shown in the empty search box.
        setToolbarSearchBoxEmptyMessage("Search in current/selected storage(s)")

        lblNoMailSelected.Text = "No email selected"

        RadGrid1.GroupPanel.Text = "To group by a column, drag its header and drop it here."
        RadGrid1.MasterTableView.NoMasterRecordsText = "No emails to display. Please select a folder."

        CType(RadContextMenu1, RadMenu).FindItemByValue("ctmopensave").Text = "Open / Save"
        CType(RadContextMenu1, RadMenu).FindItemByValue("ctmrestore").Text = "Restore"

        CType(TreeViewContextMenu, RadMenu).FindItemByValue("ShowFolderOverAllYears").Text = "Show this Folder over all years"
        'End Telerik

        If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
            If gSettings.UserLanguage.ToLower.StartsWith("de") Then

                ' The grid's filter menu items carry the filter function names as their text. Each
                ' known name is replaced by its German label, an item matching none of them keeps
                ' its text, and "Custom" maps to itself.
                For Each item As Telerik.Web.UI.RadMenuItem In RadGrid1.FilterMenu.Items
                    If item.Text = "NoFilter" Then
                        item.Text = "Kein Filter"
                    ElseIf item.Text = "Contains" Then
                        item.Text = "Enthält"
                    ElseIf item.Text = "DoesNotContain" Then
                        item.Text = "Enthält nicht"
                    ElseIf item.Text = "StartsWith" Then
                        item.Text = "Beginnt mit"
                    ElseIf item.Text = "EndsWith" Then
                        item.Text = "Endet mit"
                    ElseIf item.Text = "EqualTo" Then
                        item.Text = "Gleich"
                    ElseIf item.Text = "NotEqualTo" Then
                        item.Text = "Ungleich"
                    ElseIf item.Text = "GreaterThan" Then
                        item.Text = "Größer"
                    ElseIf item.Text = "LessThan" Then
                        item.Text = "Kleiner"
                    ElseIf item.Text = "GreaterThanOrEqualTo" Then
                        item.Text = "Größer oder gleich"
                    ElseIf item.Text = "LessThanOrEqualTo" Then
                        item.Text = "Kleiner oder gleich"
                    ElseIf item.Text = "Between" Then
                        item.Text = "Zwischen"
                    ElseIf item.Text = "NotBetween" Then
                        item.Text = "Nicht zwischen"
                    ElseIf item.Text = "IsEmpty" Then
                        item.Text = "Ist leer"
                    ElseIf item.Text = "NotIsEmpty" Then
                        item.Text = "Nicht leer"
                    ElseIf item.Text = "IsNull" Then
                        item.Text = "Ist null"
                    ElseIf item.Text = "NotIsNull" Then
                        item.Text = "Nicht null"
                    ElseIf item.Text = "Custom" Then
                        item.Text = "Custom"
                    End If
                Next

                'Telerik components

                RadToolBar1.FindButtonByCommandName("showFilter").Text = "Filter"
                ' Toolbar buttons are found by command name, so the lookups still work after their
                ' texts have been translated.
                RadToolBar1.FindButtonByCommandName("selectStorage").Text = "Speicher auswählen"
                RadToolBar1.FindButtonByCommandName("selectAll").Text = "Alle auswählen"
                RadToolBar1.FindButtonByCommandName("selectNone").Text = "Keine auswählen"
                RadToolBar1.FindButtonByCommandName("selectInvert").Text = "Auswahl invertieren"
                CType(RadToolBar1.FindItemByText("toolbarInfoSection1").FindControl("lblSearch"), Label).Text = "Suche:"
                setToolbarSearchBoxEmptyMessage("Suche in ausgewählten Archiv(en)")

                ' Columns are addressed by position 0 to 5 as ID, received, sender, recipient,
                ' subject and attachments; CheckDisplay also relies on 2 and 3 being sender and
                ' recipient, so these indexes must follow any change of column order in the
                ' markup.
                RadGrid1.Columns(0).HeaderText = "ID"
                RadGrid1.Columns(1).HeaderText = "Erhalten"
                RadGrid1.Columns(2).HeaderText = "Absender"
                RadGrid1.Columns(3).HeaderText = "Empfänger"
                RadGrid1.Columns(4).HeaderText = "Betreff"
                RadGrid1.Columns(5).HeaderText = "Anlagen"
                RadGrid1.GroupPanel.Text = "Ziehen Sie eine Spaltenüberschrift hierhin um danach zu gruppieren."
                RadGrid1.MasterTableView.NoMasterRecordsText = "Keine E-Mails zum Anzeigen. Bitte wählen Sie einen Ordner."

                CType(RadContextMenu1, RadMenu).FindItemByValue("ctmopensave").Text = "Öffnen / Speichern"
                CType(RadContextMenu1, RadMenu).FindItemByValue("ctmrestore").Text = "Wiederherstellen"


                CType(TreeViewContextMenu, RadMenu).FindItemByValue("ShowFolderOverAllYears").Text = "Diesen Ordner über alle Jahre anzeigen"
                'End Telerik


                lblNoMailSelected.Text = "Keine E-Mail ausgewählt."
            Else
                'Telerik components
                RadToolBar1.FindButtonByCommandName("showFilter").Text = GetLngValue(FormLanguageList, "lblFilter")
                ' Other languages take every text from FormLanguageList by key; the keys must
                ' match the list's entries exactly as written here, such as "lblRecieved".
                RadToolBar1.FindButtonByCommandName("selectStorage").Text = GetLngValue(FormLanguageList, "lblSelectStorage")
                RadToolBar1.FindButtonByCommandName("selectAll").Text = GetLngValue(FormLanguageList, "lblSelectAll")
                RadToolBar1.FindButtonByCommandName("selectNone").Text = GetLngValue(FormLanguageList, "lblSelectNone")
                RadToolBar1.FindButtonByCommandName("selectInvert").Text = GetLngValue(FormLanguageList, "lblSelectInvert")
                setToolbarSearchBoxEmptyMessage(GetLngValue(FormLanguageList, "sLngSearchStringEmptyMessage"))

                RadGrid1.Columns(0).HeaderText = GetLngValue(FormLanguageList, "lblID")
                RadGrid1.Columns(1).HeaderText = GetLngValue(FormLanguageList, "lblRecieved")
                RadGrid1.Columns(2).HeaderText = GetLngValue(FormLanguageList, "lblSender")
                RadGrid1.Columns(3).HeaderText = GetLngValue(FormLanguageList, "lblTo")
                RadGrid1.Columns(4).HeaderText = GetLngValue(FormLanguageList, "lblSubject")
                RadGrid1.Columns(5).HeaderText = GetLngValue(FormLanguageList, "lblAttachment")

                RadGrid1.GroupPanel.Text = GetLngValue(FormLanguageList, "sLngGroupByText")
                RadGrid1.MasterTableView.NoMasterRecordsText = GetLngValue(FormLanguageList, "sLngNoMailsToDisplay")

                ' The open/save item text is built from two entries joined with " / ".
                CType(RadContextMenu1, RadMenu).FindItemByValue("ctmopensave").Text = GetLngValue(FormLanguageList, "lblOpen") & " / " & GetLngValue(FormLanguageList, "lblSave")
                CType(RadContextMenu1, RadMenu).FindItemByValue("ctmrestore").Text = GetLngValue(FormLanguageList, "lblRestore")

                CType(TreeViewContextMenu, RadMenu).FindItemByValue("ShowFolderOverAllYears").Text = GetLngValue(FormLanguageList, "ShowFolderOverAllYearsToolStripMenuItem")

                'End Telerik
                lblNoMailSelected.Text = GetLngValue(FormLanguageList, "sLngNoEMailSelected")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Grid-only part of SetLanguage. RadGrid1_PreRender calls it on every render, so the English
    ''' defaults and their overrides are reapplied after each rebind. It covers the filter menu, the
    ''' six column headers, the group panel and the no-records text, but not the toolbar or the
    ''' menus.
    ''' </summary>
    Private Sub SetLanguageForGrid()

        RadGrid1.GroupPanel.Text = "To group by a column, drag its header and drop it here."
        RadGrid1.MasterTableView.NoMasterRecordsText = "No emails to display. Please select a folder."

        ' Same language rule as SetLanguage: "en" keeps English, "de" gets built-in German,
        ' anything else is looked up by key.
        If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
            If gSettings.UserLanguage.ToLower.StartsWith("de") Then

                For Each item As Telerik.Web.UI.RadMenuItem In RadGrid1.FilterMenu.Items
                    If item.Text = "NoFilter" Then
                        item.Text = "Kein Filter"
                    ElseIf item.Text = "Contains" Then
                        item.Text = "Enthält"
                    ElseIf item.Text = "DoesNotContain" Then
                        item.Text = "Enthält nicht"
                    ElseIf item.Text = "StartsWith" Then
                        item.Text = "Beginnt mit"
                    ElseIf item.Text = "EndsWith" Then
                        item.Text = "Endet mit"
                    ElseIf item.Text = "EqualTo" Then
                        item.Text = "Gleich"
                    ElseIf item.Text = "NotEqualTo" Then
                        item.Text = "Ungleich"
                    ElseIf item.Text = "GreaterThan" Then
                        item.Text = "Größer"
                    ElseIf item.Text = "LessThan" Then
                        item.Text = "Kleiner"
                    ElseIf item.Text = "GreaterThanOrEqualTo" Then
                        item.Text = "Größer oder gleich"
                    ElseIf item.Text = "LessThanOrEqualTo" Then
                        item.Text = "Kleiner oder gleich"
                    ElseIf item.Text = "Between" Then
                        item.Text = "Zwischen"
                    ElseIf item.Text = "NotBetween" Then
                        item.Text = "Nicht zwischen"
                    ElseIf item.Text = "IsEmpty" Then
                        item.Text = "Ist leer"
                    ElseIf item.Text = "NotIsEmpty" Then
                        item.Text = "Nicht leer"
                    ElseIf item.Text = "IsNull" Then
                        item.Text = "Ist null"
                    ElseIf item.Text = "NotIsNull" Then
                        item.Text = "Nicht null"
                    ElseIf item.Text = "Custom" Then
                        item.Text = "Custom"
                    End If
                Next
                'Telerik components

                RadGrid1.Columns(0).HeaderText = "ID"
                RadGrid1.Columns(1).HeaderText = "Erhalten"
                RadGrid1.Columns(2).HeaderText = "Absender"
                RadGrid1.Columns(3).HeaderText = "Empfänger"
                RadGrid1.Columns(4).HeaderText = "Betreff"
                RadGrid1.Columns(5).HeaderText = "Anlagen"
                RadGrid1.GroupPanel.Text = "Ziehen Sie eine Spaltenüberschrift hierhin um danach zu gruppieren."
                RadGrid1.MasterTableView.NoMasterRecordsText = "Keine E-Mails zum Anzeigen. Bitte wählen Sie einen Ordner."
                'End Telerik

            Else

                RadGrid1.Columns(0).HeaderText = GetLngValue(FormLanguageList, "lblID")
                RadGrid1.Columns(1).HeaderText = GetLngValue(FormLanguageList, "lblRecieved")
                RadGrid1.Columns(2).HeaderText = GetLngValue(FormLanguageList, "lblSender")
                RadGrid1.Columns(3).HeaderText = GetLngValue(FormLanguageList, "lblTo")
                RadGrid1.Columns(4).HeaderText = GetLngValue(FormLanguageList, "lblSubject")
                RadGrid1.Columns(5).HeaderText = GetLngValue(FormLanguageList, "lblAttachment")


                RadGrid1.GroupPanel.Text = GetLngValue(FormLanguageList, "sLngGroupByText")
                RadGrid1.MasterTableView.NoMasterRecordsText = GetLngValue(FormLanguageList, "sLngNoMailsToDisplay")

            End If
        End If
    End Sub

    ''' <summary>
    ''' The search box is found through the toolbar template item "searchTextBoxButton"; if the item
    ''' or the box is not found, the lookup or cast throws and the error is only traced, leaving the
    ''' placeholder unchanged.
    ''' </summary>
    Private Sub setToolbarSearchBoxEmptyMessage(ByVal msg As String)
        Try
            CType(RadToolBar1.FindItemByText("searchTextBoxButton").FindControl("RadTbSearchString"), TelerikWeb.UI.RadTextBox).Attributes("placeholder") = msg
        Catch ex As Exception
            TraceUtils.WriteLine("Error: default.aspx setToolbarSearchBoxEmptyMessage: " & ex.ToString)
        End Try
    End Sub
    Private Sub setToolbarInformationLabel(ByVal msg As String, ByVal isError As Boolean)
        Try
            Dim textLabel As Label = CType(RadToolBar1.FindItemByText("toolbarInfoSection1").FindControl("lblInformation"), Label)
            ' A leading non-breaking space separates the message from the toolbar content before
            ' it.
            textLabel.Text = "&nbsp;" & msg
            ' The CSS class is cleared for normal messages so an earlier error style does not stay
            ' on later ones.
            If isError Then
                textLabel.CssClass = "error-msg"
            Else
                textLabel.CssClass = ""
            End If

        Catch ex As Exception
            TraceUtils.WriteLine("Error: default.aspx setToolbarInformationLabel: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tree only when CurrentUser is set: one checkable root for the selected mailbox
    ''' and one checkable child per storage assigned to CurrentUser.Id. Storage nodes get no
    ''' children here; expanding one raises a server callback handled by RadTreeView1_NodeExpand,
    ''' which loads its folders.
    ''' </summary>
    Private Sub PopulateTree()
        If Not gSettings.CurrentUser Is Nothing Then
            'First, user node
            Dim userItem As New RadTreeNode
            ' Strips a "[name]|" marker from the mail address before it is shown.
            userItem.Text = gSettings.mySelected_user.Mail.Replace("[name]|", "")
            ' Node values carry a kind prefix, "usernode-", "storagenode-" or "foldernode-"; the
            ' tree handlers tell nodes apart by these prefixes and strip them to get the name or
            ' path.
            userItem.Value = "usernode-" & userItem.Text
            userItem.Checkable = True
            userItem.ImageUrl = "images/home_data16.png"
            userItem.Expanded = True
            RadTreeView1.Nodes.Add(userItem)

            ' Now add StoragesData
            For Each s As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(gSettings.CurrentUser.Id)
                Dim storageItem As New RadTreeNode
                Dim storageTextItem As String = String.Empty
                Try
                    ' Shows only the part after the first "]_": a storage named "[x]_Mails" is
                    ' shown as "Mails", while the node value keeps the full name, which the
                    ' storage lookups compare against.
                    If s.Name.IndexOf("]_") = -1 Then
                        storageTextItem = s.Name
                    Else
                        storageTextItem = s.Name.Substring(s.Name.IndexOf("]_") + 2)
                    End If
                Catch ex As Exception
                    ' Reached when Name is Nothing, in which case the text stays Nothing as well.
                    storageTextItem = s.Name
                End Try
                storageItem.Text = storageTextItem
                storageItem.Value = "storagenode-" & s.Name
                storageItem.ImageUrl = "images/folders.png"
                storageItem.Checkable = True
                storageItem.PostBack = True
                ' ServerSideCallBack makes the node raise NodeExpand on the server when it is
                ' opened, which is where folders get loaded.
                storageItem.ExpandMode = TreeNodeExpandMode.ServerSideCallBack
                storageItem.EnableContextMenu = False
                userItem.Nodes.Add(storageItem)
            Next
            ' The root node starts selected.
            userItem.Selected = True
        End If
    End Sub
    ''' <summary>
    ''' Sender and recipient columns are shown one at a time, chosen by gSettings.CurrentViewShow;
    ''' NeedDataSource calls this after each bind.
    ''' </summary>
    Private Sub CheckDisplay()
        ' control display of columns depending on user choice
        If gSettings.CurrentViewShow = gSettings.ViewShowMode.ShowSender Then
            RadGrid1.Columns(2).Display = True
            RadGrid1.Columns(3).Display = False
        Else
            RadGrid1.Columns(2).Display = False
            RadGrid1.Columns(3).Display = True
        End If
    End Sub

    ''' <summary>
    ''' Works on the first data row of the grid's current page. DisplayedID and
    ''' DisplayedIDFromStorage are reset before ShowSelectedItem sets them to this row's values. On
    ''' an empty grid nothing is selected or loaded.
    ''' </summary>
    Private Sub SelectFirstGridRow()
        Try
            Dim row As GridDataItem = RadGrid1.Items.OfType(Of GridDataItem)().FirstOrDefault
            If Not row Is Nothing Then
                row.Selected = True
                gSettings.DisplayedID = -1
                gSettings.DisplayedIDFromStorage = ""
                ShowSelectedItem(row)
            End If
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - SelectFirstGridRow: " & ex.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' A check change alters no data here; the first row is selected and shown again.
    ''' </summary>
    Private Sub RadTreeView1_NodeCheck(sender As Object, e As RadTreeNodeEventArgs)
        SelectFirstGridRow()
    End Sub

    ''' <summary>
    ''' Looks the message up by ID and storage name. When none is found the details view is hidden
    ''' and the "no email selected" label shown; otherwise the stored message is read either through
    ''' a storage opened by path and name or through the item's StorageObject, as MIME or MSG, and
    ''' passed to ShowMessage. All errors are only traced.
    ''' </summary>
    Private Sub ShowDetail(ByVal MessageID As Long, ByVal storageName As String)
        ' Fill the detail view with a message
        Try
            Dim archiveInfo As ArchiveMailItem = clsCIArchiveWeb.GetMessageItemById(MessageID, storageName)

            If archiveInfo Is Nothing Then
                DetailsView1.Visible = False
                ' Removing the inline display style undoes the display:none set when a message was
                ' shown.
                lblNoMailSelected.Style.Remove("display")
                Return
            Else
                DetailsView1.Visible = True
                lblNoMailSelected.Style.Add("display", "none")
            End If

            If Not archiveInfo Is Nothing Then
                Dim maTmp As Independentsoft.Email.Mime.Message = Nothing
                Dim myMSG As Independentsoft.Msg.Message = Nothing
                If Not archiveInfo.Storage Is Nothing Then
                    ' The storage is disposed at End Using, after the message has been read.
                    Using SSO As MailStorage = MailStorage.GetStorage(archiveInfo.Storage.Path, archiveInfo.Storage.Name)
                        ' A message type other than MIME or MSG leaves both variables Nothing, so
                        ' nothing is bound to the details view.
                        Select Case SSO.GetMessageType(archiveInfo.myGuid)
                            Case MessageType.Mime
                                maTmp = SSO.GetMimeMessage(archiveInfo.myGuid)

                            Case MessageType.Msg
                                myMSG = SSO.GetMsgMessage(archiveInfo.myGuid)
                        End Select
                    End Using
                Else
                    ' Used when the item carries a storage object instead of a storage record.
                    If Not archiveInfo.StorageObject Is Nothing Then
                        Select Case archiveInfo.StorageObject.GetMessageType(archiveInfo.myGuid)
                            Case MessageType.Mime
                                maTmp = archiveInfo.StorageObject.GetMimeMessage(archiveInfo.myGuid)

                            Case MessageType.Msg
                                myMSG = archiveInfo.StorageObject.GetMsgMessage(archiveInfo.myGuid)
                        End Select
                    End If
                End If

                ' A MIME message is converted to MSG by the ShowMessage overload, so both formats
                ' end in the same rendering code.
                If Not maTmp Is Nothing Then
                    ShowMessage(maTmp, archiveInfo)
                ElseIf Not myMSG Is Nothing Then
                    ShowMessage(myMSG, archiveInfo)
                End If
            End If
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - ShowDetail: " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The Ajax argument is the search text; it is lowercased, remembered in LastSearchString for
    ''' highlighting and the search box, and searched, while an empty argument clears the search
    ''' instead. While SearchIsRunning is set (by SearchStarted, cleared by SearchCompleted or a
    ''' failed search) requests are ignored.
    ''' </summary>
    Protected Sub RadAjaxManager1_AjaxRequest(ByVal sender As Object, ByVal e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest
        If gSettings.SearchIsRunning = True Then Exit Sub
        If Not String.IsNullOrEmpty(e.Argument) Then
            gSettings.LastSearchString = e.Argument.ToLower
            FulltextSearch(e.Argument.ToLower)
        Else
            ResetSearch()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the Ajax request, with the text taken from the hidden field hdnSearch.
    ''' </summary>
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        If gSettings.SearchIsRunning = True Then Exit Sub
        Dim searchVal As String = hdnSearch.Value
        If Not String.IsNullOrEmpty(searchVal) Then
            gSettings.LastSearchString = searchVal.ToLower
            FulltextSearch(searchVal.ToLower)
        Else
            ResetSearch()
        End If
    End Sub

    Private Sub RadGrid1_DetailTableDataBind(sender As Object, e As GridDetailTableDataBindEventArgs) Handles RadGrid1.DetailTableDataBind
    End Sub

    ''' <summary>
    ''' Builds a DataTable whose column names are the fields the grid binds to, one row per item in
    ''' gSettings.MyMessages; when MyMessages is Nothing the table stays empty. The table is only
    ''' assigned as the source; the grid binds it itself after this event.
    ''' </summary>
    Private Sub RadGrid1_NeedDataSource(sender As Object, e As GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        'get Data
        Dim t As New DataTable
        ' define the columns of the table
        t.Columns.AddRange(New DataColumn(6) {New DataColumn("sender"), New DataColumn("recipient"), New DataColumn("subject"), New DataColumn("recieved", GetType(Date)), New DataColumn("attachment", GetType(Integer)), New DataColumn("storage"), New DataColumn("ID", GetType(Long))})
        If Not gSettings.MyMessages Is Nothing Then
            For rCount = 0 To gSettings.MyMessages.Count - 1
                Dim s As String = gSettings.MyMessages.Item(rCount).SenderName
                Dim r As String = gSettings.MyMessages.Item(rCount).ToHeader
                Dim sSub As String = gSettings.MyMessages.Item(rCount).Subject
                ' The received date becomes a short date string and is stored in a Date column, so
                ' the string is converted back to a date and the time of day is lost.
                Dim dS As String = gSettings.MyMessages.Item(rCount).RecievedDate.ToString("d")
                Dim sA As String = gSettings.MyMessages.Item(rCount).Attachments
                ' The storage name is taken per message so that, when a row is opened, results
                ' from several storages can be told apart.
                Dim sStorageName As String = clsCIArchiveWeb.GetMessageItemStorageName(gSettings.MyMessages.Item(rCount))
                Dim sId As String = gSettings.MyMessages.Item(rCount).Id
                t.Rows.Add(s, r, sSub, dS, sA, sStorageName, sId)
            Next
        End If
        Me.RadGrid1.DataSource = t
        ' control display of columns depending on user choice
        CheckDisplay()
    End Sub

    ''' <summary>
    ''' Toggles between sender and recipient view; Rebind reruns NeedDataSource, which applies the
    ''' choice through CheckDisplay, and the first row is shown again.
    ''' </summary>
    Public Sub ChangeCurrentView()
        If gSettings.CurrentViewShow = gSettings.ViewShowMode.ShowSender Then
            gSettings.CurrentViewShow = gSettings.ViewShowMode.ShowRecipient
        Else
            gSettings.CurrentViewShow = gSettings.ViewShowMode.ShowSender
        End If
        RadGrid1.Rebind()

        SelectFirstGridRow()
    End Sub


    ''' <summary>
    ''' Searches one folder path in every storage of the current user, using the searcher's Folder
    ''' mode with the path as the only search term. The searcher's storage lists are cleared first
    ''' so storages from an earlier search are not searched again.
    ''' </summary>
    Public Sub FolderSearch(ByVal folder As String)

        Try


            MailSearcher.SearchOptions.SearchMode = MailSearchOptions.MailSearchMode.Folder
            MailSearcher.SearchOptions.Text = New List(Of String)(New String() {folder})
            MailSearcher.Storages.Clear()
            MailSearcher.StoragesInfo.Clear()
            For Each s As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(gSettings.CurrentUser.Id)
                ' Each storage is added with an empty string list as its value, together with its
                ' record in StoragesInfo.
                MailSearcher.Storages.Add(MailStorage.GetStorage(s.Path, s.Name), New List(Of String))
                MailSearcher.StoragesInfo.Add(s)
            Next
            ' The rebind below reads gSettings.MyMessages as the searcher's event handlers have
            ' left it.
            MailSearcher.StartME()

            RadGrid1.Rebind()
            SelectFirstGridRow()
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - FulltextSearch: " & ex.Message.ToString)
            ' A failed search raises no SearchCompleted: the session could not search again.
            gSettings.SearchIsRunning = False
        End Try
    End Sub


    ''' <summary>
    ''' The clicked row index comes from the posted form field "radGridClickedRowIndex";
    ''' Convert.ToInt32 turns a missing field (Nothing) into 0, the first row. The action is chosen
    ''' by the item text, so only items whose text is exactly "Edit", "Add" or "Delete" do anything.
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As RadMenuEventArgs)
        Dim selectedIndex As Integer = Convert.ToInt32(Request.Form("radGridClickedRowIndex"))
        Select Case e.Item.Text
            Case "Edit"
                RadGrid1.Items(selectedIndex).Edit = True
                RadGrid1.Rebind()

            Case "Add"
                RadGrid1.MasterTableView.IsItemInserted = True
                RadGrid1.Rebind()

            Case "Delete"
                RadGrid1.MasterTableView.PerformDelete(CType(RadGrid1.Items(selectedIndex), GridEditableItem))
        End Select
    End Sub


    ''' <summary>
    ''' Wraps each case-insensitive occurrence of the search words in a highlight span. Spaces
    ''' become regex alternation, so "tax report" gives the pattern "tax|report". The keyword is
    ''' used as a pattern as it stands: if it does not parse, such as "(", the constructor throws
    ''' and the input is returned unchanged.
    ''' </summary>
    Private Function HighlightKeyword(keyword As String, input As String) As String
        Dim output As String = input
        Try
            _higlightSource = input
            Dim exp As Regex = New Regex(keyword.Replace(" ", "|").Trim(), RegexOptions.IgnoreCase)
            output = exp.Replace(input, AddressOf ReplaceKeyword)

        Catch
            Return output
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Decides whether a match lies in text or inside a tag by scanning forward from the match for
    ''' the next angle bracket: "&lt;" means text, so the match is wrapped; "&gt;" first means it is
    ''' inside a tag and left alone. In "&lt;a title=tax&gt;tax&lt;/a&gt;" the first "tax" meets
    ''' "&gt;" and stays, the second meets "&lt;" and is wrapped. A source without brackets wraps
    ''' every match; a match after the last bracket reaches the end and is returned unchanged.
    ''' </summary>
    Private Function ReplaceKeyword(m As Match) As String
        Dim offset As Integer = m.Index
        If _higlightSource.Contains("<") OrElse _higlightSource.Contains(">") Then
            While offset < _higlightSource.Length
                If _higlightSource(offset) = "<" Then
                    Return String.Format("<span class=highlight>{0}</span>", m.Value)
                ElseIf _higlightSource(offset) = ">" Then
                    Return m.Value
                End If
                offset += 1
            End While
        Else
            Return String.Format("<span class=highlight>{0}</span>", m.Value)
        End If

        Return m.Value
    End Function

    ''' <summary>
    ''' With a search active, every cell except the ID and storage columns gets highlight markup;
    ''' those two are skipped because ShowSelectedItem reads their text back to find the message.
    ''' SetLanguageForGrid then reapplies the grid texts.
    ''' </summary>
    Private Sub RadGrid1_PreRender(sender As Object, e As EventArgs) Handles RadGrid1.PreRender
        If Not String.IsNullOrEmpty((gSettings.LastSearchString)) Then
            For Each item As Telerik.Web.UI.GridDataItem In RadGrid1.MasterTableView.Items
                For Each col As GridColumn In RadGrid1.MasterTableView.Columns
                    If col.UniqueName.ToLower <> "id" AndAlso col.UniqueName.ToLower <> "storage" Then

                        Dim tempId As String = String.Empty

                        item(col.UniqueName).Text = HighlightKeyword(gSettings.LastSearchString, item(col.UniqueName).Text)
                    End If
                Next

            Next
        End If
        SetLanguageForGrid()
    End Sub

    Protected Sub RadGrid1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles RadGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Reads the message ID and storage name from the row's cells, records them as the displayed
    ''' message in gSettings, and loads the detail pane. LastOpenedTempName is cleared first, so it
    ''' stays empty if ShowMessage fails before writing a temp file. A non-numeric ID cell fails the
    ''' Long conversion and is only traced.
    ''' </summary>
    Protected Sub ShowSelectedItem(ByRef gItem As GridDataItem)
        Dim id As Long = -1
        Dim storage As String = String.Empty
        Try
            gSettings.LastOpenedTempName = String.Empty
            id = gItem("ID").Text
            storage = gItem("storage").Text
            gSettings.DisplayedID = id
            gSettings.DisplayedIDFromStorage = storage
            ShowDetail(id, storage)
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - ShowSelectedItem: " & ex.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the folder path from the node value and searches that path across all storages of the
    ''' user.
    ''' </summary>
    Protected Sub RadTreeView1_ContextMenuItemClick(sender As Object, e As RadTreeViewContextMenuEventArgs) Handles RadTreeView1.ContextMenuItemClick
        Dim selectedNode As RadTreeNode = e.Node
        Select Case e.MenuItem.Value
            Case "ShowFolderOverAllYears"
                Dim UriLink As String = selectedNode.Value.Replace("foldernode-", String.Empty)
                FolderSearch(UriLink)
        End Select
    End Sub

    ''' <summary>
    ''' A click on the root node does nothing; for storage and folder nodes the selection is applied
    ''' with any error ignored, and then the first grid row is shown.
    ''' </summary>
    Protected Sub RadTreeView1_NodeClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadTreeNodeEventArgs) Handles RadTreeView1.NodeClick
        Dim clickedNode As RadTreeNode = e.Node
        If clickedNode.Value.ToLower.StartsWith("usernode-") Then
            Exit Sub
        End If
        Try
            OnTreeSelectionChanged(clickedNode)
        Catch
        End Try
        SelectFirstGridRow()
    End Sub

    ''' <summary>
    ''' Loads a storage's folder tree on expansion. The node is first made current through
    ''' OnTreeSelectionChanged, which sets the gSettings.CurrentStorage used below. Only nodes with
    ''' at most one child are loaded, which covers an unloaded storage and one showing a single
    ''' error node.
    ''' </summary>
    Private Sub RadTreeView1_NodeExpand(sender As Object, e As RadTreeNodeEventArgs) Handles RadTreeView1.NodeExpand
        Dim clickedNode As RadTreeNode = e.Node
        If clickedNode.Value.ToLower.StartsWith("usernode-") Then
            Exit Sub
        End If

        OnTreeSelectionChanged(clickedNode)
        If clickedNode.Nodes.Count <= 1 Then
            If Not gSettings.CurrentStorage Is Nothing Then
                Dim SI As StoragesData = MasterDB.Storages.GetItem(gSettings.CurrentStorage.Id)
                Try
                    ' Opens the storage if needed; a failure replaces the children with one node
                    ' holding the error text.
                    If Not MailStorage.IsOpened(SI.Path, SI.Name) Then
                        MailStorage.GetStorage(SI.Path, SI.Name)
                    End If
                Catch ex As Exception
                    Dim [structure] As New List(Of String)
                    [structure].Add(String.Format("Error opening storage: {0}", ex.Message))
                    clickedNode.Nodes.Clear()
                    AddChildren(clickedNode, [structure], New List(Of String), "")
                    clickedNode.Expanded = True
                End Try


                ' Checked again because a failed open leaves the storage closed; then the error
                ' node stays and no folders are loaded.
                If MailStorage.IsOpened(SI.Path, SI.Name) Then
                    Using SSO As MailStorage = MailStorage.GetStorage(SI.Path, SI.Name)
                        ' Only storage nodes get folders here; folder nodes receive their whole
                        ' subtree from AddChildren's recursion when the storage is loaded.
                        If clickedNode.Value.ToLower.StartsWith("storagenode-") Then
                            Dim storageFolderList As List(Of String) = SSO.GetFolderStructure()
                            ' Top-level folders are those whose parent path is empty; only this
                            ' level is sorted, and subfolders keep the order of the storage's
                            ' folder list.
                            Dim folders As List(Of String) = GetSubDirectories("", storageFolderList)
                            folders.Sort()
                            clickedNode.Nodes.Clear()
                            AddChildren(clickedNode, folders, storageFolderList, "")
                            clickedNode.Expanded = True
                        End If
                    End Using
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds one node per folder path and recurses into each folder's direct children, so the whole
    ''' subtree is built at once. Node text is the path without the parent's prefix, e.g.
    ''' "Inbox/Sub1" under "Inbox" shows "Sub1", decoded by ConvertFromASCII; the value keeps the
    ''' full path. At the top level the parent path is empty, so every "/" is removed from the text.
    ''' </summary>
    Private Sub AddChildren(parentNode As RadTreeNode, folders As List(Of String), storageFolderList As List(Of String), parentFolderPath As String)

        For Each folder As String In folders
            Dim newNode As New RadTreeNode
            newNode.Text = ConvertFromASCII(folder.Replace(parentFolderPath & "/", ""))
            newNode.Value = "foldernode-" & folder
            newNode.ImageUrl = "images/folder3_mail_16.png"
            newNode.PostBack = True
            newNode.Checkable = False
            parentNode.Nodes.Add(newNode)

            ' Each node rescans the full folder list, so the work grows with the number of folders
            ' times the list length.
            Dim subFolders As List(Of String) = GetSubDirectories(folder, storageFolderList)
            If subFolders.Count > 0 Then
                AddChildren(newNode, subFolders, storageFolderList, folder)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Collects the names of checked storage nodes, falls back to the current storage when none is
    ''' checked, and stops with an error label when there is still none; that early exit also skips
    ''' the first-row selection at the end. Only storages of the current user with a chosen name are
    ''' searched, with the text split at spaces into terms. Errors are traced and clear
    ''' SearchIsRunning.
    ''' </summary>
    Private Sub FulltextSearch(ByVal searchText As String)
        Try
            MailSearcher.Storages.Clear()

            Dim mySelectedStorages As New List(Of String)

            Dim tmpnD As RadTreeNode
            Dim i As Integer
            ' CheckedNodes returns checked nodes of every kind; only storage nodes count.
            For i = 0 To RadTreeView1.CheckedNodes.Count - 1
                tmpnD = RadTreeView1.CheckedNodes(i)
                If tmpnD.Value.ToLower.StartsWith("storagenode-") Then
                    Dim s As String = tmpnD.Value.Replace("storagenode-", String.Empty)
                    mySelectedStorages.Add(s)
                End If
            Next

            ' For example, with nothing checked and storage "Mails" current, only "Mails" is
            ' searched.
            If mySelectedStorages.Count = 0 AndAlso Not gSettings.CurrentStorage Is Nothing Then
                mySelectedStorages.Add(gSettings.CurrentStorage.Name)
            End If

            CType(RadToolBar1.FindItemByText("searchTextBoxButton").FindControl("RadTbSearchString"), TelerikWeb.UI.RadTextBox).Text = gSettings.LastSearchString

            If mySelectedStorages.Count = 0 Then
                setToolbarInformationLabel(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngNoStorageSelectedError), True)
                Exit Sub
            End If

            ' Stored before the search runs, so Page_Load can re-check the same storages when the
            ' user comes back.
            Session("SearchStorages") = mySelectedStorages

            ' Names are matched against the current user's storages, so a checked name not among
            ' them is ignored.
            For Each s As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(gSettings.CurrentUser.Id)
                If mySelectedStorages.Contains(s.Name) Then
                    MailSearcher.Storages.Add(MailStorage.GetStorage(s.Path, s.Name), New List(Of String))
                End If
            Next


            ' Spaces separate terms and empty entries are dropped: "tax  report" gives two terms.
            MailSearcher.SearchOptions.Text = New List(Of String)(searchText.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries))

            MailSearcher.StartME()

            ' The results replace the grid source; the rebind below shows them.
            gSettings.MyMessages = MailSearcher.SearchResult
            If IsFirstSearch Then
                IsFirstSearch = False
                setToolbarInformationLabel(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.SearchFirstTimeError), True)
            End If

            RadGrid1.Rebind()
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - FulltextSearch: " & ex.Message.ToString)
            ' A failed search raises no SearchCompleted: the session could not search again.
            gSettings.SearchIsRunning = False
        End Try

        SelectFirstGridRow()


    End Sub

    ''' <summary>
    ''' Handles each batch the searcher reports. It copies the current results to
    ''' gSettings.MyMessages and builds an object with the found-count message and the last PageSize
    ''' results in their original order: with 57 results and PageSize 20 these are items 38 to 57.
    ''' The search is stopped when the browser is gone, and the object is written as JSON to the
    ''' progress context.
    ''' </summary>
    Private Sub MailSearcher_MailsFound(sender As Object, e As WebMailSearcher.MailsFoundEventArgs) Handles MailSearcher.MailsFound

        gSettings.MyMessages = MailSearcher.SearchResult


        Dim msg As String = String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngFoundObjects), gSettings.MyMessages.Count)

        ' The anonymous type's property names become the JSON keys, so renaming them changes what
        ' the client receives.
        Dim data = New With {
            .message = msg,
            .items = gSettings.MyMessages.AsEnumerable() _
                .Reverse() _
                .Take(RadGrid1.PageSize) _
                .Reverse() _
                .Select(Function(m) New With {
                    .sender = m.SenderName, ' Mapping senders to column 1
                    .Header = m.ToHeader, ' Mapping recipients to column 2
                    .Subject = m.Subject,
                    .recieved = m.RecievedDate.ToString("d"),
                    .attachment = m.Attachments.ToString(),
                    .storage = clsCIArchiveWeb.GetMessageItemStorageName(m),
                    .ID = m.Id})
        }

        ' Response.IsClientConnected turns False when the browser has closed or cancelled the
        ' request.
        If Not Response.IsClientConnected Then
            'Cancel button was clicked or the browser was closed, so stop processing
            MailSearcher.StopME()
        End If

        ' While the shared flag is set, the search stops after this batch.
        If IsFirstSearch Then
            MailSearcher.StopME()
        End If

        _context.PrimaryValue = JsonConvert.SerializeObject(data)


    End Sub

    ''' <summary>
    ''' Takes the final results and shows their count, or the error message, and clears
    ''' SearchIsRunning in all cases so the next search request is accepted. It then refills the
    ''' search box and waits 500 milliseconds before returning.
    ''' </summary>
    Private Sub MailSearcher_SearchCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles MailSearcher.SearchCompleted
        Try
            gSettings.MyMessages = MailSearcher.SearchResult
            Dim msg As String = String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngFoundObjects), gSettings.MyMessages.Count)
            setToolbarInformationLabel(msg, False)
        Catch ex As Exception
            setToolbarInformationLabel(ex.Message, True)
        End Try

        gSettings.SearchIsRunning = False
        CType(RadToolBar1.FindItemByText("searchTextBoxButton").FindControl("RadTbSearchString"), TelerikWeb.UI.RadTextBox).Text = gSettings.LastSearchString
        System.Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Decodes Q-encoded UTF-8 sender names. Substring(10) drops the first ten characters, the
    ''' length of the "=?utf-8?q?" marker, so the marker must be at the start. Each "=XX=YY" pair
    ''' becomes one character from two bytes: in "M=C3=BCller" the bytes C3 and BC become one
    ''' character and the scan restarts. Any exception, such as a Substring past the end or a
    ''' non-hex pair, returns the text decoded so far.
    ''' </summary>
    Private Function UTF8Decode(ByVal sInput As String) As String
        'UTF-8 Decoder for Email Header Decoding
        Try
            sInput = sInput.Substring(10)

            Do
                Dim tmp() As Byte = New Byte(1) {}
                Dim pos As Integer = sInput.IndexOf("=")

                If pos = -1 Then
                    Return sInput
                End If

                Dim u8 As New UTF8Encoding

                ' When the five characters after "=" do not form a pair, pos moves on by six.
                While pos < sInput.Length
                    If sInput.IndexOf("=", pos) > -1 Then
                        Dim sConv As String = sInput.Substring(pos + 1, 5)
                        Dim sConvTmp() As String = sConv.Split("=")
                        If sConvTmp.Length = 2 Then
                            tmp(0) = Convert.ToByte(Integer.Parse(sConvTmp(0), System.Globalization.NumberStyles.HexNumber))
                            tmp(1) = Convert.ToByte(Integer.Parse(sConvTmp(1), System.Globalization.NumberStyles.HexNumber))

                            Dim result As String = u8.GetString(tmp)
                            ' Replace changes every occurrence of the same pair at once, and the
                            ' Do loop then restarts from the first "=".
                            sInput = sInput.Replace("=" & sConv, result)
                            Continue Do
                        End If
                    End If
                    pos += 6
                End While
                Exit Do
            Loop

        Catch ex As Exception
            Return sInput
        End Try
        Return sInput

    End Function


    ''' <summary>
    ''' Converts a MIME message to MSG so both formats share one rendering path.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As Independentsoft.Email.Mime.Message, ByVal archiveInfo As ArchiveData)
        ShowMessage(New Independentsoft.Msg.Message(msg), archiveInfo)
    End Sub

    ''' <summary>
    ''' Renders one message into DetailsView1. The message is saved as a .msg file named by the MD5
    ''' hash of its corrected EntryId in AppSettings.MailsTempFolder, and its attachments go into a
    ''' folder with the same hash name. The HTML body is cut to its body content, cid image links
    ''' are pointed at that folder, PictureBase64InHTM inlines them as data URIs, and search words
    ''' are highlighted. All display values go into a one-row DataTable bound to the details view.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As Independentsoft.Msg.Message, ByVal archiveInfo As ArchiveData)
        ' Load the message into the grid
        Me.Visible = True
        Try
            Dim HTMLMessageCharset As String = Regex.Match(msg.BodyHtmlText, "<meta[^>]*?charset=([^""'>]*)").Groups(1).Value
        Catch ex As Exception
        End Try
        Try
            Dim sFolder As String = String.Empty
            If Not archiveInfo Is Nothing Then
                sFolder = Utils.GetCorrectName(archiveInfo.EntryId)
            Else
                sFolder = "tmp"
            End If
            ' The hash gives a name made only of hex digits, and the same message always maps to
            ' the same file and folder. Without archiveInfo the fixed name "tmp" is hashed, so
            ' such messages share one name.
            sFolder = CalculateMD5Hash(sFolder)
            Dim sAttachName As String = String.Format("{0}\{1}.msg", AppSettings.MailsTempFolder, sFolder)
            Dim sRoot = String.Format("{0}\{1}", AppSettings.MailsTempFolder, sFolder)
            ' An existing file is kept, so reopening a message reuses the file saved before.
            If Not IO.File.Exists(sAttachName) Then

                msg.Save(sAttachName, True)

            End If

            ' The temp path and subject stay in gSettings for later requests.
            gSettings.LastOpenedTempName = sAttachName
            gSettings.LastOpenedSubject = msg.Subject
            Dim sPath As String = sRoot
            Dim hasAttachments As Boolean = ((Not msg.Attachments Is Nothing) AndAlso msg.Attachments.Count > 0)
            Dim sFName As String = String.Empty
            If hasAttachments Then
                ' Check if the folder exists
                If Not Directory.Exists(sPath) Then
                    Directory.CreateDirectory(sPath)
                End If

                For Each Attach As Independentsoft.Msg.Attachment In msg.Attachments
                    Dim sAttchname = Attach.FileName

                    If Not String.IsNullOrEmpty(sAttchname) Then
                        sAttchname = Utils.GetCorrectName(sAttchname)
                        Try
                            Attach.Save(sPath + "\" + sAttchname, True)
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR in Default.aspx - ShowMessage: " & ex.Message.ToString)
                        End Try

                    End If
                Next
                ' And add the information to the message body
                For Each fName As String In Directory.GetFiles(sPath, "*.*")
                    ' Lists every file in the folder, including files saved when the message was
                    ' shown before, separated by spaces, such as "a.pdf b.png".
                    sFName = sFName & IO.Path.GetFileName(fName) & " "
                Next
                sFName = sFName.Trim
            End If

            Dim DisplayBody As String = String.Empty
            ' And the message body into the HTML

            If Not msg.BodyHtmlText Is Nothing Then
                Try
                    'Recursive calls of the Body / need of a cleanup
                    Dim pattern As String = "(?m)<body[^>]*>((\w|\W)*?)</body[^>]*>"
                    ' Takes the shortest text between an opening body tag and the following
                    ' closing one, so the page's own markup does not receive nested html or body
                    ' elements; a regex error falls back to the full HTML.
                    Dim m As Match = Regex.Match(msg.BodyHtmlText, pattern, RegexOptions.IgnoreCase)
                    If m.Groups.Count < 2 Then
                        DisplayBody = msg.BodyHtmlText
                    Else
                        DisplayBody = m.Groups(1).Value
                    End If

                Catch ex As Exception
                    DisplayBody = msg.BodyHtmlText
                End Try
            Else
                If Not msg.Body Is Nothing Then
                    ' Plain text: "<" gets a space after it so it is not read as a tag start, and
                    ' line breaks become <br /> elements.
                    DisplayBody = msg.Body.Replace("<", "< ").Replace(Environment.NewLine, "<br />")
                Else
                    DisplayBody = "<br />"
                End If
            End If
            ' We handle embbed images here 
            ' images will be extracted and added to a local folder under your app IIS folder ,and img srcs link will replaced with Local Path

            'Extract image link and work on it
            Dim regexImg As New Regex("(?<=<img.*?src\=[\x27\x22])(?<Url>[^\x27\x22]*)(?=[\x27\x22])", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)
            ' We look after all img
            For Each m As Match In regexImg.Matches(DisplayBody)
                ' Each match is the src value of an img tag, found by the lookbehind and lookahead
                ' around the quote characters.
                If m.Success Then
                    'Match current link
                    Dim SrcText = m.Value
                    'Change source tag
                    If SrcText.IndexOf("@") > 0 Then
                        ' Content IDs such as "image001.png@01AB" are cut at "@", leaving the file
                        ' name the attachment was saved under.
                        SrcText = SrcText.Substring(0, SrcText.IndexOf("@"))
                    End If
                    If SrcText.IndexOf("cid:") >= 0 Then
                        SrcText = SrcText.ToLower.Replace("cid:", "file://" + sRoot.Replace("\", "/") + "/")
                    End If
                    Try
                        'Replace Original link with the new one 
                        DisplayBody = DisplayBody.Replace(m.Value, SrcText)
                    Catch ex As Exception
                    End Try

                End If
            Next


            Dim strSender As String = String.Empty
            ' Only names containing the UTF-8 Q-encoding marker are decoded.
            If Not String.IsNullOrEmpty(msg.SenderName) AndAlso msg.SenderName.ToLower.IndexOf("=?utf-8?q?") > -1 Then
                strSender = UTF8Decode(msg.SenderName)

            Else
                strSender = msg.SenderName
            End If
            ' Without a name only the address is shown; otherwise the form is "Name [address]".
            If String.IsNullOrEmpty(strSender) Then
                strSender = msg.SenderEmailAddress
            Else
                strSender = strSender & " [" & msg.SenderEmailAddress & "]"
            End If
            Dim strRecipient As String = String.Empty

            ' Recipients are separated by spaces, each as its display name followed by "
            ' [address]" when the address is not empty.
            For i As Integer = 0 To msg.Recipients.Count - 1
                If i > 0 Then strRecipient = strRecipient & " "
                strRecipient = strRecipient & msg.Recipients(i).DisplayName
                If Not String.IsNullOrEmpty(msg.Recipients(i).EmailAddress) Then strRecipient = strRecipient & " [" & msg.Recipients(i).EmailAddress & "]"
            Next
            Dim strCc As String = msg.DisplayCc
            Dim strBCc As String = msg.DisplayBcc

            Dim t As DataTable = New DataTable
            t.Columns.AddRange(New DataColumn(12) {New DataColumn("sender"), New DataColumn("subject"), New DataColumn("to"), New DataColumn("cc"), New DataColumn("ccshow"), New DataColumn("bcc"), New DataColumn("bccshow"), New DataColumn("recieved"), New DataColumn("attachment"), New DataColumn("attachmentshow"), New DataColumn("body"), New DataColumn("pathinfo"), New DataColumn("ID")})
            ' Each optional value has a flag column that is True only when the value is not empty;
            ' with no attachments sFName is empty and the flag is False.
            Dim showAtt As Boolean = (sFName.Length > 0)
            If strCc Is Nothing Then strCc = String.Empty
            Dim showCc As Boolean = (strCc.Length > 0)
            If strBCc Is Nothing Then strBCc = String.Empty
            Dim showBCc As Boolean = (strBCc.Length > 0)
            Dim ArchiveName As String = String.Empty
            ' The path info needs the item's storage; if archiveInfo is not an ArchiveMailItem the
            ' cast throws and nothing is bound.
            Dim archiveItem As ArchiveMailItem = CType(archiveInfo, ArchiveMailItem)
            ' Path info is "storage name/folder path", taken from the storage record or else the
            ' storage object; with neither it stays empty.
            If Not archiveItem.Storage Is Nothing Then
                ArchiveName = archiveItem.Storage.Name & "/" & archiveInfo.Path
            Else
                If Not archiveItem.StorageObject Is Nothing Then
                    ArchiveName = archiveItem.StorageObject.Name & "/" & archiveInfo.Path
                End If
            End If

            ' Images are inlined before highlighting; the data URIs then sit inside img tags,
            ' where ReplaceKeyword leaves matches unchanged.
            Dim msgBody As String = PictureBase64InHTM(DisplayBody)
            If Not String.IsNullOrEmpty(gSettings.LastSearchString) Then
                msgBody = HighlightKeyword(gSettings.LastSearchString, msgBody)
            End If
            ' Values are added in the column order defined above.
            t.Rows.Add(strSender, msg.Subject, strRecipient, strCc, showCc, strBCc, showBCc, msg.MessageDeliveryTime, sFName, showAtt, msgBody, ArchiveName, gSettings.DisplayedID)
            DetailsView1.DataSource = t
            DetailsView1.DataBind()

        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - ShowMessage: " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each file: image source with a base64 data URI read from disk, since a browser
    ''' cannot open the server's file paths itself. Sources are replaced wherever they occur in the
    ''' text, and the data URI is always labelled image/jpeg whatever the file type. A file that
    ''' cannot be read, or lies outside the temp folder, is skipped and its link left as it was.
    ''' </summary>
    Public Function PictureBase64InHTM(ByVal sSource As String) As String
        'Picture Convertor to Base64 for inline display 
        Dim sReturn As String = sSource
        Try
            Dim regex1 As New Regex("<img[^>]+src=[""']([^""']+)[""'][^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim mtc1 As Match = regex1.Match(sSource)
            While mtc1.Success
                Dim sRepaceTag As String = mtc1.Groups(0).Value
                Dim sTmp As String = mtc1.Groups(1).Value
                ' Only file: sources are touched; other sources pass through unchanged.
                If sTmp.ToLower.StartsWith("file:") Then
                    Dim sImgTB64 As String = String.Empty
                    Dim sPathImg As String = String.Empty
                    Try
                        ' Only the pictures extracted into the user's temp folder are read.
                        Dim sImgPath As String = IO.Path.GetFullPath(Trim(sTmp).Substring(7).Replace("\", "/"))
                        If Not sImgPath.StartsWith(IO.Path.GetFullPath(AppSettings.MailsTempFolder.Replace("\", "/")) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New UnauthorizedAccessException(sTmp)
                        Dim sImg64 As String = Convert.ToBase64String(IO.File.ReadAllBytes(sImgPath))
                        sImgTB64 = "data:image/jpeg;base64," & sImg64
                        sRepaceTag.Replace(sTmp, sImgTB64)
                        ' Every occurrence of the same source in the HTML is replaced at once.
                        sReturn = sReturn.Replace(sTmp, sImgTB64)
                    Catch ex1 As Exception
                        ' The failed image is skipped and matching continues with the next tag.
                        mtc1 = mtc1.NextMatch
                        Continue While
                    End Try
                End If
                mtc1 = mtc1.NextMatch
            End While
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in Default.aspx - PictureBase64InHTM: " & ex.Message.ToString)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the direct children of folder found in a flat list of "/"-separated paths, compared
    ''' case-insensitively, each child listed once under the path of its first occurrence. For
    ''' folder "Inbox" and the list "Inbox/A", "inbox/a/x", "Inbox/B", "Sent" the result is
    ''' "Inbox/A" and "Inbox/B". An empty folder yields the top-level names, and a child that
    ''' appears only in deeper paths is still returned.
    ''' </summary>
    Public Shared Function GetSubDirectories(folder As String, folders As IEnumerable(Of String)) As List(Of String)

        Dim parentArr() As String = folder.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries) ' Separating the folder name by "/". Example "Inbox/Sub1/Sub2" will be separated to "Inbox", "Sub1" and "Sub2" 
        Dim u As New List(Of String)
        Dim col As New List(Of String)
        For Each str As String In folders
            Dim strArr() As String = str.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)

            If strArr.Length > parentArr.Length Then
                Dim Ok As Boolean = True
                For i = 0 To parentArr.Length - 1
                    ' All leading segments must match the parent's segments, ignoring case.
                    If String.Compare(strArr(i), parentArr(i), True) <> 0 Then Ok = False
                Next

                If Ok Then
                    If Not u.Contains(strArr(parentArr.Length).ToLower) Then
                        u.Add(strArr(parentArr.Length).ToLower)
                        ' The child path is built from the list entry's own segments, so it keeps
                        ' that entry's casing.
                        col.Add(String.Join("/", strArr, 0, parentArr.Length + 1))
                    End If
                End If
            End If
        Next
        Return col

    End Function

    ''' <summary>
    ''' Clearing LastSearchString ends highlighting in the grid and the detail pane, which both
    ''' check it.
    ''' </summary>
    Private Sub ResetSearch()
        CType(RadToolBar1.FindItemByText("searchTextBoxButton").FindControl("RadTbSearchString"), TelerikWeb.UI.RadTextBox).Text = ""
        gSettings.LastSearchString = ""
    End Sub


    ''' <summary>
    ''' Applies a tree selection after resetting any search. A storage node makes that storage
    ''' current with an empty folder, which OnFolderSelected ignores, so the grid is left unchanged;
    ''' a folder node finds its storage by walking up to the nearest storage ancestor and loads that
    ''' folder's mails. Errors are traced and shown as one child node under the clicked node, and
    ''' the function then returns False, otherwise True.
    ''' </summary>
    Private Function OnTreeSelectionChanged(ByVal sNode As RadTreeNode) As Boolean
        ' A new tree item has been selected, sets the current folder, display the data
        If Not sNode Is Nothing Then

            ResetSearch()

            Try

                If sNode.Value.ToLower.StartsWith("storagenode-") Then

                    Dim storage As String = sNode.Value.Replace("storagenode-", String.Empty)


                    ' A name that matches none of the user's storages leaves CurrentStorage as it
                    ' was.
                    If gSettings.CurrentStorage Is Nothing OrElse gSettings.CurrentStorage.Name <> storage Then
                        For Each c As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(gSettings.CurrentUser.Id)
                            If c.Name = storage Then
                                gSettings.CurrentStorage = c
                                Exit For
                            End If
                        Next

                    End If

                    gSettings.CurrentFolder = String.Empty
                    OnFolderSelected(gSettings.CurrentUser, gSettings.CurrentStorage, gSettings.CurrentFolder)
                ElseIf sNode.Value.ToLower.StartsWith("foldernode-") Then


                    Dim folder As String = sNode.Value.Replace("foldernode-", String.Empty)

                    Dim loopnode As RadTreeNode
                    loopnode = sNode
                    Dim storage As String = String.Empty

                    ' Walks up the parents, taking each parent's value without the prefix, until a
                    ' storage node or the root is reached; storage then holds the value of the
                    ' last parent reached.
                    While Not loopnode.Value.ToLower.StartsWith("storagenode-")
                        If loopnode.Parent Is Nothing Then
                            Exit While
                        Else
                            loopnode = loopnode.Parent
                            storage = loopnode.Value.Replace("storagenode-", String.Empty)
                        End If
                    End While

                    ' A node without any parent falls back to the current storage, which must then
                    ' be set.
                    If String.IsNullOrEmpty(storage) Then
                        storage = gSettings.CurrentStorage.Name
                    End If

                    For Each c As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(gSettings.CurrentUser.Id)
                        If c.Name = storage Then
                            gSettings.CurrentStorage = c
                            Exit For
                        End If
                    Next


                    gSettings.CurrentFolder = folder
                    OnFolderSelected(gSettings.CurrentUser, gSettings.CurrentStorage, gSettings.CurrentFolder)

                End If

                Return True
            Catch ex As Exception
                TraceUtils.WriteLine("ERROR in default.aspx OnTreeSelectionChanged: " & ex.Message)

                Dim [structure] As New List(Of String)
                [structure].Add(ex.Message)
                sNode.Nodes.Clear()
                AddChildren(sNode, [structure], New List(Of String), "")
                sNode.Expanded = True

                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Loads the mails stored under folder in the given storage and makes them the grid's source.
    ''' An empty folder returns at once with nothing changed. The toolbar shows the count and the
    ''' last path segment, shortened when long.
    ''' </summary>
    Private Sub OnFolderSelected(ByVal user As UserPreferencesData, ByVal storage As StoragesData, ByVal folder As String)
        If String.IsNullOrEmpty(folder) Then Exit Sub

        gSettings.CurrentUser = user
        gSettings.CurrentStorage = storage
        gSettings.CurrentFolder = folder

        Using ri As MailStorage = MailStorage.GetStorage(storage.Path, storage.Name)
            ' Only the listed archive fields are read for each item.
            Dim filters As List(Of Integer) = New List(Of Integer)
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.EntryId))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.Subject))
            ' The grid's rows are looked up again by Id and storage, and open and restore read the
            ' message by its guid and show its path: those columns are read too.
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.myGuid))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.Path))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.RecievedDate))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.Attachments))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.ToHeader))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.CCHeader))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.SenderName))
            filters.Add(Convert.ToInt32(GALVENO.Archive.DB.Mailbox.ArchiveTableField.Id))

            Dim allMails As New List(Of ArchiveMailItem)

            For Each val As GALVENO.Archive.DB.Mailbox.ArchiveData In ri.Index.ArchiveTable.GetItemsBy(GALVENO.Archive.DB.Mailbox.ArchiveTableField.Path, folder, filters)
                allMails.Add(ArchiveMailItem.CreateItem(val, storage, Nothing))
            Next


            ' "Inbox/Sub1" gives "Sub1"; a "/" at position 0 leaves the path as it is.
            Dim iIndex As Integer = folder.LastIndexOf("/")
            If iIndex > 0 Then
                folder = folder.Substring(iIndex + 1)
            End If
            Dim sInfo As String = String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngObjectsIn), allMails.Count, folder)
            ' Text longer than 35 characters is cut to 30 plus "...": 40 characters become 33.
            If sInfo.Length > 35 Then
                sInfo = sInfo.Substring(0, 30) & "..."
            End If
            setToolbarInformationLabel(sInfo, False)
            ' Replacing MyMessages before Rebind is what makes the grid show this folder.
            gSettings.MyMessages = allMails
            RadGrid1.Rebind()
        End Using
    End Sub


    ''' <summary>
    ''' Item values are compared in lower case; "ctmopensave" hands off to clsCIArchiveWeb.SaveMail
    ''' and "ctmrestore" to the master page, which must be a MasterPageLayout or the cast throws.
    ''' </summary>
    Private Sub RadContextMenu1_ItemClick(sender As Object, e As Telerik.Web.UI.RadMenuEventArgs) Handles RadContextMenu1.ItemClick
        Select Case (e.Item.Value.ToLower())
            Case "ctmopensave"
                clsCIArchiveWeb.SaveMail()

            Case "ctmrestore"
                CType(Me.Master, MasterPageLayout).RestoreMessage()

        End Select
    End Sub

    ''' <summary>
    ''' Turns escape tokens stored in folder names back into characters for display. The "%25"
    ''' replacement runs last, so "%253A" ends as "%3A" rather than ":"; moving it earlier would
    ''' decode such names twice.
    ''' </summary>
    Private Function ConvertFromASCII(ByVal data As String) As String
        data = data.Replace("%3E", "\")
        data = data.Replace("%3C", ">")
        data = data.Replace("_xf8fe_", "\") '; /* Temporarily change from '\' */
        data = data.Replace("%7C", "|")
        data = data.Replace("%3A", ":")
        data = data.Replace("_xf8ff_", "/") '; /* Temporarily change from '/' */
        data = data.Replace("%3F", "?")
        data = data.Replace("%2A", "*")
        data = data.Replace("%25", "%")
        Return data
    End Function

    ''' <summary>
    ''' Marks a search as running; the Ajax and button search handlers return at once while this is
    ''' set.
    ''' </summary>
    Private Sub MailSearcher_SearchStarted(sender As Object, e As EventArgs) Handles MailSearcher.SearchStarted
        gSettings.SearchIsRunning = True
    End Sub


    ''' <summary>
    ''' The labels live inside the details view's template and exist only once it has controls.
    ''' English texts are set first and then overridden by the same language rule as in SetLanguage.
    ''' </summary>
    Private Sub DetailsView1_ItemCreated(sender As Object, e As EventArgs) Handles DetailsView1.ItemCreated
        If DetailsView1.HasControls() Then

            CType(DetailsView1.FindControl("lblsent"), Label).Text = "Sent:"
            CType(DetailsView1.FindControl("lblid"), Label).Text = "ID:"
            CType(DetailsView1.FindControl("lblfrom"), Label).Text = "From:"
            CType(DetailsView1.FindControl("lblto"), Label).Text = "To:"
            CType(DetailsView1.FindControl("lblcc"), Label).Text = "CC:"
            CType(DetailsView1.FindControl("lblbcc"), Label).Text = "BCC:"
            CType(DetailsView1.FindControl("lblAttachment"), Label).Text = "Attachments:"
            CType(DetailsView1.FindControl("lblPathInfo"), Label).Text = "Path:"
            If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
                If gSettings.UserLanguage.ToLower.StartsWith("de") Then


                    CType(DetailsView1.FindControl("lblsent"), Label).Text = "Gesendet"
                    CType(DetailsView1.FindControl("lblid"), Label).Text = "ID:"
                    CType(DetailsView1.FindControl("lblfrom"), Label).Text = "Von:"
                    CType(DetailsView1.FindControl("lblto"), Label).Text = "An:"
                    CType(DetailsView1.FindControl("lblcc"), Label).Text = "CC:"
                    CType(DetailsView1.FindControl("lblbcc"), Label).Text = "BCC:"
                    CType(DetailsView1.FindControl("lblAttachment"), Label).Text = "Anlagen:"
                    CType(DetailsView1.FindControl("lblPathInfo"), Label).Text = "Pfad:"

                Else
                    CType(DetailsView1.FindControl("lblsent"), Label).Text = GetLngValue(FormLanguageList, "lblSent")
                    CType(DetailsView1.FindControl("lblid"), Label).Text = GetLngValue(FormLanguageList, "lblID")
                    CType(DetailsView1.FindControl("lblfrom"), Label).Text = GetLngValue(FormLanguageList, "lblFrom")
                    CType(DetailsView1.FindControl("lblto"), Label).Text = GetLngValue(FormLanguageList, "lblTo")
                    CType(DetailsView1.FindControl("lblcc"), Label).Text = GetLngValue(FormLanguageList, "lblCc")
                    CType(DetailsView1.FindControl("lblbcc"), Label).Text = GetLngValue(FormLanguageList, "lblBcc")
                    CType(DetailsView1.FindControl("lblAttachment"), Label).Text = GetLngValue(FormLanguageList, "lblAttachment")
                    CType(DetailsView1.FindControl("lblPathInfo"), Label).Text = GetLngValue(FormLanguageList, "lblPath")
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Stacks the grid and the reading pane, each at full width and half height, redisplays the
    ''' selected message and stores the choice in the cookie read by Page_Load.
    ''' </summary>
    Private Sub btnSwitchHorizontal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSwitchHorizontal.Click
        RadSplitter2.Orientation = Orientation.Horizontal
        RadPane2.Width = Unit.Percentage(100)
        RadPane3.Width = Unit.Percentage(100)
        RadPane2.Height = Unit.Percentage(50)
        RadPane3.Height = Unit.Percentage(50)
        ForceShowSelected()
        setCookieValue(Request, Response, modBase.Cookies.Cookie_User, "ReadPaneAlign", Orientation.Horizontal.ToString)
    End Sub

    ''' <summary>
    ''' Places the panes side by side, each at half width and full height, then redisplays the
    ''' selected message and stores the choice.
    ''' </summary>
    Private Sub btnSwitchVertical_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSwitchVertical.Click
        RadSplitter2.Orientation = Orientation.Vertical
        RadPane2.Width = Unit.Percentage(50)
        RadPane3.Width = Unit.Percentage(50)
        RadPane2.Height = Unit.Percentage(100)
        RadPane3.Height = Unit.Percentage(100)
        ForceShowSelected()
        setCookieValue(Request, Response, modBase.Cookies.Cookie_User, "ReadPaneAlign", Orientation.Vertical.ToString)
    End Sub

    ''' <summary>
    ''' Reloads the detail pane for the grid's selected row. With no selected row SelectedItems(0)
    ''' throws and the exception is swallowed, so nothing changes.
    ''' </summary>
    Private Sub ForceShowSelected()
        Try

            gSettings.DisplayedID = -1
            gSettings.DisplayedIDFromStorage = ""

            Dim item As GridItem = RadGrid1.SelectedItems(0)

            If Not item Is Nothing Then
                Dim dataItem As GridDataItem = CType(item, GridDataItem)
                ShowSelectedItem(dataItem)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RadGrid1_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles RadGrid1.ItemCommand

        ' Only row clicks open a message; with no selected row the index throws and the error is
        ' traced.
        If e.CommandName = "RowClick" Then

            Try
                Dim item As GridItem = RadGrid1.SelectedItems(0)

                If Not item Is Nothing Then
                    Dim dataItem As GridDataItem = CType(item, GridDataItem)
                    ShowSelectedItem(dataItem)
                End If
            Catch ex As Exception
                TraceUtils.WriteLine("ERROR in Default.aspx - RadGrid1_SelectedIndexChanged: " & ex.Message.ToString)
            End Try
        End If

    End Sub
End Class
