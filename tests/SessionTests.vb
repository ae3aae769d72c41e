' LOGIN, the session gate, BATCH and the dispatcher, over HTTP against the started page.
Public Class SessionTests

    <Fact>
    Public Sub LoginAnswersOneAndKeepsTheSession()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' After login, an unknown command gets "Unknown command" rather than a TIMEOUT reply,
        ' which shows that the session cookie was kept.
        Assert.Contains("Unknown command", Client.Send("Cmd", "NOPE"))
    End Sub

    <Fact>
    Public Sub LoginRefusesWrongOrEmptyPasswordAndUnlicensedSync()
        Dim Client As New WebMailClient()
        Assert.Contains("Invalid Username or Password", Client.Send("Cmd", "LOGIN", "Username", "alice@example.com", "Password", "wrong"))
        Assert.Contains("Invalid Username or Password", Client.Send("Cmd", "LOGIN", "Username", "alice@example.com", "Password", ""))
        ' A username missing either its domain or its local part is refused even with the right
        ' password.
        For Each Username As String In {"alice", "@example.com", "alice@"}
            Assert.Contains("Invalid Username or Password", Client.Send("Cmd", "LOGIN", "Username", Username, "Password", "alice-secret"))
        Next
        ' Correct credentials with Client=MESYNC give RETURNVALUE 5 and the license message
        ' instead of a login.
        Dim Sync As String = Client.Send("Cmd", "LOGIN", "Username", "alice@example.com", "Password", "alice-secret", "Client", "MESYNC")
        Assert.Equal("5", WebMailClient.Value(Sync, "RETURNVALUE"))
        Assert.Contains("The license for this software prevents access", Sync)
    End Sub

    <Fact>
    Public Sub CommandsNeedALoginFromThisSite()
        ' A fresh client with no session gets the TIMEOUT schema.
        Assert.Contains("SCHEMA=""TIMEOUT""", New WebMailClient().Send("Cmd", "GET-AUTOSIGNATURE"))
        Dim Client As New WebMailClient()
        ' Credentials sent alongside a command let that request through without a prior LOGIN.
        Assert.Contains("<SIGNATURE>", Client.Send("Cmd", "GET-AUTOSIGNATURE", "Username", "alice@example.com", "Password", "alice-secret"))
        Assert.Contains("Invalid Username or Password", Client.Send("Cmd", "GET-AUTOSIGNATURE", "Username", "alice@example.com", "Password", "wrong"))
        ' After the failed attempt, a bare command again gets TIMEOUT.
        Assert.Contains("SCHEMA=""TIMEOUT""", Client.Send("Cmd", "GET-AUTOSIGNATURE"))
    End Sub

    <Fact>
    Public Sub CrossSiteRequestsTimeOut()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' An Origin equal to the page's own scheme, host and port is accepted. Any other origin
        ' times out even though the session is valid.
        Assert.Contains("<SIGNATURE>", Client.SendFrom(New Uri(WebMailClient.Url).GetLeftPart(UriPartial.Authority), "Cmd", "GET-AUTOSIGNATURE"))
        Assert.Contains("SCHEMA=""TIMEOUT""", Client.SendFrom("http://elsewhere.example", "Cmd", "GET-AUTOSIGNATURE"))
    End Sub

    <Fact>
    Public Sub BatchRunsEachLineWithItsOwnVariables()
        ' Each CRLF-separated batch line is a query string run as its own command. The outer Val
        ' is not seen by either line, and the first line's Val does not carry over to the second.
        Dim Reply As String = WebMailClient.LoggedIn("alice").Send("Cmd", "BATCH", "Val", "outer",
            "Batch", "Cmd=GET-MAILBOXOPTION&Prop=never-set&Val=first" & vbCrLf & "Cmd=GET-MAILBOXOPTION&Prop=never-set")
        ' LENGTH counts the batch lines, here 2.
        Assert.Contains("LENGTH=""2""", Reply)
        Assert.Equal(2, Regex.Matches(Reply, "METHOD=""GET-MAILBOXOPTION""").Count)
        Assert.Contains("<VALUE>first</VALUE>", Reply)
        ' The second line has no Val and the option was never set, so its value is empty.
        Assert.Contains("<VALUE></VALUE>", Reply)
    End Sub

End Class
