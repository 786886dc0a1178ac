' Stand-in for Microsoft.Office.Interop.Outlook (see README.md): filled by its issue.
