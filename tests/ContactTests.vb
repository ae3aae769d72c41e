' ADD-CONTACT and EDIT-CONTACT: the mailbox's Contacts folder and the user's own directory entry.
Public Class ContactTests

    <Fact>
    Public Sub ContactIsAddedThenEdited()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' No ID is sent, so the server makes one and returns it as UID.
        Dim Added As String = Client.Send("Cmd", "ADD-CONTACT", "FirstName", "Jo", "LastName", "Smith", "Email", "jo@smith.test")
        Dim UID As String = WebMailClient.Value(Added, "UID")
        Assert.Equal("1", WebMailClient.Value(Added, "RETURNVALUE"))
        Assert.NotEqual("0", WebMailClient.Value(Added, "MODIFIEDDATE"))
        ' The display name is built from the first and last names, "Jo" + " " + "Smith", and is
        ' stored in the item file named by the returned UID.
        Assert.Contains("PR_DISPLAY_NAME=Jo Smith", WebMailClient.Stored("example.com/alice/Contacts/" & UID & ".item"))
        ' The edit sends only PhoneW. The next checks show that it is stored as the office number
        ' and that the email from the add is kept.
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "EDIT-CONTACT", "ID", UID, "PhoneW", "555 1234"), "RETURNVALUE"))
        Dim Item As String = WebMailClient.Stored("example.com/alice/Contacts/" & UID & ".item")
        Assert.Contains("PR_OFFICE_TELEPHONE_NUMBER=555 1234", Item)
        Assert.Contains("PR_EMAIL_ADDRESS=jo@smith.test", Item)
    End Sub

    <Fact>
    Public Sub ContactsAreRefusedForBadAddressesIdsAndOtherMailboxes()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' An address with a non-ASCII character is refused before anything is stored.
        Assert.Contains("invalid characters", Client.Send("Cmd", "ADD-CONTACT", "Email", "jö@smith.test"))
        ' Ids containing a slash, ids of 300 characters, bracketed ids that name another user, and
        ' a URI aimed at bob's Contacts are all refused; only the overlong id answers with a plain
        ' 0.
        Assert.Contains("Access Denied", Client.Send("Cmd", "ADD-CONTACT", "ID", "a/b", "FirstName", "x"))
        Assert.Equal("0", WebMailClient.Value(Client.Send("Cmd", "ADD-CONTACT", "ID", New String("a"c, 300), "FirstName", "x"), "RETURNVALUE"))
        Assert.Contains("Access Denied", Client.Send("Cmd", "ADD-CONTACT", "ID", "[bob]", "FirstName", "x"))
        Assert.Contains("Access Denied", Client.Send("Cmd", "ADD-CONTACT", "URI", "MAIL://example.com/bob/Contacts", "FirstName", "x"))
    End Sub

    <Fact>
    Public Sub OwnEntryIsPublishedThenWithdrawn()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' The bracketed id "[Alice]" is accepted for alice while "[bob]" is denied above, and
        ' Publish=1 writes her entry to the domain's directory folder.
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "ADD-CONTACT", "ID", "[Alice]", "FullName", "Alice Example", "Email", "alice@example.com", "Publish", "1"), "RETURNVALUE"))
        Assert.Contains("EMAIL=alice@example.com", WebMailClient.Stored("example.com/directory/[Alice].txt"))
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "EDIT-CONTACT", "ID", "[Alice]", "Publish", "0"), "RETURNVALUE"))
        ' Stored gives "" for a missing file, so Publish=0 leaves no entry text behind.
        Assert.Equal("", WebMailClient.Stored("example.com/directory/[Alice].txt"))
    End Sub

End Class
