Imports System.Reflection

''' <summary>
''' Fills the "@@" placeholders of a template (alias, storage name, share rule, e-mail logic) from
''' a directory user. A placeholder is "@@" and a directory attribute name, in any case:
''' @@mail, @@sn, @@givenName, @@sAMAccountName, @@userPrincipalName, @@displayName, …,
''' @@extensionAttribute1 to 15, or any other text field of User by its name. The longest known
''' name wins, so "@@sAMAccountName@company.com" fills the account name and keeps the domain.
''' Placeholders with an unknown name stay as written; an empty field gives "".
''' </summary>
Public Class clsReplacement

    Private Shared ReadOnly _fields As List(Of KeyValuePair(Of String, Func(Of User, String))) = BuildFields()

    Public Function ReplaceTxTVariable(ByVal user As User, ByVal template As String) As String
        If String.IsNullOrEmpty(template) OrElse user Is Nothing Then Return template

        Dim result As New StringBuilder(template.Length)
        Dim pos As Integer = 0
        Do
            Dim at As Integer = template.IndexOf("@@", pos, StringComparison.Ordinal)
            If at < 0 Then Exit Do
            result.Append(template, pos, at - pos)
            Dim field As KeyValuePair(Of String, Func(Of User, String)) = FindField(template, at + 2)
            If field.Key Is Nothing Then
                result.Append("@@")
                pos = at + 2
            Else
                result.Append(If(field.Value(user), String.Empty))
                pos = at + 2 + field.Key.Length
            End If
        Loop
        result.Append(template, pos, template.Length - pos)
        Return result.ToString
    End Function

    Private Shared Function FindField(template As String, start As Integer) As KeyValuePair(Of String, Func(Of User, String))
        For Each field In _fields
            If template.Length - start >= field.Key.Length _
                AndAlso String.Compare(template, start, field.Key, 0, field.Key.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return field
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Every readable text property of User under its own name, the directory names that User
    ''' keeps under another name, and the extension attributes; longest name first.
    ''' </summary>
    Private Shared Function BuildFields() As List(Of KeyValuePair(Of String, Func(Of User, String)))
        Dim fields As New List(Of KeyValuePair(Of String, Func(Of User, String)))
        For Each p As PropertyInfo In GetType(User).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If p.PropertyType Is GetType(String) AndAlso p.CanRead AndAlso p.GetIndexParameters().Length = 0 Then
                Dim prop As PropertyInfo = p
                fields.Add(New KeyValuePair(Of String, Func(Of User, String))(p.Name, Function(u) CStr(prop.GetValue(u, Nothing))))
            End If
        Next
        fields.Add(New KeyValuePair(Of String, Func(Of User, String))("sAMAccountName", Function(u) u.Login))
        fields.Add(New KeyValuePair(Of String, Func(Of User, String))("streetAddress", Function(u) u.streetAdress))
        For i As Integer = 1 To 15
            Dim index As Integer = i
            fields.Add(New KeyValuePair(Of String, Func(Of User, String))("extensionAttribute" & index, Function(u) u.xData(index)))
        Next
        fields.Sort(Function(a, b) b.Key.Length.CompareTo(a.Key.Length))
        Return fields
    End Function

End Class
