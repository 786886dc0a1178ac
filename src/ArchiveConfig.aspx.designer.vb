Partial Public Class ArchiveConfigPage
    Inherits BasePage

    '''<summary>
    '''cbArchiveRecoverableItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveRecoverableItems As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIgnoreIncoming control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnoreIncoming As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIncomingArchiveSubfolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIncomingArchiveSubfolders As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIgnoreSend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnoreSend As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbSentArchiveSubfolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbSentArchiveSubfolders As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIgnoreJunk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnoreJunk As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIgnoreDraft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnoreDraft As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbIgnorePersonal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnorePersonal As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''tbIgnorePersonalFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbIgnorePersonalFolder As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbCreatePersonalFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbCreatePersonalFolder As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbMarkPersionalItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbMarkPersionalItems As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblPrio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPrio As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbMarkPrio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbMarkPrio As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''lblPrivateHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPrivateHeader As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbPrivateHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbPrivateHeader As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''cbArchiveUnread control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveUnread As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbArchiveNewerThan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveNewerThan As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''ccArchiveNewerRhan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccArchiveNewerRhan As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''cbArchiveOlderThan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveOlderThan As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''ccArchiveOlderThan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccArchiveOlderThan As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''cbFromLastArchiving control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbFromLastArchiving As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblArchiveDelay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblArchiveDelay As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''NumArchiveDelay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NumArchiveDelay As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfoArchiveDelay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoArchiveDelay As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlArchiveExtend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlArchiveExtend As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderArchiveExt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderArchiveExt As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbAddNewMailboxAuto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbAddNewMailboxAuto As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''ccAddNewMaiboxNewer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccAddNewMaiboxNewer As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''lblGroupADFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGroupADFilter1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbGroupADFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbGroupADFilter1 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''rbAddNewMailboxActive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbAddNewMailboxActive As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''lblFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFilter1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbFilter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbFilter1 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbAllowArchiving control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbAllowArchiving As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblGroupADFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGroupADFilter2 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbGroupADFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbGroupADFilter2 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''rbAddNewMailboxInactive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbAddNewMailboxInactive As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''lblFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFilter2 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbFilter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbFilter2 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbAllowRestore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbAllowRestore As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblGroupADFilter3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGroupADFilter3 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbGroupADFilter3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbGroupADFilter3 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''rbAddNewMailboxIgnore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbAddNewMailboxIgnore As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''lblFilter3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblFilter3 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbFilter3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbFilter3 As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbAllowOfflineStorages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbAllowOfflineStorages As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAccount As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''rbDelNever control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbDelNever As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''cbCloseAutomatic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbCloseAutomatic As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbArchiveReports control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveReports As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''rbDelAfterArchive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbDelAfterArchive As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''cbMoveAutomatic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbMoveAutomatic As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbArchiveAppointments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveAppointments As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''rbDelOlderThanDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbDelOlderThanDays As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''tbDelOlderDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDelOlderDays As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbArchiveContacts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveContacts As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''rbDelOlderThan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbDelOlderThan As Global.Telerik.Web.UI.RadRadioButton

    '''<summary>
    '''ccDelOlderThan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ccDelOlderThan As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''cbArchiveTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveTasks As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbArchiveJournal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveJournal As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblDelFailedAfterDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDelFailedAfterDays As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''udDelFailedAfterDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents udDelFailedAfterDays As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfoDelFailedAfterDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoDelFailedAfterDays As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbOutlookIntegratedActivate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbOutlookIntegratedActivate As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblOutlookIntegrationFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOutlookIntegrationFolder As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbOutlookIntegrationFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbOutlookIntegrationFolder As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''pnlJournal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlJournal As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderJournal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderJournal As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbJournalStructured control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbJournalStructured As Global.Telerik.Web.UI.RadCheckBox

End Class
