Partial Public Class ArchiveConfigPage
    Inherits BasePage

    '''<summary>
    '''rbOpenStorageNormal Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents rbOpenStorageNormal As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''rbOpenStorageAsync Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents rbOpenStorageAsync As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''rbOpenStorageOnDemand Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents rbOpenStorageOnDemand As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''lblParameter Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParameter As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderParameters Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlHeaderParameters As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblParamInfo1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblParamInfo2 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo2 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblParamInfo3 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo3 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblParamInfo4 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo4 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbClpAdmin Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbClpAdmin As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblParamInfo5 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo5 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblParamInfo6 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo6 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbClpUser Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbClpUser As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblParamInfo7 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblParamInfo7 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblUsers Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblUsers As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderUsers Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlHeaderUsers As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblAlias Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblAlias As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cboAlias Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cboAlias As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''lstUsers Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lstUsers As Global.Telerik.Web.UI.RadListView

    '''<summary>
    '''pnlReport Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlReport As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderReport Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlHeaderReport As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''chkSendLogsbyMail Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents chkSendLogsbyMail As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbReportOnlyIfErrors Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbReportOnlyIfErrors As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbAttachLogs Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbAttachLogs As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lbleMailSrv Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailSrv As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailSrv Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailSrv As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lbleMailSrvPort Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailSrvPort As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailSrvPort Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailSrvPort As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbMailUseSSL Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbMailUseSSL As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lbleMailUsr Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailUsr As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailUsr Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailUsr As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lbleMailPass Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailPass As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailPass Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailPass As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lbleMailFrom Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailFrom As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailFrom Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailFrom As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoMailFrom Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblInfoMailFrom As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lbleMailTo Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailTo As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailTO Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailTO As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoeMailTo Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblInfoeMailTo As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lbleMailSubject Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lbleMailSubject As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbeMailSubject Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbeMailSubject As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoeMailSubject Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblInfoeMailSubject As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlLogin4eyes Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlLogin4eyes As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeader4Eyes Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlHeader4Eyes As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbActivate4Eyes Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbActivate4Eyes As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''RadListView1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents RadListView1 As Global.Telerik.Web.UI.RadListView

    '''<summary>
    '''pnlRegistration Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlRegistration As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderRegistration Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents pnlHeaderRegistration As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblTextBoxName Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblTextBoxName As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''TextBoxName Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents TextBoxName As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblTextBoxUsers Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblTextBoxUsers As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''TextBoxUsers Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents TextBoxUsers As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblDateTimePicker1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblDateTimePicker1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''DateTimePicker1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents DateTimePicker1 As Global.Telerik.Web.UI.RadDatePicker

    '''<summary>
    '''lblNumericUpDown1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblNumericUpDown1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''NumericUpDown1 Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents NumericUpDown1 As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblTextBoxSerial Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblTextBoxSerial As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''TextBoxSerial Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents TextBoxSerial As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbIsProviderLicense Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbIsProviderLicense As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblProviderLicense Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblProviderLicense As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblCustomerID Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblCustomerID As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbCustomerID Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbCustomerID As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblWebCode Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblWebCode As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbWebCode Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents tbWebCode As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''btConnectPortal Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents btConnectPortal As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btChangePortal Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents btChangePortal As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''cbIsCIPVerified Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbIsCIPVerified As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbAllInsideCICloudPortal Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbAllInsideCICloudPortal As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbUseOauth Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbUseOauth As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbLicenceFromCICloudPortal Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents cbLicenceFromCICloudPortal As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''bcCmdlet Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents bcCmdlet As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''lblGobalInfo Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generierte Eigenschaft.
    '''Zum Ändern verschieben Sie die Deklaration der Eigenschaft vom Designer in die Codedateien.
    '''</remarks>
    Protected WithEvents lblGobalInfo As Global.Telerik.Web.UI.RadLabel

End Class
