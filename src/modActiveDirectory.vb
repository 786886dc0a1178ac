Imports System.DirectoryServices

Module modActiveDirectory

  Public Function GetDomainName() As String

    Dim sDom As String = System.Security.Principal.WindowsIdentity.GetCurrent.Name
    TraceUtils.WriteLine("xdom: " & sDom)
    ' Keeps the text before the first backslash, so "CORP\svc" gives "CORP". An identity without
    ' a domain (a local account, every account under Mono) gives "".
    sDom = Mid(sDom, 1, Math.Max(InStr(sDom, "\") - 1, 0))
    Return sDom
  End Function

  Public Function AuthenticateUser(ByVal strDomain As String, ByVal strLoginName As String, ByVal strPassword As String) As Boolean

    Dim blnReturn As Boolean = False
    Try
      TraceUtils.WriteLine("sdom: " & strDomain)
      ' Mono binds simply, not with Negotiate as Windows does: the directory takes a bare login name
      ' then only as name@domain, the domain being the DC= parts of the path.
      If strLoginName.IndexOfAny({"\"c, "@"c}) < 0 AndAlso strDomain.ToUpper.Contains("DC=") Then
        strLoginName &= "@" & String.Join(".", strDomain.Substring(strDomain.ToUpper.IndexOf("DC=")).Split(","c).Select(Function(p) p.Trim.Substring(3)))
      End If
      Using objDirEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & strDomain, strLoginName, strPassword)

      Using objSearcher As New System.DirectoryServices.DirectorySearcher(objDirEntry)
      objSearcher.PageSize = 9000

      Dim objResult As System.DirectoryServices.SearchResult = objSearcher.FindOne()
      End Using
      End Using

      ' The outcome depends only on FindOne not throwing. Any exception, including network errors,
      ' gives False.
      blnReturn = True
    Catch ex As Exception
      blnReturn = False
    End Try

    Return blnReturn

  End Function

End Module
