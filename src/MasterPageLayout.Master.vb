' Builds the shared page frame: on init it hides the flash message controls of the enclosing
' master, on load it localizes the menus and fills the language list, and before rendering it
' trims the skin chooser. Choosing a language writes the code to a cookie, gSettings and the
' session, then re-runs the current page so the frame is built again in that language. A feedback
' window mails its subject and text to the selected user, and RestoreMessage reports the outcome
' of restoring the displayed message in a RadAlert.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Public Class MasterPageLayout
    Inherits System.Web.UI.MasterPage

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        'To avoid a flash message set in the master to show more than one time in the page, set its visibility to false.
        Me.NotShowParentFlashMessageControls(Me.Master.Controls)
    End Sub

    Private Sub RadSkinManager1_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles RadSkinManager1.PreRender
        Try
            ' The check below is a substring search in this comma-joined text, so a lower-cased
            ' skin name is kept whenever it occurs anywhere in it; for example, metro is found
            ' both on its own and inside metrotouch.
            Dim availableSkins As String = "default,metro,metrotouch,bootstrap,glow,material," _
           & "office2010blue,office2010silver,office2010black,simple,sunset"
            ' combobox visible in Radsm1.GetSkinChooser as well, but not in the .SkinChooser. This is weird
            Dim RadCombobox_skinChooser As RadComboBox = DirectCast(RadSkinManager1.FindControl("SkinChooser"), RadComboBox)
            ' Runs backwards so that removing an item does not shift the indices still to be
            ' visited; if the chooser is not found, the exception is swallowed and the list stays
            ' unchanged.
            For i As Integer = RadCombobox_skinChooser.Items.Count - 1 To 0 Step -1
                If availableSkins.Contains(RadCombobox_skinChooser.Items(i).Text.ToLower()) = False Then
                    RadCombobox_skinChooser.Items(i).Remove()
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, while the block below sets its texts and
        ' items only on the first load.
        SetLanguage()
        If Not Page.IsPostBack Then
            FeedbackSubjectRequiredFieldValidator.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.InputRequired)
            FeedbackMessageRequiredFieldValidator.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.InputRequired)
            FeedbackGoodBadValidator.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.InputRequired)

            FeedbackSubjectLabel.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sSubject)
            FeedbackMessageLabel.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sMessage)
            FeedbackSendButton.Text = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sSendFeedBack)

            ' Cleared first so the list holds exactly the two built-in languages followed by the
            ' defined ones; an item is selected only where its value equals the session's language
            ' code.
            RadCbLang.Items.Clear()
            Dim item As RadComboBoxItem = New RadComboBoxItem
            item.Text = "Deutsch"
            item.Value = "de"
            If Session("UserLanguage") = "de" Then
                item.Selected = True
            End If
            RadCbLang.Items.Add(item)
            item = New RadComboBoxItem
            item.Text = "English"
            item.Value = "en"
            If Session("UserLanguage") = "en" Then
                item.Selected = True
            End If
            RadCbLang.Items.Add(item)
            ' Then the languages the settings file defines (DefineLanguageN: code;name), read from their
            ' language files.
            For Each lng As clsLanguage In ModXML.INI_DefineLanguage
                ' Values are lower-cased to match the codes that RadCbLang_SelectedIndexChanged
                ' stores.
                item = New RadComboBoxItem(lng.Description, lng.Recognition.ToLower)
                item.Selected = (Session("UserLanguage") = item.Value)
                RadCbLang.Items.Add(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Walks the control tree depth first and hides each FlashMessage, but does not descend into a
    ''' ContentPlaceHolder, so controls supplied as content, this master's own flash message
    ''' included, stay visible.
    ''' </summary>
    Private Sub NotShowParentFlashMessageControls(ByVal controls As ControlCollection)
        Dim ctr As Control
        For Each ctr In controls
            If TypeOf ctr Is FlashMessage Then
                ctr.Visible = False
            End If
            If Not TypeOf ctr Is ContentPlaceHolder Then
                NotShowParentFlashMessageControls(ctr.Controls)
            End If
        Next
    End Sub

    Private Sub RadCbLang_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles RadCbLang.SelectedIndexChanged
        Dim str_lang As String = e.Value
        ' The code is lower-cased before it goes to the cookie, gSettings and the session, so all
        ' three hold the same value; for example, DE becomes de.
        modBase.setCookieValue(Request, Response, modBase.Cookies.Cookie_Value, "userLang", str_lang.ToLower)
        gSettings.UserLanguage = str_lang.ToLower
        Session("UserLanguage") = str_lang.ToLower
        ' Re-executes the current page on the server within this request, so it is rebuilt under
        ' the new language without a round trip to the browser.
        Server.Transfer(Request.FilePath)
    End Sub
    Private Sub SetLanguage()
        Try
            ' The English texts are set first for every language, and only a code starting with de
            ' overrides them below, so en and any other code keep English.
            ltSettings.Text = "Settings"
            radlblLang.Text = "Language"
            radlblSkin.Text = "Design"
            ' When FindNodeByText finds no node, the resulting exception is caught here, so the
            ' vertical menu is still renamed.
            Try
                topNavigation.FindNodeByText("About").Text = "About"
                topNavigation.FindNodeByText("Settings").Text = "Settings"
                topNavigation.FindNodeByText("Sign Out").Text = "Sign out"

            Catch ex As Exception
            End Try

            ' These lookups are not guarded one by one: a missing item ends SetLanguage through
            ' the outer catch, leaving the later texts as they were.
            verticalMenu.FindItemByValue("rbpmail").Text = "Archieved mails"
            verticalMenu.FindItemByValue("rbpothermailbox").Text = "Other Mailbox"
            verticalMenu.FindItemByValue("rbpinformation").Text = "Information"

            If gSettings.UserLanguage.ToLower.StartsWith("en") Then
            ElseIf gSettings.UserLanguage.ToLower.StartsWith("de") Then
                ltSettings.Text = "Einstellungen"
                radlblLang.Text = "Sprache"
                radlblSkin.Text = "Design"
                Try
                    topNavigation.FindNodeByText("About").Text = "Info"
                    topNavigation.FindNodeByText("Settings").Text = "Einstellungen"
                    ' This finds the sign-out node by the text Sign out that the English pass gave
                    ' it, so that pass has to run first.
                    topNavigation.FindNodeByText("Sign out").Text = "Abmelden"
                Catch ex As Exception
                End Try

                verticalMenu.FindItemByValue("rbpmail").Text = "E-Mail Archiv(e)"
                verticalMenu.FindItemByValue("rbpothermailbox").Text = "Anderes Postfach"
                verticalMenu.FindItemByValue("rbpinformation").Text = "Information"

            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RadSkinManager1_Load(sender As Object, e As EventArgs) Handles RadSkinManager1.Load
        DirectCast(sender, RadSkinManager).GetSkinChooser.Width = Unit.Percentage(50)
    End Sub

    Protected Sub FeedbackSendButton_Click(sender As Object, e As EventArgs) Handles FeedbackSendButton.Click
        ' The subject and the message are required (their validators in the Feedback group).
        If Not Page.IsValid Then Return
        ' Without a selected user nothing is sent and the form keeps its input; otherwise the
        ' feedback goes to that user's mail address.
        If gSettings.mySelected_user IsNot Nothing Then
            Dim str_to As String = gSettings.mySelected_user.Mail
            Dim str_subject As String = FeedbackSubjectTextbox.Text
            Dim str_message As String = FeedbackMessageTextbox.Text
            ' Handed on as isBad: the thumbs-down button of the window.
            Dim str_positive As Boolean = FeedbackBadButton.Checked
            ' Only on success is a flash message stored in the session and the form reset; on
            ' failure the input stays for another try.
            If (Services.MailService.SendFeedback(str_to, str_subject, str_message, str_positive)) Then
                Session("flashtype") = "success"
                Session("flashmessage") = clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.FeedbackWasSent)
                FeedbackBadButton.Checked = False
                FeedbackGoodButton.Checked = False
                FeedbackMessageTextbox.Text = ""
                FeedbackSubjectTextbox.Text = ""
            End If
        End If
    End Sub

    Public Sub RestoreMessage()
        Dim manager As RadWindowManager = Me.winManagerMain
        Dim myMsg As String = String.Empty
        ' The result of restoring the message identified by DisplayedID and DisplayedIDFromStorage
        ' only decides which alert is shown.
        Dim esito As Boolean = clsCIArchiveWeb.RestoreMyMessageByWeb(gSettings.DisplayedID, gSettings.DisplayedIDFromStorage)
        If esito Then
            ' The format text is encoded before the <em> markup is inserted, so the tags render
            ' while the subject and folder name stay encoded. The restore puts the message into the
            ' Inbox (clsCIArchiveWeb), so the Inbox's name is shown.
            myMsg = String.Format(Server.HtmlEncode(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngMessageRestoredOK)), "<em>" & Server.HtmlEncode(gSettings.LastOpenedSubject) & "</em>", Server.HtmlEncode(gSettings.cWS.ewsService.GetFolder(New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Inbox, gSettings.cWS.ewsMailbox)).DisplayName))
            ' The wider alert holds the subject and folder name; for example, a subject A & B
            ' arrives as <em>A &amp; B</em>.
            manager.RadAlert(myMsg, 350, 150, clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngActionSuccessful), "", "images/ok-32.png")
        Else
            ' Here the whole formatted text, drafts folder name included, is encoded at once, so
            ' this alert carries no markup.
            myMsg = String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngMessageRestoredError), gSettings.DraftsFolderName)
            manager.RadAlert(Server.HtmlEncode(myMsg), 250, 150, clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.ErrorInfo), "", "images/error-32.png")
        End If
    End Sub
End Class
