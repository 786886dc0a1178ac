Imports System.Security.Principal
Imports Independentsoft.Exchange
Imports HtmlAgilityPack
Imports System.Net.Mail
Imports System.DirectoryServices.AccountManagement

Partial Public Class ArchiveConfigPage
    Inherits BasePage
    Protected WithEvents lblFBA As Telerik.Web.UI.RadLabel
    Protected WithEvents lblSSL As Telerik.Web.UI.RadLabel
    Protected WithEvents lblInputRequired As Telerik.Web.UI.RadLabel

    Public Property Changed As Boolean

    ''' <summary>
    ''' Runs on every request. ASP.NET raises Load before postback event handlers, so by the time
    ''' btSave_Click calls Fill, the master database is connected and CurrentUser.Id has been set.
    ''' The user check must come first because its Mail is sent to CheckMasterUser. The database
    ''' must be connected before its preferences are read for that call.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing user and a user with no mail address are both treated as not logged on,
        ' because the mail address is what the master-user check below asks about.
        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) Then
            Try
                ' Passing True ends the response, which ASP.NET does by raising an exception
                ' inside this call. The empty Catch takes what is thrown here, and the Return
                ' after it stops the rest of Page_Load from running without a selected user.
                Response.Redirect("logon.aspx", True)
            Catch ex As Exception

            End Try
            Return
        End If
        ' The connection is made lazily and only when missing. Every later read of
        ' MasterDB.Preferences.Instance on this page depends on it.
        If MasterDB Is Nothing Then
            connectMasterDB()
        End If
        ' The web code and customer ID used here are the same stored preferences this page edits.
        ' A saved change to them therefore takes effect on the next load, not on the postback that
        ' saved it.
        Dim chk = New WebRequestPage(MasterDB.Preferences.Instance.WebCode, MasterDB.Preferences.Instance.CustomerID).CheckMasterUser(gSettings.mySelected_user.Mail)
        ' This is the same as Not chk.returnValue. The two panels are always opposite, so exactly
        ' one is shown, and the Exchange panel is shown only for a master user.
        pnlNoMaster.Visible = If(chk.returnValue = False, True, False)
        pnlExchange.Visible = chk.returnValue
        SetLanguage()
        ' Creates an empty preferences record when none exists yet, so that the Id can be set
        ' below.
        If gSettings.CurrentUser Is Nothing Then
            gSettings.CurrentUser = New DB.Master.UserPreferencesData
        End If
        ' Set on every request, postbacks included, so the Id always follows the currently
        ' selected user's ExchangeID.
        gSettings.CurrentUser.Id = gSettings.mySelected_user.ExchangeID
        ' A postback keeps the posted edits; the stored settings are loaded on the first showing only.
        If Not IsPostBack Then InitMe()

    End Sub

    ''' <summary>
    ''' Fill does the whole save and handles and shows its own errors, so nothing else is needed
    ''' here.
    ''' </summary>
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Fill()
    End Sub

    ''' <summary>
    ''' Copies the stored preferences into the controls, one control per setting. A single Try wraps
    ''' all of it, so an exception from any read stops the copying at that point. The controls after
    ''' it keep their markup defaults, the error goes only to the log, and a later save writes those
    ''' defaults back through Fill.
    ''' </summary>
    Sub InitMe()
        Try
            ' Fill reads and writes through the same Preferences.Instance, and SavePreferences
            ' takes no argument. Both methods must therefore map each control to the same
            ' property.
            Dim oPreferences = MasterDB.Preferences.Instance
            udDelFailedAfterDays.Value = oPreferences.DeleteFailedMessagesAfterDays
            tbLogsPath.Text = oPreferences.PathToLog
            tbDefaultStoragePath.Text = oPreferences.ArchiveOptions.DefaultPath
            tbDefaultClosedStoragePath.Text = oPreferences.ArchiveOptions.DefaultClosedPath
            tbDomain.Text = oPreferences.ExchangeDomain
            tbOtherExchDomain.Text = oPreferences.OtherExchangeDomain
            tbOtherExchPass.Text = oPreferences.OtherExchangePassword
            tbOtherExchUser.Text = oPreferences.OtherExchangeUser
            cbAutodiscover.Checked = oPreferences.UseAutodiscover
            tbUser.Text = oPreferences.ExchangeUser
            tbPassword.Text = oPreferences.ExchangePassword
            tbExchangeServer.Text = oPreferences.ExchangeServer
            cbUseSSL2003.Checked = oPreferences.UseSSL
            cbUseSSL2007.Checked = oPreferences.UseSSL2007
            cbUseSSL2010.Checked = oPreferences.UseSSL2010
            ' An empty version is shown as 2003, and both 2010 and 2013 select the 2010 button. A
            ' stored "" therefore reads as 2003 and is written back as "2003" by the first save.
            ' Any other value, such as "2016", matches no case and leaves the three buttons as the
            ' markup sets them.
            Select Case oPreferences.ExchangeServerVersion
                Case "2003", ""
                    rbExchange2003.Checked = True
                Case "2007"
                    rbExchange2007.Checked = True
                Case "2010"
                    rbExchange2010.Checked = True
                Case "2013"
                    rbExchange2010.Checked = True
            End Select
            numExchangeTimeout.Value = oPreferences.ExchangeTimeout
            tbEx2k3ext.Text = oPreferences.Exchange2003Ext
            tbEx2k7ext.Text = oPreferences.Exchange2007Ext
            tbEx2k10ext.Text = oPreferences.Exchange2010Ext
            tbFilter1.Text = oPreferences.Filter1
            tbFilter2.Text = oPreferences.Filter2
            tbFilter3.Text = oPreferences.Filter3
            tbGroupADFilter1.Text = oPreferences.GroupADFilter1
            tbGroupADFilter2.Text = oPreferences.GroupADFilter2
            tbGroupADFilter3.Text = oPreferences.GroupADFilter3
            cbArchiveReports.Checked = oPreferences.ArchiveOptions.ArchiveReports
            cbUseVirtualServer.Checked = oPreferences.UseVirtualExchangeServer
            tbVirtualServer.Text = oPreferences.VirtualExchangeServer
            cbFBA2003.Checked = oPreferences.FBA2003
            cbFBA2007.Checked = oPreferences.FBA2007
            cbFBA2010.Checked = oPreferences.FBA2010
            tbEWSMail.Text = oPreferences.EWSMail
            tbEWSServerUrl.Text = oPreferences.EWSServerUrl
            tbEWSSettingsUrl.Text = oPreferences.EWSSettingsUrl
            cbMultiServer.Checked = oPreferences.MultiServer
            ' Everything else Fill saves, so that a save keeps what was not edited.
            cbNoOwnExchange.Checked = INI_NoExchange
            cbNoOwnAD.Checked = INI_NoActiveDirectory
            cbLicenceFromCICloudPortal.Checked = oPreferences.LicenceFromCICloudPortal
            cbAllInsideCICloudPortal.Checked = oPreferences.AllInsideCICloudPortal
            cbUseOauth.Checked = oPreferences.UseOauth
            cbIsCIPVerified.Checked = oPreferences.IsCIPVerified
            tbCustomerID.Text = oPreferences.CustomerID
            tbWebCode.Text = oPreferences.WebCode
            NumArchiveDelay.Value = oPreferences.ArchiveDelay
            cboAlias.Text = oPreferences.UserAlias
            TextBoxName.Text = oPreferences.LicenseUser
            ' Shown as plain text. Fill reads it back with Convert.ToInt32, so an empty or
            ' non-numeric entry such as "ten" throws there and the whole save is abandoned.
            TextBoxUsers.Text = oPreferences.Quantity.ToString()
            TextBoxSerial.Text = oPreferences.Serial
            cbIsProviderLicense.Checked = oPreferences.IsProviderLicence
            cbAddNewMailboxAuto.Checked = oPreferences.AutoAddNewMailbox
            ' Each button is checked only when the stored mode equals its value, so at most one is
            ' checked. If the stored mode is none of the three, all stay unchecked, none of Fill's
            ' three If statements fires, and the stored mode survives a save unchanged.
            rbAddNewMailboxActive.Checked = oPreferences.AutoAddMailboxMode = MailboxMode.Active
            rbAddNewMailboxInactive.Checked = oPreferences.AutoAddMailboxMode = MailboxMode.Inactive
            rbAddNewMailboxIgnore.Checked = oPreferences.AutoAddMailboxMode = MailboxMode.Ignore
            ' Same scheme as the mailbox mode: at most one delete option is checked. With none
            ' checked, Fill leaves DeleteOptions.Mode as it was.
            rbDelNever.Checked = oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.Never
            rbDelAfterArchive.Checked = oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.AfterArchiving
            rbDelOlderThanDays.Checked = oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.OlderThanDays
            rbDelOlderThan.Checked = oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.OlderThan
            ' Written as text and read back in Fill with Integer.Parse under the current culture.
            ' "30" saves 30, while an empty box throws and cancels the save.
            tbDelOlderDays.Text = oPreferences.DeleteOptions.OlderThanDays.ToString()
            cbCloseAutomatic.Checked = oPreferences.DeleteOptions.CloseAutomatic
            NumCompactDays.Value = oPreferences.CompactEveryDays
            cbResyncFolders.Checked = oPreferences.ResyncFolders
            cbActivate4Eyes.Checked = oPreferences.FourEyes
            ' Fill puts the prefix back in front.
            tbPrivateHeader.Text = oPreferences.PrivateMailHeader.Replace("GALVENO-Archive-Private-", "")
            cbCreatePersonalFolder.Checked = oPreferences.CreatePersonalFolder
            cbMarkPersionalItems.Checked = oPreferences.MarkPersonalItems
            cbMarkPrio.SelectedValue = oPreferences.MarkPrio
            cbArchiveRecoverableItems.Checked = oPreferences.ArchiveOptions.ArchiveRecoverableItems
            cbArchiveOnlyFolder.Checked = oPreferences.ArchiveOptions.UseArchiveOnlyFolder
            tbArchiveOnlyFolder.Text = oPreferences.ArchiveOptions.ArchiveOnlyFolder
            cbAllowArchiving.Checked = oPreferences.ArchiveOptions.AllowArchiving
            cbAllowRestore.Checked = oPreferences.ArchiveOptions.AllowRestore
            cbAllowOfflineStorages.Checked = oPreferences.ArchiveOptions.AllowOfflineStorages
            ' At most one of these is checked. With none checked, neither of Fill's storage-mode
            ' blocks assigns, and OpenStorageMode keeps its stored value.
            rbOpenStorageNormal.Checked = oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Normal
            rbOpenStorageAsync.Checked = oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Asynchron
            rbOpenStorageOnDemand.Checked = oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.OnDemand
            cbOutlookIntegratedActivate.Checked = oPreferences.ArchiveOptions.OutlookIntegrationActive
            tbOutlookIntegrationFolder.Text = oPreferences.ArchiveOptions.OutlookIntegrationFolder
            cbIncomingArchiveSubfolders.Checked = oPreferences.ArchiveOptions.ArchiveIncomingSubfoldersIfIgnored
            cbSentArchiveSubfolders.Checked = oPreferences.ArchiveOptions.ArchiveSentSubfoldersIfIgnored
            ' Formatted with the invariant culture, so the box always shows a dot as the decimal
            ' separator, e.g. 2.5, whatever the server's culture. Fill parses it the same way.
            tbMaxArchiveSize.Text = oPreferences.ArchiveOptions.MaxSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
            cbMoveAutomatic.Checked = oPreferences.ArchiveOptions.MoveAutomatic
            cbIgnoreDeleted.Checked = oPreferences.ArchiveOptions.IgnoreDeletedItems
            cbIgnoreIncoming.Checked = oPreferences.ArchiveOptions.IgnoreIncomingFolder
            cbIgnoreDraft.Checked = oPreferences.ArchiveOptions.IgnoreDraftItems
            cbIgnoreJunk.Checked = oPreferences.ArchiveOptions.IgnoreJunkItems
            cbIgnorePersonal.Checked = oPreferences.ArchiveOptions.IgnorePersonalFolder
            cbIgnoreSend.Checked = oPreferences.ArchiveOptions.IgnoreSentItems
            tbIgnorePersonalFolder.Text = oPreferences.ArchiveOptions.IgnorePersonalFolderName
            cbArchiveUnread.Checked = oPreferences.ArchiveOptions.ArchiveUnread
            cbArchiveOlderThan.Checked = oPreferences.ArchiveOptions.ArchiveOlderThan
            cbArchiveNewerThan.Checked = oPreferences.ArchiveOptions.ArchiveNewerThan
            cbFromLastArchiving.Checked = oPreferences.ArchiveOptions.UseLastArchivingDate
            txtAdminPass.Text = oPreferences.AdminPass
            txtName.Text = oPreferences.AdminName
            txtEmail.Text = oPreferences.AdminEMail
            tbMasterPass.Text = oPreferences.MasterPass
            tbInitialPass.Text = oPreferences.InitialPass
            tbClpAdmin.Text = oPreferences.ClpAdmin
            tbextension.Text = oPreferences.XtensionAttribut
            chkAutoSyncAd2Contact.Checked = oPreferences.AutoSyncAd2Contact
            chkAllowDelegateOpenStore.Checked = oPreferences.AllowDelegateOpenStore
            chkAllowFullAccessOpenStore.Checked = oPreferences.AllowFullAccessOpenStore
            chkSendLogsbyMail.Checked = oPreferences.ReportOptions.SendLogsPerEmail
            tbeMailSrv.Text = oPreferences.ReportOptions.Server
            tbeMailUsr.Text = oPreferences.ReportOptions.User
            tbeMailPass.Text = oPreferences.ReportOptions.Pass
            tbeMailFrom.Text = oPreferences.ReportOptions.From
            tbeMailTO.Text = oPreferences.ReportOptions.To
            tbeMailSubject.Text = oPreferences.ReportOptions.Subject
            ' Read back in Fill with Integer.Parse. "587" saves 587, while an empty box throws and
            ' the save is abandoned.
            tbeMailSrvPort.Text = oPreferences.ReportOptions.Port.ToString()
            cbMailUseSSL.Checked = oPreferences.ReportOptions.SSL
            cbAttachLogs.Checked = oPreferences.ReportOptions.AttachLogFiles
            cbReportOnlyIfErrors.Checked = oPreferences.ReportOptions.ReportCompact
            tbCloudServer.Text = oPreferences.CloudOptions.CloudServer
            tbCloudLogic.Text = oPreferences.CloudOptions.EmailLogic
            tbCloudPassword.Text = oPreferences.CloudOptions.Password
            numTimeoutCloud.Value = oPreferences.CloudOptions.Timeout
            cbFBACloud.Checked = oPreferences.CloudOptions.UseFBA
            tbCloudUser.Text = oPreferences.CloudOptions.Username
            cbSSLCloud.Checked = oPreferences.CloudOptions.UseSSL
            cbJournalStructured.Checked = oPreferences.JournalMailboxOptions.JournalWithStructure
            tbDefaultFilter.Text = oPreferences.JournalMailboxOptions.DefaultFilter
            cbJournalDeleteNonMailClass.Checked = oPreferences.JournalMailboxOptions.CleanJournalAfterArchive
            cbJournalIgnoreInternalMails.Checked = oPreferences.JournalMailboxOptions.IgnoreInternalMails
            tbDefaultInbox.Text = oPreferences.JournalMailboxOptions.InboxPath
            tbDefaultSentItems.Text = oPreferences.JournalMailboxOptions.SentPath
            ' Shown one domain per line. Fill splits on spaces, tabs and line breaks and drops
            ' empty pieces, so "a.com b.com" typed on one line becomes two domains and blank lines
            ' vanish.
            tbInternalDomains.Text = String.Join(System.Environment.NewLine, oPreferences.JournalMailboxOptions.InternalDomains)
            NumericUpDown1.Value = oPreferences.MaintenanceDuration
            numMaxOpenedStorages.Value = oPreferences.MaxOpenedStorages
            cbSimulateDelete.Checked = oPreferences.SimulateDelete
            ' The checkbox only reflects whether an impersonation user is set. Fill keeps no
            ' separate impersonation account and instead copies the Exchange user, password and
            ' domain into it.
            cbImpersonate.Checked = Not String.IsNullOrEmpty(INI_ImpersonateUser)
        Catch ex As Exception
            ' Load errors reach only the log. Unlike Fill, nothing is shown in lblInfo.
            Log.Info("MBox 108: " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Writes every control back into the preferences object in place, then saves to the database
    ''' and writes the XML settings file. The parses of the user quantity, delete days, maximum
    ''' archive size and mail port can throw on bad text. A throw from any of them jumps to the
    ''' Catch before SavePreferences, so nothing reaches the database.
    ''' </summary>
    Sub Fill()
        Try
            Dim oPreferences = MasterDB.Preferences.Instance
            ' These two go to the INI_ globals that InitMe read them from, not to the preferences
            ' object.
            INI_NoExchange = cbNoOwnExchange.Checked
            INI_NoActiveDirectory = cbNoOwnAD.Checked
            oPreferences.LicenceFromCICloudPortal = cbLicenceFromCICloudPortal.Checked
            oPreferences.AllInsideCICloudPortal = cbAllInsideCICloudPortal.Checked

            oPreferences.UseOauth = cbUseOauth.Checked
            oPreferences.IsCIPVerified = cbIsCIPVerified.Checked
            oPreferences.CustomerID = tbCustomerID.Text
            oPreferences.WebCode = tbWebCode.Text
            oPreferences.PathToLog = tbLogsPath.Text
            oPreferences.DeleteFailedMessagesAfterDays = udDelFailedAfterDays.Value
            oPreferences.ExchangeDomain = tbDomain.Text
            oPreferences.OtherExchangeDomain = tbOtherExchDomain.Text
            oPreferences.OtherExchangeUser = tbOtherExchUser.Text
            oPreferences.UseAutodiscover = cbAutodiscover.Checked
            oPreferences.OtherExchangePassword = tbOtherExchPass.Text
            oPreferences.ExchangeUser = tbUser.Text
            oPreferences.ExchangePassword = tbPassword.Text
            oPreferences.ExchangeServer = tbExchangeServer.Text
            oPreferences.UseSSL = cbUseSSL2003.Checked
            oPreferences.UseSSL2007 = cbUseSSL2007.Checked
            oPreferences.UseSSL2010 = cbUseSSL2010.Checked
            oPreferences.EWSMail = tbEWSMail.Text
            oPreferences.EWSServerUrl = tbEWSServerUrl.Text
            oPreferences.EWSSettingsUrl = tbEWSSettingsUrl.Text
            ' If no version button is checked, no branch runs and ExchangeServerVersion keeps its
            ' stored value.
            If rbExchange2003.Checked Then
                oPreferences.ExchangeServerVersion = "2003"
            ElseIf rbExchange2007.Checked Then
                oPreferences.ExchangeServerVersion = "2007"
            ElseIf rbExchange2010.Checked AndAlso oPreferences.ExchangeServerVersion <> "2013" Then
                ' The 2010 button stands for 2010/2013/2016: a stored "2013" stays.
                oPreferences.ExchangeServerVersion = "2010"
            End If
            oPreferences.Exchange2003Ext = tbEx2k3ext.Text
            oPreferences.Exchange2007Ext = tbEx2k7ext.Text
            oPreferences.Exchange2010Ext = tbEx2k10ext.Text
            oPreferences.UseVirtualExchangeServer = cbUseVirtualServer.Checked
            oPreferences.VirtualExchangeServer = tbVirtualServer.Text
            oPreferences.FBA2003 = cbFBA2003.Checked
            oPreferences.FBA2007 = cbFBA2007.Checked
            oPreferences.FBA2010 = cbFBA2010.Checked
            oPreferences.GroupADFilter1 = tbGroupADFilter1.Text
            oPreferences.GroupADFilter2 = tbGroupADFilter2.Text
            oPreferences.GroupADFilter3 = tbGroupADFilter3.Text
            oPreferences.Filter1 = tbFilter1.Text
            oPreferences.Filter2 = tbFilter2.Text
            oPreferences.Filter3 = tbFilter3.Text
            oPreferences.ArchiveOptions.ArchiveReports = cbArchiveReports.Checked
            oPreferences.ArchiveDelay = NumArchiveDelay.Value
            oPreferences.ExchangeTimeout = numExchangeTimeout.Value
            oPreferences.MultiServer = cbMultiServer.Checked
            oPreferences.UserAlias = cboAlias.Text
            oPreferences.LicenseUser = TextBoxName.Text
            ' Convert.ToInt32 throws for "" or "ten", which jumps to the Catch before
            ' SavePreferences runs.
            oPreferences.Quantity = Convert.ToInt32(TextBoxUsers.Text)
            oPreferences.Serial = TextBoxSerial.Text
            oPreferences.IsProviderLicence = cbIsProviderLicense.Checked

            oPreferences.AutoAddNewMailbox = cbAddNewMailboxAuto.Checked
            ' The three Ifs run in order, so if more than one button were checked the last one
            ' would win. With none checked, the stored mode stays.
            If rbAddNewMailboxActive.Checked Then oPreferences.AutoAddMailboxMode = MailboxMode.Active
            If rbAddNewMailboxInactive.Checked Then oPreferences.AutoAddMailboxMode = MailboxMode.Inactive
            If rbAddNewMailboxIgnore.Checked Then oPreferences.AutoAddMailboxMode = MailboxMode.Ignore
            If rbDelNever.Checked Then oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.Never
            If rbDelAfterArchive.Checked Then oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.AfterArchiving
            If rbDelOlderThanDays.Checked Then oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.OlderThanDays
            If rbDelOlderThan.Checked Then oPreferences.DeleteOptions.Mode = DeleteOptionsEnum.OlderThan
            ' Uses Integer.Parse under the current culture. An empty entry or a fractional one
            ' such as "7.5" throws and cancels the save.
            oPreferences.DeleteOptions.OlderThanDays = Integer.Parse(tbDelOlderDays.Text)
            oPreferences.DeleteOptions.CloseAutomatic = cbCloseAutomatic.Checked
            oPreferences.CompactEveryDays = NumCompactDays.Value
            oPreferences.ResyncFolders = cbResyncFolders.Checked
            oPreferences.FourEyes = cbActivate4Eyes.Checked
            ' The prefix is always added, so an empty box saves the bare prefix.
            oPreferences.PrivateMailHeader = $"GALVENO-Archive-Private-{tbPrivateHeader.Text}"
            oPreferences.CreatePersonalFolder = cbCreatePersonalFolder.Checked
            oPreferences.MarkPersonalItems = cbMarkPersionalItems.Checked
            oPreferences.MarkPrio = cbMarkPrio.SelectedValue
            oPreferences.ArchiveOptions.ArchiveRecoverableItems = cbArchiveRecoverableItems.Checked
            oPreferences.ArchiveOptions.UseArchiveOnlyFolder = cbArchiveOnlyFolder.Checked
            oPreferences.ArchiveOptions.ArchiveOnlyFolder = tbArchiveOnlyFolder.Text
            oPreferences.ArchiveOptions.AllowArchiving = cbAllowArchiving.Checked
            oPreferences.ArchiveOptions.AllowRestore = cbAllowRestore.Checked
            oPreferences.ArchiveOptions.AllowOfflineStorages = cbAllowOfflineStorages.Checked
            If rbOpenStorageNormal.Checked Then oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Normal
            If rbOpenStorageAsync.Checked Then oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Asynchron
            If rbOpenStorageOnDemand.Checked Then oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.OnDemand


            oPreferences.ArchiveOptions.OutlookIntegrationActive = cbOutlookIntegratedActivate.Checked
            oPreferences.ArchiveOptions.OutlookIntegrationFolder = tbOutlookIntegrationFolder.Text
            oPreferences.ArchiveOptions.ArchiveIncomingSubfoldersIfIgnored = cbIncomingArchiveSubfolders.Checked
            oPreferences.ArchiveOptions.ArchiveSentSubfoldersIfIgnored = cbSentArchiveSubfolders.Checked
            ' Parsed with the invariant culture and capped at 6.0: "2.5" saves 2.5 and "8" saves
            ' 6. The comma is read as a thousands separator, so "2,5" parses as 25 and is also
            ' saved as 6.
            oPreferences.ArchiveOptions.MaxSize = Math.Min(6.0, Double.Parse(tbMaxArchiveSize.Text, System.Globalization.CultureInfo.InvariantCulture))

            oPreferences.ArchiveOptions.DefaultPath = tbDefaultStoragePath.Text
            oPreferences.ArchiveOptions.DefaultClosedPath = tbDefaultClosedStoragePath.Text
            oPreferences.ArchiveOptions.MoveAutomatic = cbMoveAutomatic.Checked
            oPreferences.ArchiveOptions.IgnoreDeletedItems = cbIgnoreDeleted.Checked
            oPreferences.ArchiveOptions.IgnoreIncomingFolder = cbIgnoreIncoming.Checked
            oPreferences.ArchiveOptions.IgnoreDraftItems = cbIgnoreDraft.Checked
            oPreferences.ArchiveOptions.IgnoreJunkItems = cbIgnoreJunk.Checked
            oPreferences.ArchiveOptions.IgnorePersonalFolder = cbIgnorePersonal.Checked
            oPreferences.ArchiveOptions.IgnoreSentItems = cbIgnoreSend.Checked
            oPreferences.ArchiveOptions.IgnorePersonalFolderName = tbIgnorePersonalFolder.Text
            oPreferences.ArchiveOptions.ArchiveUnread = cbArchiveUnread.Checked
            oPreferences.ArchiveOptions.ArchiveOlderThan = cbArchiveOlderThan.Checked
            oPreferences.ArchiveOptions.ArchiveNewerThan = cbArchiveNewerThan.Checked
            oPreferences.ArchiveOptions.UseLastArchivingDate = cbFromLastArchiving.Checked

            oPreferences.AdminPass = txtAdminPass.Text.ToString()
            oPreferences.AdminName = txtName.Text.ToString()
            oPreferences.AdminEMail = txtEmail.Text.ToString()
            oPreferences.MasterPass = tbMasterPass.Text
            oPreferences.InitialPass = tbInitialPass.Text
            oPreferences.ClpAdmin = tbClpAdmin.Text
            oPreferences.XtensionAttribut = tbextension.Text
            oPreferences.AutoSyncAd2Contact = chkAutoSyncAd2Contact.Checked
            oPreferences.AllowDelegateOpenStore = chkAllowDelegateOpenStore.Checked
            oPreferences.AllowFullAccessOpenStore = chkAllowFullAccessOpenStore.Checked

            oPreferences.ReportOptions.SendLogsPerEmail = chkSendLogsbyMail.Checked
            oPreferences.ReportOptions.Server = tbeMailSrv.Text
            oPreferences.ReportOptions.User = tbeMailUsr.Text
            oPreferences.ReportOptions.Pass = tbeMailPass.Text
            oPreferences.ReportOptions.From = tbeMailFrom.Text
            oPreferences.ReportOptions.To = tbeMailTO.Text
            oPreferences.ReportOptions.Subject = tbeMailSubject.Text
            oPreferences.ReportOptions.Port = Integer.Parse(tbeMailSrvPort.Text)
            oPreferences.ReportOptions.SSL = cbMailUseSSL.Checked
            ' Enabled and SendLogsPerEmail are taken from the same checkbox, so after a save they
            ' are always equal.
            oPreferences.ReportOptions.Enabled = chkSendLogsbyMail.Checked
            oPreferences.ReportOptions.AttachLogFiles = cbAttachLogs.Checked
            oPreferences.ReportOptions.ReportCompact = cbReportOnlyIfErrors.Checked
            oPreferences.CloudOptions.CloudServer = tbCloudServer.Text
            oPreferences.CloudOptions.EmailLogic = tbCloudLogic.Text
            oPreferences.CloudOptions.Password = tbCloudPassword.Text
            oPreferences.CloudOptions.Timeout = numTimeoutCloud.Value
            oPreferences.CloudOptions.UseFBA = cbFBACloud.Checked
            oPreferences.CloudOptions.Username = tbCloudUser.Text
            oPreferences.CloudOptions.UseSSL = cbSSLCloud.Checked
            oPreferences.JournalMailboxOptions.JournalWithStructure = cbJournalStructured.Checked
            oPreferences.JournalMailboxOptions.DefaultFilter = tbDefaultFilter.Text
            oPreferences.JournalMailboxOptions.CleanJournalAfterArchive = cbJournalDeleteNonMailClass.Checked
            oPreferences.JournalMailboxOptions.IgnoreInternalMails = cbJournalIgnoreInternalMails.Checked
            oPreferences.JournalMailboxOptions.InboxPath = tbDefaultInbox.Text
            oPreferences.JournalMailboxOptions.SentPath = tbDefaultSentItems.Text
            ' Splits on spaces, tabs, CR and LF with empty entries removed. Two lines with a blank
            ' line between them give two entries, not three.
            oPreferences.JournalMailboxOptions.InternalDomains = New List(Of String)(tbInternalDomains.Text.Split(New String() {" ", vbTab, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            ' OpenStorageMode was already set from the same buttons above. This If/ElseIf runs
            ' later and so decides the result. With one button checked, both blocks give the same
            ' mode.
            If rbOpenStorageAsync.Checked Then
                oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Asynchron
            ElseIf rbOpenStorageNormal.Checked Then
                oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.Normal
            ElseIf rbOpenStorageOnDemand.Checked Then
                oPreferences.OpenStorageMode = DB.Master.PreferencesData.OpenStoragesMode.OnDemand
            End If
            ' MailStorage picks up the new mode here, before the preferences are saved.
            MailStorage.LoadMode = oPreferences.OpenStorageMode
            oPreferences.MaintenanceDuration = Convert.ToInt32(NumericUpDown1.Value)
            oPreferences.MaxOpenedStorages = numMaxOpenedStorages.Value
            oPreferences.SimulateDelete = cbSimulateDelete.Checked
            ' With impersonation on, the impersonation credentials are copies of the Exchange
            ' user, password and domain assigned above, so later edits to those fields need
            ' another save to reach them. With it off, all three are cleared, which is what makes
            ' InitMe show the box unchecked next time.
            If cbImpersonate.Checked Then
                INI_ImpersonateUser = oPreferences.ExchangeUser
                INI_ImpersonatePass = oPreferences.ExchangePassword
                INI_ImpersonateDomain = oPreferences.ExchangeDomain
            Else
                INI_ImpersonateUser = ""
                INI_ImpersonatePass = ""
                INI_ImpersonateDomain = ""
            End If
            ' The database save comes before the XML file. If XMLWriter throws, the database
            ' already holds the new values while the Catch reports an error.
            MasterDB.Preferences.SavePreferences()
            XMLWriter(gSettings.XmlFilePath)
        Catch ex As Exception
            ' Nothing is saved: drop the half-filled preferences so the stored ones show again.
            Log.Info("Fill: " + ex.ToString())
            ' The user sees only the exception message; the full text goes to the log.
            lblInfo.Text = ex.Message
            MasterDB.Preferences.Refresh()
        End Try
    End Sub
End Class
