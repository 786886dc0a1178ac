Option Strict On
Option Explicit On

Imports CI.Database
Imports CI.Utilities

Partial Public Class ArchiveConfigPage
    Inherits BasePage

    Public Sub New()
        Changed = False
    End Sub

    '''<summary>
    '''lblInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlNoMaster control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlNoMaster As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''RadLabel1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadLabel1 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''RadLabel2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadLabel2 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlConfigureFirst control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlConfigureFirst As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''RadLabel3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadLabel3 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''RadLabel4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadLabel4 As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''pnlExchange control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlExchange As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderExchange control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderExchange As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblConfigureExchange control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblConfigureExchange As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbNoOwnExchange control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbNoOwnExchange As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbNoOwnAD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbNoOwnAD As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblExchangeHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExchangeHeader As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblExchangeServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExchangeServer As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbExchangeServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbExchangeServer As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbUseVirtualServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbUseVirtualServer As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''tbVirtualServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbVirtualServer As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoVirtualServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoVirtualServer As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbMultiServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbMultiServer As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblExchangeVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExchangeVersions As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''rbExchange2003 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbExchange2003 As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''tbEx2k3ext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEx2k3ext As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbFBA2003 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbFBA2003 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbUseSSL2003 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbUseSSL2003 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''rbExchange2007 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbExchange2007 As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''tbEx2k7ext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEx2k7ext As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbFBA2007 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbFBA2007 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbUseSSL2007 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbUseSSL2007 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''rbExchange2010 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbExchange2010 As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''tbEx2k10ext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEx2k10ext As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbFBA2010 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbFBA2010 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''cbUseSSL2010 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbUseSSL2010 As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUser As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbUser As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPassword As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbPassword As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblDomain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDomain As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDomain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDomain As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''gbServiceMailbox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gbServiceMailbox As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblEWSMail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEWSMail As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbEWSMail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEWSMail As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblinfoEWSMail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblinfoEWSMail As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblEWSServerURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEWSServerURL As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbEWSServerUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEWSServerUrl As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoEWSServerUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoEWSServerUrl As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblEWSSettingsUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEWSSettingsUrl As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbEWSSettingsUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbEWSSettingsUrl As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblInfoEWSSettingsURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoEWSSettingsURL As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblDefaultStoragePath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultStoragePath As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDefaultStoragePath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDefaultStoragePath As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblDefaultClosedStoragePath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultClosedStoragePath As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbDefaultClosedStoragePath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbDefaultClosedStoragePath As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lbLogsPath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbLogsPath As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbLogsPath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbLogsPath As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''pnlArchive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlArchive As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlHeaderArchive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHeaderArchive As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''rbChooseMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbChooseMode As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lblMaxArchiveSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaxArchiveSize As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''tbMaxArchiveSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbMaxArchiveSize As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''lblinfoMaxArchiveSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblinfoMaxArchiveSize As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblMaxArchiveSizeLimit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaxArchiveSizeLimit As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbImpersonate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbImpersonate As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''lblExchangeTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExchangeTimeout As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''numExchangeTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents numExchangeTimeout As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfoExchangeTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoExchangeTimeout As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''lblMaxOpenedStorages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaxOpenedStorages As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''numMaxOpenedStorages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents numMaxOpenedStorages As Global.Telerik.Web.UI.RadNumericTextBox

    '''<summary>
    '''lblInfoMaxOpenedStorages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInfoMaxOpenedStorages As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''cbArchiveOnlyFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbArchiveOnlyFolder As Global.Telerik.Web.UI.RadCheckBox

    '''<summary>
    '''tbArchiveOnlyFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbArchiveOnlyFolder As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''cbIgnoreDeleted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cbIgnoreDeleted As Global.Telerik.Web.UI.RadCheckBox

End Class
