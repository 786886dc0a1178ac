Imports GALVENO.Archive

''' <summary>
''' clsReplacement fills the "@@" placeholders of a template (alias, storage name, share rule,
''' e-mail logic) from a directory user's fields.
''' </summary>
Public Class ReplacementTests

    Private Shared Function Alice() As User
        Dim user As New User("alice")
        user.Mail = "alice@archive.test"
        user.UserPrincipalName = "alice@archive.test"
        user.givenName = "Alice"
        user.sn = "Archer"
        user.DisplayName = "Alice Archer"
        user.MailNickName = "aarcher"
        user.department = "Sales"
        user.xData(3) = "EU"
        Return user
    End Function

    <Fact>
    Public Sub DirectoryAttributePlaceholdersAreFilledFromTheUser()
        Dim replacement As New clsReplacement()
        Dim user = Alice()

        Assert.Equal("alice@archive.test", replacement.ReplaceTxTVariable(user, "@@mail"))
        ' Text between placeholders is kept as it is, so "@@sn, @@givenName" gives "Archer,
        ' Alice".
        Assert.Equal("Archer, Alice", replacement.ReplaceTxTVariable(user, "@@sn, @@givenName"))
        ' @@sAMAccountName is filled from the name passed to the User constructor, and the literal
        ' text that follows it is copied unchanged.
        Assert.Equal("alice@yourcompany.microsoft.com", replacement.ReplaceTxTVariable(user, "@@sAMAccountName@yourcompany.microsoft.com"))
        Assert.Equal("alice@archive.test", replacement.ReplaceTxTVariable(user, "@@userPrincipalName"))
        Assert.Equal("alice[Alice Archer]_Sales-EU", replacement.ReplaceTxTVariable(user, "@@sAMAccountName[@@displayName]_@@department-@@extensionAttribute3"))
    End Sub

    <Fact>
    Public Sub NamesMatchInAnyCaseAndTheLongestNameWins()
        Dim replacement As New clsReplacement()
        Dim user = Alice()

        ' Names match case-insensitively, so the fully upper-case name still resolves.
        Assert.Equal("alice", replacement.ReplaceTxTVariable(user, "@@SAMACCOUNTNAME"))
        ' @@mailNickName must win over the shorter @@mail, which would otherwise leave "NickName"
        ' behind it.
        Assert.Equal("aarcher", replacement.ReplaceTxTVariable(user, "@@mailNickName"))
        ' Trailing text such as ".old" stays after the replaced value.
        Assert.Equal("alice@archive.test.old", replacement.ReplaceTxTVariable(user, "@@MAIL.old"))
    End Sub

    <Fact>
    Public Sub TextWithoutKnownPlaceholdersIsLeftAsItIs()
        Dim replacement As New clsReplacement()
        Dim user = Alice()

        Assert.Equal("cn=mbx_sales", replacement.ReplaceTxTVariable(user, "cn=mbx_sales"))
        ' An unknown name stays as written, while known names later in the same text are still
        ' filled.
        Assert.Equal("@@nosuchfield and alice@archive.test", replacement.ReplaceTxTVariable(user, "@@nosuchfield and @@mail"))
        ' A bare "@@" with no name after it is left as it is.
        Assert.Equal("Archer@@", replacement.ReplaceTxTVariable(user, "@@sn@@"))
        ' A known field that the user never set becomes empty.
        Assert.Equal("", replacement.ReplaceTxTVariable(user, "@@initials"))
        ' With no user, the text is returned unchanged.
        Assert.Equal("@@mail", replacement.ReplaceTxTVariable(Nothing, "@@mail"))
        Assert.Equal("", replacement.ReplaceTxTVariable(user, ""))
    End Sub

End Class
