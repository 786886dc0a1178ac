Imports System.IO

''' <summary>
''' Base of the portal's pages. Before anything else of a request runs, it sets up the language
''' state every page reads: gSettings.UserLanguage (kept for the session once set, e.g. by the
''' language box of the master page), the clsLanguageStringContainer in modBase.clr for that
''' language, and for a language other than English and German the page's own texts in
''' FormLanguageList (file "&lt;lang&gt;-&lt;page&gt;.xml" in the language folder).
''' </summary>
Public Class BasePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The folder of the language files (&lt;lang&gt;-base.xml, &lt;lang&gt;-&lt;page&gt;.xml).
    ''' </summary>
    Public Const LanguageFolder As String = "~/App_Data/Languages/"

    Protected Overrides Sub OnPreInit(e As EventArgs)
        SetUpLanguage()
        MyBase.OnPreInit(e)
    End Sub

    Private Sub SetUpLanguage()
        If String.IsNullOrEmpty(gSettings.UserLanguage) Then
            ' With no cookie, no accepted browser language and no startup language read yet, the
            ' code is empty: English is used then.
            Dim code As String = modBase.getUserLanguageCode(Request, Response)
            If String.IsNullOrEmpty(code) Then code = "en"
            gSettings.UserLanguage = code.ToLower
        End If
        Dim lang As String = gSettings.UserLanguage
        Dim langDir As String = LanguageDirectory()

        SyncLock modBase.clr
            If Not modBase.clr.ContainsKey(lang) Then
                modBase.clr.Add(lang, New clsLanguageStringContainer(langDir, lang))
            End If
        End SyncLock

        If Not lang.StartsWith("en") AndAlso Not lang.StartsWith("de") Then
            Dim formName As String = Path.GetFileNameWithoutExtension(Request.PhysicalPath).ToLower
            If modBase.CheckLngFiles(langDir, formName, lang) Then
                modBase.LoadFormLanguage(langDir & lang & "-" & formName & ".xml")
            Else
                modBase.FormLanguageList = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The language folder as a physical path ending with a separator, as the language code
    ''' joins file names to it without one.
    ''' </summary>
    Public Function LanguageDirectory() As String
        Dim dir As String = Server.MapPath(LanguageFolder)
        If Not dir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
            dir &= Path.DirectorySeparatorChar
        End If
        Return dir
    End Function

    ''' <summary>
    ''' Mono's Page has no ModelState: the pages' errors go to the page's validators instead, so the
    ''' page's ValidationSummary shows them as before.
    ''' </summary>
    Public Shadows ReadOnly Property ModelState As PageErrors
        Get
            Return New PageErrors(Me)
        End Get
    End Property

    Public Class PageErrors
        Private ReadOnly _page As System.Web.UI.Page
        Public Sub New(page As System.Web.UI.Page)
            _page = page
        End Sub
        Public Sub AddModelError(key As String, errorMessage As String)
            Dim validator As New CustomValidator With {.IsValid = False, .ErrorMessage = errorMessage}
            ' The error stays when a button's postback validates the page after Load.
            AddHandler validator.ServerValidate, Sub(s, args) args.IsValid = False
            _page.Validators.Add(validator)
        End Sub
    End Class

End Class
