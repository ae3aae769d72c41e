' ADD-APPOINTMENT, EDIT-APPOINTMENT and GET-APPOINTMENT (iCalendar export).
Public Class AppointmentTests

    ''' <summary>
    ''' Prepends the GET-APPOINTMENT command to the given name/value pairs and returns only the text
    ''' of the reply's VCALENDAR element.
    ''' </summary>
    Private Shared Function VCal(Client As WebMailClient, ParamArray NamesAndValues() As String) As String
        Return WebMailClient.Value(Client.Send({"Cmd", "GET-APPOINTMENT"}.Concat(NamesAndValues).ToArray()), "VCALENDAR")
    End Function

    <Fact>
    Public Sub AllDayAppointmentIsExportedWithDatesOnly()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        ' StartTime and FinishTime are both midnight, and AllDayEvent=1 marks the appointment as
        ' all-day; the reply's UID is the id used to fetch the appointment again.
        Dim UID As String = WebMailClient.Value(Client.Send("Cmd", "ADD-APPOINTMENT", "Subject", "Holiday", "StartTime", "2026-12-24 00:00:00", "FinishTime", "2026-12-25 00:00:00", "AllDayEvent", "1"), "UID")
        Dim Exported As String = VCal(Client, "ID", UID)
        ' The trailing CRLF proves that the all-day start is written as a bare date, with no time
        ' part and no Z suffix, and that nothing follows the date on that line.
        Assert.Contains("DTSTART:20261224" & vbCrLf, Exported)
        Assert.Contains("DTEND:20261225" & vbCrLf, Exported)
        Assert.Contains("UID:" & UID, Exported)
    End Sub

    <Fact>
    Public Sub AppointmentIsExportedEditedAndExportedInAZone()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        Dim Added As String = Client.Send("Cmd", "ADD-APPOINTMENT", "Subject", "Réunion", "Location", "Room 2", "StartTime", "2026-12-21 09:00:00", "FinishTime", "2026-12-21 10:00:00",
                                          "Sensitivity", "2", "ReminderSet", "1", "ReminderMinutes", "15")
        Dim UID As String = WebMailClient.Value(Added, "UID")
        Assert.Equal("1", WebMailClient.Value(Added, "RETURNVALUE"))
        Dim Exported As String = VCal(Client, "ID", UID)
        ' No TimeZone is sent, so the 09:00 StartTime comes back unchanged as UTC with the Z
        ' suffix.
        Assert.Contains("DTSTART:20261221T090000Z", Exported)
        ' The UTF-8 bytes of "é" are C3 A9, so the non-ASCII subject is written in
        ' quoted-printable as =C3=A9.
        Assert.Contains("SUMMARY;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:R=C3=A9union", Exported)
        Assert.Contains("CLASS:PRIVATE", Exported)
        Assert.Contains("BEGIN:VALARM" & vbCrLf & "TRIGGER:-PT15M", Exported)

        ' The edit sends only Location; the CLASS check at the end shows that Sensitivity 2
        ' survives an edit that does not name it.
        Assert.Equal("1", WebMailClient.Value(Client.Send("Cmd", "EDIT-APPOINTMENT", "ID", UID, "Location", "Room 5"), "RETURNVALUE"))
        Exported = VCal(Client, "ID", UID, "TimeZone", "Europe/Paris")
        Assert.Contains("LOCATION:Room 5", Exported)
        Assert.Contains("BEGIN:VTIMEZONE" & vbCrLf & "TZID:Europe/Paris", Exported)
        ' Paris is UTC+1 in December, so 09:00Z is exported as 10:00 local time, and a VTIMEZONE
        ' block naming the zone comes before the event.
        Assert.Contains("DTSTART;TZID=Europe/Paris:20261221T100000", Exported)
        Assert.Contains("CLASS:PRIVATE", Exported)
    End Sub

    <Fact>
    Public Sub UnknownOrUnsafeAppointmentIdsAreNotFound()
        Dim Client As WebMailClient = WebMailClient.LoggedIn("alice")
        Assert.Equal("0", WebMailClient.Value(Client.Send("Cmd", "GET-APPOINTMENT", "ID", "nope"), "RETURNVALUE"))
        Assert.Equal("0", WebMailClient.Value(Client.Send("Cmd", "EDIT-APPOINTMENT", "ID", "nope", "Location", "x"), "RETURNVALUE"))
        ' A relative path that reaches toward another mailbox is answered like an unknown id, with
        ' 0.
        Assert.Equal("0", WebMailClient.Value(Client.Send("Cmd", "GET-APPOINTMENT", "ID", "../bob/Calendar/x"), "RETURNVALUE"))
    End Sub

End Class
