Option Explicit On

Imports ADODB
Imports GALVENO.Archive.DB.Master

''' <summary>
''' Class to represent Archive Table
''' </summary>
''' <remarks></remarks>
Partial Public Class MailMergeTable
    Implements DB.IDbTable(Of MailMergeData)

End Class
