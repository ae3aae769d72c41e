' The mailbox settings: password, auto-reply, signature, options, directory sources, right-to-left.
Public Class SettingsTests

    <Fact>
    Public Sub ChangePasswordNeedsTheOldOneAndReplacesIt()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' A wrong old password answers 0 with an explanation and changes nothing.
        Dim Wrong As String = Client.Send("Cmd", "CHANGE-PASSWORD", "Password", "wrong", "NewPassword", "changed")
        Assert.Equal("0", WebMailClient.Value(Wrong, "RETURNVALUE"))
        Assert.Contains("the old password was probably wrong", Wrong)
        ' Finally restores alice-secret, because every other test logs alice in with it.
        Try
            Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "CHANGE-PASSWORD", "Password", "alice-secret", "NewPassword", "changed"), "RETURNVALUE"))
            ' Once the password is changed, the old one is refused and the new one logs in.
            Assert.Contains("Invalid Username or Password", New WebMailClient().Send("Cmd", "LOGIN", "Username", "alice@example.com", "Password", "alice-secret"))
            Assert.Equal("1", WebMailClient.Value(New WebMailClient().Send("Cmd", "LOGIN", "Username", "alice@example.com", "Password", "changed"), "RETURNVALUE"))
        Finally
            Client.Send("Cmd", "CHANGE-PASSWORD", "Password", "changed", "NewPassword", "alice-secret")
        End Try
    End Sub

    <Fact>
    Public Sub AutoResponseIsKeptAsSetWhenPermitted()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' The subject's en dash and umlaut must round-trip unchanged.
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "SET-AUTORESPONSE", "Enabled", "1", "Subject", "Absent – zurück Montag", "Body", "Away"), "RETURNVALUE"))
        Dim Reply As String = Client.Send("Cmd", "GET-AUTORESPONSE")
        Assert.Equal("1", WebMailClient.Value(Reply, "ENABLED"))
        Assert.Equal("Absent – zurück Montag", WebMailClient.Value(Reply, "SUBJECT"))
        Assert.Equal("Away", WebMailClient.Value(Reply, "BODY"))
        ' The same command is refused for bob, showing that auto-reply is allowed per mailbox.
        Assert.Contains("not permitted", WebMailClient.LoggedIn("bob").Send("Cmd", "SET-AUTORESPONSE", "Enabled", "1", "Subject", "x", "Body", "y"))
    End Sub

    <Fact>
    Public Sub SignatureComesAsHtmlOrText()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' HTMLFormat=1 gives the signature with <br> line breaks. The plain form, read through
        ' Value, gives CRLF and a bare "&".
        Assert.Contains("<br>", WebMailClient.Value(Client.Send("Cmd", "GET-AUTOSIGNATURE", "HTMLFormat", "1"), "SIGNATURE"))
        Assert.Equal("Alice Example" & vbCrLf & "Sales & Support", WebMailClient.Value(Client.Send("Cmd", "GET-AUTOSIGNATURE"), "SIGNATURE"))
    End Sub

    <Fact>
    Public Sub MailboxOptionsRoundTripWithinTheAllowList()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' " Theme " is set and "THEME" is read back, so option names are trimmed and matched
        ' without regard to case.
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "SET-MAILBOXOPTION", "Prop", " Theme ", "Val", "dark"), "RETURNVALUE"))
        Assert.Equal("dark", WebMailClient.Value(Client.Send("Cmd", "GET-MAILBOXOPTION", "Prop", "THEME", "Val", "light"), "VALUE"))
        ' An option that was never set returns the Val sent with the request as its default.
        Assert.Equal("light", WebMailClient.Value(Client.Send("Cmd", "GET-MAILBOXOPTION", "Prop", "calendarview", "Val", "light"), "VALUE"))
        ' A name outside the allowed options is refused.
        Assert.Contains("Invalid option", Client.Send("Cmd", "SET-MAILBOXOPTION", "Prop", "password", "Val", "x"))
    End Sub

    <Fact>
    Public Sub DirectorySourcesListLdapOnlyWhereEnabled()
        Dim Alice As String = WebMailClient.LoggedIn("alice").Send("Cmd", "GET-DIRECTORYSOURCES")
        ' Source 1, the Global Address List, is listed for alice, and source 2 appears only where
        ' it is enabled, so bob does not get it.
        Assert.Contains("<ITEM ID=""1""><NAME><![CDATA[Global Address List]]>", Alice)
        Assert.Contains("<ITEM ID=""2"">", Alice)
        Assert.DoesNotContain("<ITEM ID=""2"">", WebMailClient.LoggedIn("bob").Send("Cmd", "GET-DIRECTORYSOURCES"))
    End Sub

    <Fact>
    Public Sub RightToLeftLanguagesComeFromTheSystemOptions()
        ' These call the Request class directly rather than over HTTP. CheckForRTL matches "AR" in
        ' upper case and returns the attribute with a space on each side.
        Assert.True(Request.IsRTL("he"))
        Assert.False(Request.IsRTL("en"))
        Assert.Equal(" dir=""RTL"" ", Request.CheckForRTL("AR"))
    End Sub

End Class
