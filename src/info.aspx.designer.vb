Option Strict On
Option Explicit On


Partial Public Class InformationPage

    '''<summary>
    '''Steuerelement lblStoragesInfo.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents lblStoragesInfo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Steuerelement RadAjaxManager1.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager

    '''<summary>
    '''Steuerelement RadAjaxLoadingPanel1.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadAjaxLoadingPanel1 As Global.Telerik.Web.UI.RadAjaxLoadingPanel

    '''<summary>
    '''Steuerelement RadSplitter2.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadSplitter2 As Global.Telerik.Web.UI.RadSplitter

    '''<summary>
    '''Steuerelement RadPane3.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadPane3 As Global.Telerik.Web.UI.RadPane

    '''<summary>
    '''Steuerelement RadToolBar1.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadToolBar1 As Global.Telerik.Web.UI.RadToolBar

    '''<summary>
    '''Steuerelement RadPane4.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadPane4 As Global.Telerik.Web.UI.RadPane

    '''<summary>
    '''Steuerelement RadGrid1.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designer-Datei in eine Code-Datei.
    '''</remarks>
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
End Class
