' Sends the user's last opened temporary file to the browser as an attachment. Page_Load acts only
' when the gSettings.DownloadFile flag is set, clearing it before DownloadCurrentFile builds a
' download name and streams the file's bytes. An empty name or temp path instead sets a flash
' message and redirects to Default.aspx.
Imports System.Web
Imports Telerik.Web.UI
Imports GALVENO.Archive.DB.OleDb
Imports System.Xml.XPath
Imports GALVENO.Archive.StoragesList

Public Class DownloadPage
    Inherits GALVENO.Archive.BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (gSettings.mySelected_user Is Nothing) Then
            Response.Redirect("logon.aspx", True)
        End If
        If (gSettings.DownloadFile = True) Then
            ' Cleared first: sending the file ends the request (Response.End).
            gSettings.DownloadFile = False
            DownloadCurrentFile()
            Response.Redirect("Default.aspx")
        End If
    End Sub

    Private Sub DownloadCurrentFile()
        Dim strFileName As String = String.Empty
        Try
            If (Not String.IsNullOrEmpty(gSettings.LastOpenedSubject)) Then
                ' The name is the subject with spaces turned to underscores plus the temp file's
                ' extension; if GetCorrectName leaves "Q3 report" unchanged and the temp file is
                ' abc.msg, the result is Q3_report.msg.
                strFileName = Utils.GetCorrectName(gSettings.LastOpenedSubject)
                strFileName = strFileName.Replace(" ", "_")
                strFileName = strFileName & System.IO.Path.GetExtension(gSettings.LastOpenedTempName)
            Else
                strFileName = System.IO.Path.GetFileName(gSettings.LastOpenedTempName)
            End If
        Catch ex As Exception
            ' Fallback after any failure above: the text after the last backslash of the temp
            ' path, so C:\t\abc.msg gives abc.msg.
            strFileName = gSettings.LastOpenedTempName.Substring(gSettings.LastOpenedTempName.LastIndexOf("\") + 1)
            Trace.Warn("Error in DownloadCurrentFile: " & ex.ToString())
        End Try

        If (String.IsNullOrEmpty(strFileName) OrElse String.IsNullOrEmpty(gSettings.LastOpenedTempName)) Then
            Session("flashtype") = "danger"
            Session("flashmessage") = GALVENO.Archive.modBase.clr(gSettings.UserLanguage).ReturnLngString(GALVENO.Archive.clsLanguageStringContainer.LngString.sLngFoundObjects)
            Trace.Warn(String.Format("Error in DownloadCurrentFile: Filename/Tempname is empty. Filename={0}; LastOpenedTempName={1}", If(strFileName, "Nothing"), If(gSettings.LastOpenedTempName, "Nothing")))
            Response.Redirect("Default.aspx")
        Else
            Dim bufferFile() As Byte = IO.File.ReadAllBytes(gSettings.LastOpenedTempName)
            ' Buffered output and headers are cleared so that only the file bytes reach the
            ' client, with a Content-Length equal to their count; Response.End then stops the
            ' request.
            Response.Clear()
            Response.ClearHeaders()
            Response.AddHeader("Content-Type", "Application/octet-stream")
            Response.AddHeader("Content-Length", bufferFile.Length.ToString)
            Response.AddHeader("Content-Disposition", Convert.ToString("attachment; filename=") & strFileName)
            Response.BinaryWrite(bufferFile)
            Response.Flush()
            Response.End()
        End If
    End Sub
End Class
