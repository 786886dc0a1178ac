' Lists the mail storages of the signed-in user in a grid whose headers are in the user's
' language. Page_Load redirects visitors with no selected user, sets up the grid columns through
' setLanguage, then has ShowData read the Storages table over the master database connection and
' bind the rows. SetBytesToMB converts a byte count to whole megabytes.
Imports GALVENO.Archive.DB.OleDb
Partial Public Class InformationPage
    Inherits BasePage
    Dim da As OleDbDataAdapter
    Dim dt As DataTable
    Dim totalSs As Long
    Dim totalIs As Long
    Dim StCnt As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (gSettings.mySelected_user Is Nothing) Then
            Response.Redirect("Default.aspx", True)
        End If
        setLanguage()
        ShowData(CLng(gSettings.mySelected_user.ExchangeID))
    End Sub

    Public Sub ShowData(UserId As Long)
        Try
            Dim sqlText As String = String.Empty
            ' For a Long, Nothing equals 0, so both tests check for zero; a zero UserId selects
            ' every storage, and any other value selects only the rows whose UserPreferencesID
            ' matches.
            If UserId = Nothing Or UserId = 0 Then
                sqlText = "select * from Storages Order by name DESC"
            Else
                sqlText = "select * from Storages Where UserPreferencesID = ? Order by name DESC"
            End If
            Dim conx As OleDbConnection = modBase.MasterDB.GetConnection()
            da = New OleDbDataAdapter(sqlText, conx)
            ' OleDb binds parameters by position to the ? marker, so the name given here plays no
            ' part in the match.
            If UserId <> 0 Then da.SelectCommand.Parameters.AddWithValue("UserPreferencesID", UserId)
            Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(da)
            dt = New DataTable("StorageInfo")
            da.Fill(dt)
            ' Clearing the source, setting the new table and calling Rebind makes the grid show
            ' the freshly filled rows; on any failure the error is traced and the grid keeps its
            ' previous data.
            Me.RadGrid1.DataSource = Nothing
            Me.RadGrid1.DataSource = dt
            Me.RadGrid1.Rebind()

        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("ShowData failed for user " & UserId.ToString() & ": " & ex.ToString())
        End Try
    End Sub

    Protected Sub setLanguage()
        Me.lblStoragesInfo.Text = "Information about your storages."
        RadToolBar1.FindButtonByCommandName("close").Text = "Close"
        ' The first three columns (closed flag, ID and user ID) are hidden; the grid must have at
        ' least nine columns, or the index lookups below throw.
        RadGrid1.Columns(0).Visible = False
        RadGrid1.Columns(1).Visible = False
        RadGrid1.Columns(2).Visible = False
        RadGrid1.Columns(0).HeaderText = "Closed"
        RadGrid1.Columns(1).HeaderText = "ID"
        RadGrid1.Columns(2).HeaderText = "UserpreferencesID"
        RadGrid1.Columns(3).HeaderText = "Name"
        RadGrid1.Columns(4).HeaderText = "Storagesize"
        RadGrid1.Columns(5).HeaderText = "Indexsize"
        RadGrid1.Columns(6).HeaderText = "Last writetime"
        RadGrid1.Columns(7).HeaderText = "Description"
        RadGrid1.Columns(8).HeaderText = "Path"
        ' English headers stay unless the language code does not start with "en": "de-CH" gets the
        ' German texts, and any other code, such as "fr", looks up each header in
        ' FormLanguageList.
        If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
            If gSettings.UserLanguage.ToLower.StartsWith("de") Then
                Me.lblStoragesInfo.Text = "Archiv Informationen."
                RadToolBar1.FindButtonByCommandName("close").Text = "Schliessen"
                RadGrid1.Columns(0).HeaderText = "Geschlossen"
                RadGrid1.Columns(1).HeaderText = "ID"
                RadGrid1.Columns(2).HeaderText = "Benutzer ID"
                RadGrid1.Columns(3).HeaderText = "Name"
                RadGrid1.Columns(4).HeaderText = "Speicher-Größe"
                RadGrid1.Columns(5).HeaderText = "Index-Größe"
                RadGrid1.Columns(6).HeaderText = "Letzter Schreibzugriff"
                RadGrid1.Columns(7).HeaderText = "Beschreibung"
                RadGrid1.Columns(8).HeaderText = "Pfad"
            Else
                Me.lblStoragesInfo.Text = GetLngValue(FormLanguageList, "lblStorageInformation")
                RadToolBar1.FindButtonByCommandName("close").Text = GetLngValue(FormLanguageList, "lblClose")
                RadGrid1.Columns(0).HeaderText = GetLngValue(FormLanguageList, "lblClosed")
                RadGrid1.Columns(1).HeaderText = GetLngValue(FormLanguageList, "lblID")
                RadGrid1.Columns(2).HeaderText = GetLngValue(FormLanguageList, "lblUserpreferencesID")
                RadGrid1.Columns(3).HeaderText = GetLngValue(FormLanguageList, "lblName")
                RadGrid1.Columns(4).HeaderText = GetLngValue(FormLanguageList, "lblStoragesize")
                RadGrid1.Columns(5).HeaderText = GetLngValue(FormLanguageList, "lblIndexsize")
                RadGrid1.Columns(6).HeaderText = GetLngValue(FormLanguageList, "lblLastWritetime")
                RadGrid1.Columns(7).HeaderText = GetLngValue(FormLanguageList, "lblDescription")
                RadGrid1.Columns(8).HeaderText = GetLngValue(FormLanguageList, "lblPath")
            End If
        End If
    End Sub

    'setzt Bytes auf MB um.
    Public Function SetBytesToMB(ByVal Bytes As Object) As Long
        Dim myLong As Long
        Try
            ' Late-bound division followed by rounding into a Long, so 3,145,728 bytes gives 3 and
            ' 1,572,864 bytes (1.5 MB) rounds to 2; any value the division rejects returns 0.
            myLong = Bytes / 1024 / 1024
            Return myLong
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
