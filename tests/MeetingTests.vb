' Answers to a meeting invite (ACCEPT-, TENTATIVE-, DECLINE-MEETING) and free/busy.
Public Class MeetingTests

    ' Places alice's invite to bob, a meeting at 15:00 in Paris (14:00 GMT) repeating by Rule, in bob's Inbox.
    Private Shared Sub PlaceInvite(MessageID As String, UID As String, Optional Rule As String = "FREQ=WEEKLY;BYDAY=TU")
        ' The lines are joined with CRLF, and the final empty string ends the message with a CRLF.
        ' The calendar travels as a text/calendar REQUEST attachment named invite.ics.
        Dim Invite As String = String.Join(vbCrLf,
            "From: Alice Example <alice@example.com>", "To: bob@example.com", "Subject: Team meeting", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""b1""", "", "--b1", "Content-Type: text/plain", "", "Please come.", "--b1",
            "Content-Type: text/calendar; method=REQUEST", "Content-Disposition: attachment; filename=""invite.ics""", "",
            "BEGIN:VCALENDAR", "VERSION:2.0", "METHOD:REQUEST", "BEGIN:VEVENT", "UID:" & UID,
            "DTSTART;TZID=Europe/Paris:20270105T150000", "DTEND;TZID=Europe/Paris:20270105T160000", "RRULE:" & Rule, "SUMMARY:Team meeting",
            "ORGANIZER:MAILTO:alice@example.com", "ATTENDEE;PARTSTAT=NEEDS-ACTION:MAILTO:bob@example.com", "END:VEVENT", "END:VCALENDAR", "--b1--", "")
        ' The invite is placed straight into bob's Inbox as <MessageID>.eml, so ACCEPT-MEETING can
        ' find it by that id, folder and attachment name.
        Directory.CreateDirectory(Path.Combine(WebMailClient.DataFolder, "example.com/bob/Inbox"))
        File.WriteAllText(Path.Combine(WebMailClient.DataFolder, "example.com/bob/Inbox/" & MessageID & ".eml"), Invite)
    End Sub

    ' The queued reply to the organiser with that answer.
    Private Shared Function QueuedReply(PartStat As String) As String
        ' Single fails if none or more than one queued message carries that PARTSTAT, so each
        ' answer must queue exactly one reply. The queue is shared across tests, and this depends
        ' on them running one at a time.
        Return Directory.GetFiles(Path.Combine(WebMailClient.DataFolder, "queue")).Select(Function(f) File.ReadAllText(f)).Single(Function(m) m.Contains("PARTSTAT=" & PartStat))
    End Function

    Private Shared Function Busy(Client As WebMailClient, Start As String, Finish As String, Optional ID As String = "", Optional Attendees As String = "bob@example.com") As String
        ' The ID is always sent, even when empty. As the test below shows, "1" means the range
        ' overlaps a meeting and "0" means it does not.
        Return WebMailClient.Value(Client.Send("Cmd", "CHECK-FREEBUSY", "StartDate", Start, "EndDate", Finish, "Attendees", Attendees, "ID", ID), "RETURNVALUE")
    End Function

    <Fact>
    Public Sub InviteIsAnsweredAndShowsInFreeBusy()
        PlaceInvite("invite-1", "meeting-1@example.com")
        Dim Bob As WebMailClient = WebMailClient.LoggedIn("bob")

        ' The first answer finds the invite by message id, folder and attachment file name.
        Assert.Equal("1", WebMailClient.Value(Bob.Send("Cmd", "ACCEPT-MEETING", "ID", "invite-1", "Folder", "/Inbox", "Filename", "invite.ics"), "RETURNVALUE"))
        Dim Accepted As String = QueuedReply("ACCEPTED")
        Assert.Contains("Subject: Accepted: Team meeting", Accepted)
        Assert.Contains("To: alice@example.com", Accepted)

        ' Later answers name the meeting only by its UID, which shows that the accepted meeting is
        ' now found in bob's calendar.
        Assert.Equal("1", WebMailClient.Value(Bob.Send("Cmd", "TENTATIVE-MEETING", "ID", "meeting-1@example.com"), "RETURNVALUE"))
        Assert.Contains("Subject: Tentative: Team meeting", QueuedReply("TENTATIVE"))

        ' With a 60-minute interval, 12:00 to 17:00 gives five slots and one digit per slot.
        Dim Masks As String = Bob.Send("Cmd", "GET-FREEBUSY", "StartDate", "2027-01-05 12:00:00", "EndDate", "2027-01-05 17:00:00", "Interval", "60",
                                       "Attendees", "alice@example.com;bob@example.com;nobody;carol@elsewhere.test")
        Assert.Contains("<ADDRESS><![CDATA[carol@elsewhere.test]]></ADDRESS>", Masks)
        ' Four names yield three masks. The middle one marks slot three, 14:00 to 15:00 GMT (15:00
        ' Paris), with 2 after the tentative answer; the other two are all zeros.
        Assert.Equal({"00000", "00200", "00000"}, Regex.Matches(Masks, "<FREEBUSY>(\d*)</FREEBUSY>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Equal("1", Busy(Bob, "2027-01-05 14:30:00", "2027-01-05 15:30:00"))
        ' The meeting ends at 15:00 GMT, so a range starting exactly then only touches it and is
        ' free.
        Assert.Equal("0", Busy(Bob, "2027-01-05 15:00:00", "2027-01-05 16:00:00"))
        ' carol is outside the domain, so the same hour is free for her.
        Assert.Equal("0", Busy(Bob, "2027-01-05 14:00:00", "2027-01-05 15:00:00", , "carol@elsewhere.test"))
        ' Passing the meeting's own UID as ID leaves that meeting out of the check.
        Assert.Equal("0", Busy(Bob, "2027-01-05 14:00:00", "2027-01-05 15:00:00", "meeting-1@example.com"))

        Assert.Equal("1", WebMailClient.Value(Bob.Send("Cmd", "DECLINE-MEETING", "ID", "meeting-1@example.com"), "RETURNVALUE"))
        Assert.Contains("Subject: Declined: Team meeting", QueuedReply("DECLINED"))
        Assert.Equal("0", Busy(Bob, "2027-01-05 14:00:00", "2027-01-05 15:00:00"))
    End Sub

    <Fact>
    Public Sub StoredMeetingIsExportedWithItsRecurrence()
        ' COUNT=3 limits the weekly rule so that the export can be checked for it.
        PlaceInvite("invite-2", "meeting-2@example.com", "FREQ=WEEKLY;BYDAY=TU;COUNT=3")
        Dim Bob As WebMailClient = WebMailClient.LoggedIn("bob")
        Assert.Equal("1", WebMailClient.Value(Bob.Send("Cmd", "ACCEPT-MEETING", "ID", "invite-2", "Folder", "/Inbox", "Filename", "invite.ics"), "RETURNVALUE"))
        ' The calendar item's id is made by the server, so it is found by scanning bob's Calendar
        ' folder for the item that holds the meeting's UID.
        Dim ItemID As String = Directory.GetFiles(Path.Combine(WebMailClient.DataFolder, "example.com/bob/Calendar")).
            Select(Function(f) Path.GetFileNameWithoutExtension(f)).Single(Function(id) WebMailClient.Stored("example.com/bob/Calendar/" & id & ".item").Contains("UID=meeting-2@example.com"))
        Dim Exported As String = WebMailClient.Value(Bob.Send("Cmd", "GET-APPOINTMENT", "ID", ItemID), "VCALENDAR")
        ' 15:00 in Paris in January is UTC+1, so it is stored and exported as 14:00Z.
        Assert.Contains("DTSTART:20270105T140000Z", Exported)
        Assert.Contains("UID:meeting-2@example.com", Exported)
        ' The exported rule adds INTERVAL=1 and WKST=SU and puts COUNT before BYDAY.
        Assert.Contains("RRULE:FREQ=WEEKLY;INTERVAL=1;COUNT=3;BYDAY=TU;WKST=SU" & vbCrLf, Exported)
        Assert.Contains("ORGANIZER:MAILTO:alice@example.com", Exported)
        Assert.Contains("DTSTART;TZID=Europe/Paris:20270105T150000", WebMailClient.Value(Bob.Send("Cmd", "GET-APPOINTMENT", "ID", ItemID, "TimeZone", "Europe/Paris"), "VCALENDAR"))
        ' New York is UTC-5 in January, so 14:00Z becomes 09:00 local.
        Assert.Contains("DTSTART;TZID=America/New_York:20270105T090000", WebMailClient.Value(Bob.Send("Cmd", "GET-APPOINTMENT", "ID", ItemID, "TimeZone", "America/New_York"), "VCALENDAR"))
    End Sub

    <Fact>
    Public Sub AnswerWithoutInviteSendsNothing()
        Dim Bob As WebMailClient = WebMailClient.LoggedIn("bob")
        Assert.Equal("0", WebMailClient.Value(Bob.Send("Cmd", "ACCEPT-MEETING", "ID", "no-such-meeting"), "RETURNVALUE"))
        ' An existing message id with an attachment name it does not have also answers 0.
        Assert.Equal("0", WebMailClient.Value(Bob.Send("Cmd", "ACCEPT-MEETING", "ID", "invite-1", "Folder", "/Inbox", "Filename", "missing.ics"), "RETURNVALUE"))
    End Sub

End Class
