Partial Public Class ArchiveConfigPage
    Inherits BasePage

    '''<summary>
    '''lblDefaultFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultFilter As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDefaultFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDefaultFilter As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblDefaultInbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultInbox As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDefaultInbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDefaultInbox As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblDefaultSentItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultSentItems As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDefaultSentItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDefaultSentItems As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbJournalDeleteNonMailClass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbJournalDeleteNonMailClass As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbJournalIgnoreInternalMails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbJournalIgnoreInternalMails As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblInternalDomains control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInternalDomains As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbInternalDomains control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbInternalDomains As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''pnlOffice365 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlOffice365 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderoffice365 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderoffice365 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblCloudServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCloudServer As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbCloudServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbCloudServer As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbFBACloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbFBACloud As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbSSLCloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbSSLCloud As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblInfoCloudServerOutlook control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoCloudServerOutlook As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblInfoCloudserverGMail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoCloudserverGMail As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblCloudLogic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCloudLogic As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbCloudLogic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbCloudLogic As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoCloudLogicAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoCloudLogicAccount As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblInfoCloudLogicUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoCloudLogicUser As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblCloudUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCloudUser As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbCloudUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbCloudUser As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblCloudPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCloudPassword As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbCloudPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbCloudPassword As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblTimeoutCloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTimeoutCloud As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''numTimeoutCloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents numTimeoutCloud As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfo1TimeoutCloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfo1TimeoutCloud As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlRules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlRules As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderRules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderRules As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblRuleInfo1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRuleInfo1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblRuleInfo2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRuleInfo2 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblRuleInfo3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRuleInfo3 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblRuleInfo4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRuleInfo4 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlAdministrator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAdministrator As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderAdministrator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderAdministrator As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblAdminPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAdminPass As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''txtAdminPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAdminPass As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbShowChars control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbShowChars As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblName As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''txtName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtName As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblEMail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEMail As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''txtEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmail As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblMasterPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMasterPass As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbMasterPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbMasterPass As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInitialPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInitialPass As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbInitialPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbInitialPass As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbResyncFolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbResyncFolders As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''chkAllowDelegateOpenStore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowDelegateOpenStore As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbSimulateDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbSimulateDelete As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''chkAllowFullAccessOpenStore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowFullAccessOpenStore As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblCompactDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCompactDays As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''NumCompactDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NumCompactDays As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfoCompactDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoCompactDays As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''chkAutoSyncAd2Contact control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoSyncAd2Contact As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblLastSync control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLastSync As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''RadDatePicker1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadDatePicker1 As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''lblIndexDbFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIndexDbFormat As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cboIndexDbFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cboIndexDbFormat As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''lblExtensionAttribut control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExtensionAttribut As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbextension control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbextension As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''gbAnotherDomain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gbAnotherDomain As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblOtherExchUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOtherExchUser As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbOtherExchUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbOtherExchUser As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbAutodiscover control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbAutodiscover As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblOtherExchPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOtherExchPass As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbOtherExchPass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbOtherExchPass As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblOtherExchDomain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOtherExchDomain As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbOtherExchDomain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbOtherExchDomain As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''gbOptimalLoad control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gbOptimalLoad As Global.Telerik.Web.UI.RadLabel
End Class
