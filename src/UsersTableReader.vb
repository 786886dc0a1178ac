' Plain property holder for user settings; its string properties start as String.Empty rather than
' Nothing, and its Booleans start as False.
Imports System.DirectoryServices

Public Class UsersTableReader
    Public Sub New()

    End Sub

    Public Property Usr_id As String = String.Empty
    Public Property Username As String = String.Empty
    Public Property UserAlias As String = String.Empty
    Public Property Language As String = String.Empty
    Public Property ShowForwardPanel As Boolean
    Public Property ShowDateButton As Boolean
    Public Property ShowHideGrpMnu As Boolean
    Public Property ShowOnlyThisGrp As String = String.Empty

End Class
