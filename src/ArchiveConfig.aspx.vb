Option Strict On
Option Explicit On

Imports HtmlAgilityPack
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Web.UI.WebControls

Partial Public Class ArchiveConfigPage
	Inherits BasePage

End Class
