Partial Public Class MasterPageLayout

    '''<summary>
    '''Head Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents Head As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''verticalMenu-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents verticalMenu As Global.Telerik.Web.UI.RadMenu

    '''<summary>
    '''PageLayoutMaster-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents PageLayoutMaster As Global.Telerik.Web.UI.RadPageLayout

    '''<summary>
    '''topNavigation-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents topNavigation As Global.Telerik.Web.UI.RadNavigation

    '''<summary>
    '''SidebarRadPane-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents SidebarRadPane As Global.Telerik.Web.UI.RadPane

    '''<summary>
    '''Sidebar-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents Sidebar As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''ContentRadPane-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents ContentRadPane As Global.Telerik.Web.UI.RadPane

    '''<summary>
    '''Content-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents Content As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''winManagerMain-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents winManagerMain As Global.Telerik.Web.UI.RadWindowManager

    '''<summary>
    '''winSettings-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents winSettings As Global.Telerik.Web.UI.RadWindow

    '''<summary>
    '''ltSettings-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents ltSettings As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''radlblLang-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents radlblLang As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''RadCbLang-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents RadCbLang As Global.Telerik.Web.UI.RadComboBox

    '''<summary>
    '''radlblSkin-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents radlblSkin As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''RadSkinManager1-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents RadSkinManager1 As Global.Telerik.Web.UI.RadSkinManager

    '''<summary>
    '''winFeedback-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents winFeedback As Global.Telerik.Web.UI.RadWindow

    '''<summary>
    '''Literal2-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents Literal2 As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''FeedbackGoodButton-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackGoodButton As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''FeedbackBadButton-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackBadButton As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''FeedbackGoodBadValidator-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackGoodBadValidator As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''FeedbackSubjectLabel-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackSubjectLabel As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''FeedbackSubjectTextbox-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackSubjectTextbox As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''FeedbackSubjectRequiredFieldValidator-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackSubjectRequiredFieldValidator As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''FeedbackMessageLabel-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackMessageLabel As Global.Telerik.Web.UI.RadLabel

    '''<summary>
    '''FeedbackMessageTextbox-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackMessageTextbox As Global.Telerik.Web.UI.RadTextBox

    '''<summary>
    '''FeedbackMessageRequiredFieldValidator-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackMessageRequiredFieldValidator As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''FeedbackSendButton-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents FeedbackSendButton As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''Script-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldinformationen in Designmodatei (.Designer.vb) in Codedatei verschieben.
    '''</remarks>
    Protected WithEvents Script As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
