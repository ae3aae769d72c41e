' Builds iCalendar text for a stored appointment, writes appointment items into the store, and
' maps an SMTP address to a local mailbox through the address map. GetAppointmentAsVCal reads the
' item's properties through the caller's StoreItem. If the item already holds vCalendar text, it
' patches that text in place; otherwise it builds a new calendar. CreateAppointmentItem and
' UpdateAppointmentItem follow the same order: CreateItem must return 1 before any SetProperty,
' SetAppointmentProperties fills the fields, Save commits them, and the modified date is read back
' only after a successful save. GetLocalMailbox depends on the shared gPostoffice value to pick
' the account it queries.
Imports System.Text
Imports CylaTia.Store
Imports CylaTia.Appointments
Imports System.Security.Cryptography
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Web.UI
Imports System.Web
Imports System.Data
Imports CylaTia.Administration
Imports System.Text.RegularExpressions
Imports ARPDev

Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The recurrence code compares the adjusted day-of-week mask with this value. A type 1 pattern
    ''' whose mask equals it is rewritten as type 0 with no interval.
    ''' </summary>
    Const DOW_MASK_WEEKDAY As Long = 62 ' CDO Weekdays as day of week mask
    '------------------------------------------------------------------------------------
    ' Build an appointment as an iCal string
    '------------------------------------------------------------------------------------
    Private Function GetAppointmentAsVCal( _
                    ByVal ItemID As String, _
                    ByVal UID As String, _
                    ByVal Method As String, _
                    ByVal OrganizerEMail As String, _
                    ByVal oLocalStartTime As Date, _
                    ByVal oLocalFinishTime As Date, _
                    ByVal Location As String, _
                    ByVal Summary As String, _
                    ByVal Description As String, _
                    ByVal GMTOffset As Long, _
                    ByVal ReminderSet As String, _
                    ByVal sReminderMinutesBeforeStart As String, _
                    Optional ByRef oStoreItem As StoreItem = Nothing, _
                    Optional ByVal GetUnicode As Boolean = False, _
                    Optional ByVal TimeZone As String = "") As String

        If oStoreItem Is Nothing Then
            Return ""
        End If

        Dim blnAllDayEvent As Boolean
        Dim Attendees As String
        Dim strAttendees As String()
        Dim strICalAttendees As String
        Dim Attendee As String
        Dim ICAL As String
        Dim bUseGMT As Boolean
        Dim DTStart As String
        Dim DTEnd As String
        Dim LastModified As String
        Dim DTStamp As String
        Dim AllDayEvent As String
        Dim ICalClass As String
        Dim ICalImportance As String
        Dim BusyStatus As String
        Dim RecurrenceType As Long
        Dim sRecurrenceRule As String
        Dim ReminderTrigger As String
        Dim RecurrenceVal As Long
        Dim strRecurrenceVal As String
        Dim lngInterval As Long
        Dim lngDayOfWeekMask As Long
        Dim lngDayOfMonth As Long
        Dim lngMonthOfYear As Long
        Dim lngRecurrenceInstance As Long
        Dim lngNoEndDate As Long
        Dim lngOccurrences As Long
        Dim strOccUntil As String
        Dim dtmOccUntil As Date
        Dim strDayOfWeek As String
        Dim dtmStart As Date
        Dim dtmEnd As Date

        bUseGMT = True

        Dim ValidTimeZone As InteropTimeZoneInfo = modTimeZone.GetTimeZonebyID(TimeZone)  ' returns nothing if TimeZone = "-1" (the default)

        ' A zone counts only if the lookup returned one and its DisplayName is non-empty.
        ' Otherwise the times fall back to the GMT form with the "Z" suffix.
        Dim bHaveTimeZone As Boolean = True

        If ValidTimeZone Is Nothing Then
            bHaveTimeZone = False
        End If

        If bHaveTimeZone Then
            If ValidTimeZone.DisplayName.Length <= 0 Then
                bHaveTimeZone = False
            End If
        End If


        Try
            ' If the all-day flag cannot be read, the exception is logged and the item is treated
            ' as timed, so its times get shifted.
            blnAllDayEvent = oStoreItem.GetProperty(ItemID, "PR_BNP_AllDayEvent")
        Catch ex As Exception
            LogException(ex, "CylaTia")
            blnAllDayEvent = False
        End Try

        If blnAllDayEvent = True Then
            'just set the date part - shouldn't be relying on anyone else setting these correctly
            bUseGMT = False
            ' All-day items drop the time of day, which gives midnight. bUseGMT is cleared so the
            ' dates are not written as GMT, and GMTOffset is ignored.
            dtmStart = New Date(oLocalStartTime.Year, oLocalStartTime.Month, oLocalStartTime.Day)
            dtmEnd = New Date(oLocalFinishTime.Year, oLocalFinishTime.Month, oLocalFinishTime.Day)
        Else
            bUseGMT = True
            ' GMTOffset is a count of minutes added to local time to reach GMT. For example, a
            ' local start of 09:00 with GMTOffset -60 gives dtmStart 08:00. A zero offset keeps
            ' the local values.
            If GMTOffset = 0 Then
                dtmStart = oLocalStartTime
                dtmEnd = oLocalFinishTime
            Else
                dtmStart = oLocalStartTime.AddMinutes(GMTOffset)
                dtmEnd = oLocalFinishTime.AddMinutes(GMTOffset)
            End If
        End If

        ' We ideally want to retain most of the original properties
        ' e.g. ORGANIZER, ATTENDEE, VALARM (reminders) for SyncML
        ' and otherwise if viewing local appointment or edited via
        ' webmail, use the properties sent from the client.
        ICAL = ""

        ' This records whether the stored text uses CR/LF or bare LF, so that attendee lines and
        ' alarm blocks spliced into it use the same line ending. A freshly built calendar always
        ' uses CR/LF.
        Dim blnUseCRLF As Boolean = True

        ' Non-empty stored vCalendar text becomes the base that the patch branch edits. Empty text
        ' leads to the branch that builds a minimal calendar from scratch.
        ICAL = oStoreItem.GetProperty(ItemID, "PR_BNP_vCalendar")

        If ICAL.Length = 0 Then
            ' Calendar maybe internal API or generated by another
            ' non-ME system. We need to construct a basic appointment item
            ' This is used for CDO appointments as well
            blnUseCRLF = True
        Else
            ' Strip off any BASE64 encoded items
            ICAL = Left(ICAL, InStr(ICAL, "END:VCALENDAR") + Len("END:VCALENDAR"))

            ' Check we have a CR/LF or just LF
            Dim rgxTestCR As New Regex("^.*\r\n")
            ' Without Multiline, ^ anchors only at the start of the text, so only the first line's
            ' ending decides the newline style for the whole calendar.
            Dim matchTestCR As Match = rgxTestCR.Match(ICAL)
            If matchTestCR.Success Then
                ' Has CR/LF line endings
                blnUseCRLF = True
            Else
                ' Only has LF line endings
                blnUseCRLF = False
            End If
        End If

        strICalAttendees = ""

        Attendees = ""
        ' PR_ATTENDEES is split on ";" and each entry is trimmed. Each non-empty entry becomes one
        ' ATTENDEE line that uses the address as both CN and MAILTO. For example, "a@x; b@y;"
        ' gives two lines, and the empty trailing entry is skipped.
        Attendees = oStoreItem.GetProperty(ItemID, "PR_ATTENDEES")

        If Attendees.Length > 0 Then
            strAttendees = Split(Attendees, ";")
            Dim intAttendee As Integer

            ' Build the Attendee list
            Attendee = ""
            For intAttendee = 0 To UBound(strAttendees)
                Attendee = Trim(strAttendees(intAttendee))
                If Attendee <> "" Then
                    If blnUseCRLF Then
                        strICalAttendees &= "ATTENDEE;CN=" & Attendee & ";ROLE=REQ-PARTICIPANT;RSVP=TRUE:MAILTO:" & Attendee & vbCrLf
                    Else
                        strICalAttendees &= "ATTENDEE;CN=" & Attendee & ";ROLE=REQ-PARTICIPANT;RSVP=TRUE:MAILTO:" & Attendee & vbLf
                    End If
                End If
            Next
        End If

        ' Only Nothing triggers the lookup. An empty string passed by the caller is kept as it is.
        If UID Is Nothing Then
            UID = oStoreItem.GetProperty(ItemID, "PR_BNP_AppointmentUID")
        End If

        If OrganizerEMail Is Nothing Then
            OrganizerEMail = oStoreItem.GetProperty(ItemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS")
        End If

        'Get initial times set for conversion later
        If bHaveTimeZone Then
            ' With a valid zone, the original local times are passed without the "Z" argument,
            ' even for all-day items, whose time of day is not stripped here. Without a zone, the
            ' shifted or date-only values are written with "Z".
            DTStart = modCalendar.GetVCalTimeString(oLocalStartTime, bUseGMT)
            DTEnd = modCalendar.GetVCalTimeString(oLocalFinishTime, bUseGMT)
        Else
            DTStart = modCalendar.GetVCalTimeString(dtmStart, bUseGMT, "Z")
            DTEnd = modCalendar.GetVCalTimeString(dtmEnd, bUseGMT, "Z")
        End If

        ' LAST-MODIFIED and DTSTAMP both take the current UTC time at the moment of the call, not
        ' the item's own modification time.
        LastModified = modCalendar.GetVCalTimeString(Date.UtcNow, True, "Z")

        If Description Is Nothing Then Description = ""
        If Location Is Nothing Then Location = ""
        If Summary Is Nothing Then Summary = ""

        Dim UnicodeBuf() As Byte

        ' The vCalendar text escaping is applied first, so any quoted-printable variant encodes
        ' the already-escaped text.
        Summary = EncodeVTextField(Summary)
        Location = EncodeVTextField(Location)
        Description = EncodeVTextField(Description)

        Dim LocationQP As String = ""
        Dim SummaryQP As String = ""
        Dim DescriptionQP As String = ""

        'Precalculate the UTF-8 Quoted variants if they are needed.
        If GetUnicode = False Then

            ' Quoted-printable variants are made only when GetUnicode is False and
            ' DataStringNeedsEncoding flags the field. Spaces become "_", as in RFC 2047 encoded
            ' words. An empty variant makes the later output code fall back to the plain escaped
            ' text.
            If modCalendar.DataStringNeedsEncoding(Location) Then
                UnicodeBuf = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(Location)
                If UnicodeBuf.Length > 0 Then
                    LocationQP = Replace(modQuotedPrintable.QuotedPrintableEncode(UnicodeBuf, True), " ", "_") ' cf RFC 2047
                End If
            End If

            If modCalendar.DataStringNeedsEncoding(Summary) Then
                UnicodeBuf = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(Summary)
                If UnicodeBuf.Length > 0 Then
                    SummaryQP = Replace(modQuotedPrintable.QuotedPrintableEncode(UnicodeBuf, True), " ", "_") ' cf RFC 2047
                End If
            End If

            If modCalendar.DataStringNeedsEncoding(Description) Then
                UnicodeBuf = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(Description)
                If UnicodeBuf.Length > 0 Then
                    DescriptionQP = Replace(modQuotedPrintable.QuotedPrintableEncode(UnicodeBuf, True), " ", "_") ' cf RFC 2047
                End If
            End If
        End If

        DTStamp = modCalendar.GetVCalTimeString(Date.UtcNow, True, "Z")

        ' The raw sensitivity, all-day and importance properties are mapped to calendar values.
        ' Passing AllDayEvent through BoolFromString and then BoolToString normalises whatever
        ' form the store returned. BusyStatus is used as stored.
        ICalClass = Appointments.AppointmentItem.GetVCalClassFromString(oStoreItem.GetProperty(ItemID, "PR_SENSITIVITY"))
        AllDayEvent = BoolToString(BoolFromString(oStoreItem.GetProperty(ItemID, "PR_BNP_AllDayEvent")))
        ICalImportance = Appointments.AppointmentItem.ImportanceFromString(oStoreItem.GetProperty(ItemID, "PR_BNP_Importance"))
        BusyStatus = oStoreItem.GetProperty(ItemID, "PR_BNP_BusyStatus")
        ' The minutes string is inserted as it is into a negative duration. For example, "15"
        ' gives "-PT15M", which means 15 minutes before the start.
        ReminderTrigger = "-PT" & sReminderMinutesBeforeStart & "M"

        ' Build recurrence strings if necessary
        sRecurrenceRule = ""
        RecurrenceVal = 0
        ' An empty IsRecurring property leaves RecurrenceVal at 0. Any non-zero parsed value
        ' builds a rule, and a zero value makes the patch branch remove RRULE.
        strRecurrenceVal = oStoreItem.GetProperty(ItemID, "PR_BNP_IsRecurring")

        If strRecurrenceVal.Length > 0 Then
            RecurrenceVal = SafeStringToLong(strRecurrenceVal)
        End If

        If RecurrenceVal <> 0 Then
            RecurrenceType = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceType")
            lngInterval = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceInterval")
            lngDayOfWeekMask = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceDayOfWeekMask")
            lngDayOfMonth = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceDayOfMonth")
            lngMonthOfYear = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceMonthOfYear")
            lngRecurrenceInstance = AppointmentItem.RecurInstanceFromString(oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceInstance"))
            lngNoEndDate = oStoreItem.GetProperty(ItemID, "PR_BNP_NoEndDate")
            ' Month, day and mask are each adjusted against the GMT start with the offset negated.
            ' The month is adjusted before the day because the month adjustment takes the
            ' unadjusted day of month. Zero values are skipped and stay zero.
            If lngMonthOfYear <> 0 Then
                lngMonthOfYear = AppointmentItems.AdjustRecurrenceMonthOfYear(lngMonthOfYear, lngDayOfMonth, dtmStart, -GMTOffset)
            End If
            If lngDayOfMonth <> 0 Then
                lngDayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(lngDayOfMonth, dtmStart, -GMTOffset)
            End If
            If lngDayOfWeekMask <> 0 Then
                lngDayOfWeekMask = AppointmentItems.AdjustDOWMask(lngDayOfWeekMask, dtmStart, -GMTOffset)
            End If
            ' This reclassifies a weekdays pattern stored as type 1. Clearing lngInterval also
            ' keeps INTERVAL out of the rule.
            If RecurrenceType = 1 Then
                'Catch where this recurrence type may incorrectly have been set on a weekdays meeting
                If lngDayOfWeekMask = DOW_MASK_WEEKDAY Then
                    RecurrenceType = 0
                    lngInterval = 0
                End If
            End If

            sRecurrenceRule &= "FREQ=" & AppointmentItem.GetVCalFrequencyFromLong(RecurrenceType)

            ' INTERVAL is written only when it is non-zero, and never for types 5 or 6.
            If lngInterval <> 0 Then
                If RecurrenceType <> 5 And RecurrenceType <> 6 Then
                    sRecurrenceRule &= ";INTERVAL=" & lngInterval
                End If
            End If

            ' A NoEndDate value of 0 means the rule ends: COUNT when there is a number of
            ' occurrences, else UNTIL, shifted by GMTOffset to GMT like the start and written as
            ' yyyyMMdd"T"HHmmss"Z". A rule never carries both.
            If lngNoEndDate = 0 Then
                'ends after x or until specified date
                lngOccurrences = oStoreItem.GetProperty(ItemID, "PR_BNP_Occurrences")
                dtmOccUntil = oStoreItem.GetProperty(ItemID, "PR_BNP_PatternEndDate")
                Dim dtmOccUntilGMT As Date = dtmOccUntil.AddMinutes(GMTOffset)
                strOccUntil = dtmOccUntilGMT.ToString("yyyyMMdd") & "T" & dtmOccUntilGMT.ToString("HHmmss") & "Z"
                ' An occurrence count of zero or less falls through to UNTIL, even though UNTIL
                ' text is always computed from the pattern end date.
                If lngOccurrences > 0 Then
                    sRecurrenceRule &= ";COUNT=" & lngOccurrences
                Else
                    sRecurrenceRule &= ";UNTIL=" & strOccUntil
                End If
            End If

            If lngDayOfWeekMask <> 0 Then
                ' -1 means no positional instance, so only BYDAY is emitted. Any other value adds
                ' BYSETPOS, and 5 is mapped to -1. For example, instance 2 gives
                ' ";BYDAY=<days>;BYSETPOS=2;WKST=SU".
                If lngRecurrenceInstance <> -1 Then
                    strDayOfWeek = AppointmentItem.GetVCalDaysOfWeekFromMask(lngDayOfWeekMask)
                    ' If the mask yields no day names, nothing is appended, and that includes
                    ' WKST.
                    If Len(strDayOfWeek) > 0 Then
                        If lngRecurrenceInstance = 5 Then
                            'Special case - option is last day of month, so BYMONTHDAY is INVALID
                            sRecurrenceRule &= ";BYDAY=" & strDayOfWeek & ";BYSETPOS=-1"
                        Else
                            sRecurrenceRule &= ";BYDAY=" & strDayOfWeek & ";BYSETPOS=" & lngRecurrenceInstance
                        End If
                        sRecurrenceRule &= ";WKST=SU"
                    End If
                Else
                    strDayOfWeek = AppointmentItem.GetVCalDaysOfWeekFromMask(lngDayOfWeekMask)
                    If Len(strDayOfWeek) > 0 Then
                        sRecurrenceRule &= ";BYDAY=" & strDayOfWeek
                        sRecurrenceRule &= ";WKST=SU"
                    End If
                End If
            End If

            ' BYMONTHDAY is added only for types 2 and 5, and BYMONTH only for types 5 and 6. For
            ' example, type 2 with interval 1, no end flag 0, 6 occurrences, mask 0 and day 15
            ' traces to "FREQ=<freq>;INTERVAL=1;COUNT=6;BYMONTHDAY=15".
            If RecurrenceType = 2 Or RecurrenceType = 5 Then
                If lngDayOfMonth <> 0 Then sRecurrenceRule &= ";BYMONTHDAY=" & lngDayOfMonth
            End If

            If RecurrenceType = 5 Or RecurrenceType = 6 Then
                If lngMonthOfYear <> 0 Then sRecurrenceRule &= ";BYMONTH=" & lngMonthOfYear
            End If

        End If

        ' Stored text beginning "BEGIN:VCALENDAR" finds ":VCALENDAR" at index 5, so it is patched.
        ' Empty text gives -1, and the calendar is rebuilt.
        If ICAL.IndexOf(":VCALENDAR") > 0 Then
            ' A timed item asked for in a zone has that zone's local times, so they take its TZID
            ' and VTIMEZONE, not the stored ones. Otherwise the stored line's parameters are kept.
            If bHaveTimeZone And Not blnAllDayEvent Then
                Dim ZoneID As String = Trim(ValidTimeZone.Id)
                ' The zone's VTIMEZONE block is inserted before BEGIN:VEVENT only when no "TZID:"
                ' line for that zone exists yet. Its CR/LF endings are converted to LF when the
                ' stored text uses LF. The DTSTART and DTEND lines are then addressed by their
                ' TZID-qualified names.
                If ICAL.IndexOf("TZID:" & ZoneID) < 0 Then ICAL = ICAL.Insert(ICAL.IndexOf("BEGIN:VEVENT"), Replace(modTimeZone.GenerateVTimeZone(ZoneID, ValidTimeZone), vbCrLf, If(blnUseCRLF, vbCrLf, vbLf)))
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DTSTART;TZID=" & ZoneID, DTStart)
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DTEND;TZID=" & ZoneID, DTEnd)
            Else
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DTSTART", DTStart, False, False, False, True)
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DTEND", DTEnd, False, False, False, True)
            End If
            ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "LAST-MODIFIED", LastModified)
            ' Location, summary and description are each cleared first and then written back only
            ' when the new value is non-empty, so emptying a field removes its line. The
            ' quoted-printable property name is used when GetUnicode is False and a variant was
            ' produced.
            ICAL = AppointmentItem.ClearVCALProperty(ICAL, "LOCATION", True)

            If Not String.IsNullOrEmpty(Location) Then
                If GetUnicode = True Or String.IsNullOrEmpty(LocationQP) Then
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "LOCATION", Location, True)
                Else
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "LOCATION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", LocationQP, True, True)
                End If
            End If

            ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "UID", UID)
            ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DTSTAMP", DTStamp)
            ICAL = AppointmentItem.ClearVCALProperty(ICAL, "SUMMARY")

            If Not String.IsNullOrEmpty(Summary) Then
                If GetUnicode = True Or String.IsNullOrEmpty(SummaryQP) Then
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "SUMMARY", Summary, True)
                Else
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "SUMMARY;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", SummaryQP, True, True)
                End If
            End If

            ICAL = AppointmentItem.ClearVCALProperty(ICAL, "DESCRIPTION", True)

            If Not String.IsNullOrEmpty(Description) Then
                If GetUnicode = True Or String.IsNullOrEmpty(DescriptionQP) Then
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DESCRIPTION", Description, True, False, True)
                Else
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "DESCRIPTION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", DescriptionQP, True, True, True)
                End If
            End If

            ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "CLASS", ICalClass)
            ' The agenda entry type line is present only for all-day items. It is set for them and
            ' removed otherwise.
            If blnAllDayEvent = True Then
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "X-EPOCAGENDAENTRYTYPE", "EVENT")
            Else
                ICAL = AppointmentItem.ClearVCALProperty(ICAL, "X-EPOCAGENDAENTRYTYPE")
            End If

            ' In this branch the X- all-day, importance and busy lines are updated only when
            ' already present, and never added. BUSYSTATUS is also left alone when the stored
            ' status is empty.
            If ICAL.IndexOf("X-MICROSOFT-CDO-ALLDAYEVENT:") > 0 Then
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "X-MICROSOFT-CDO-ALLDAYEVENT", AllDayEvent)
            End If

            If ICAL.IndexOf("X-MICROSOFT-CDO-IMPORTANCE:") > 0 Then
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "X-MICROSOFT-CDO-IMPORTANCE", ICalImportance)
            End If

            If ICAL.IndexOf("X-MICROSOFT-CDO-BUSYSTATUS:") > 0 AndAlso BusyStatus.Length > 0 Then
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "X-MICROSOFT-CDO-BUSYSTATUS", BusyStatus)
            End If

            ' Recurrence Rule 
            If RecurrenceVal <> 0 Then
                ' The rule built above replaces any stored RRULE. A non-recurring item has its
                ' RRULE removed.
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "RRULE", sRecurrenceRule)
            Else
                ICAL = AppointmentItem.ClearVCALProperty(ICAL, "RRULE", True)
            End If

            ' Attendees if present
            Const ctTrimAttendeeProperties As String = "ATTENDEE;CN=.*\n"
            ' The pattern includes the trailing \n, so each removal takes the line ending with it.
            ' Matching repeats until no "ATTENDEE;CN=" line remains. Attendee lines written in any
            ' other form are left in place.
            Dim rgxAttendeeProperties As New Regex(ctTrimAttendeeProperties)
            Dim matchRegexTrimAttendeeProperties As Match = rgxAttendeeProperties.Match(ICAL)
            ' Iterate iCal looking for Attendee properties and discarding
            While matchRegexTrimAttendeeProperties.Success
                ICAL = ICAL.Replace(matchRegexTrimAttendeeProperties.Value, "")
                ' Move on to the next attendee property (match all)
                matchRegexTrimAttendeeProperties = rgxAttendeeProperties.Match(ICAL)
            End While

            ' The rebuilt attendee lines go directly before END:VEVENT, so they replace the stored
            ' ones.
            If Attendees.Length > 0 Then
                ICAL = ICAL.Insert(ICAL.IndexOf("END:VEVENT"), strICalAttendees)
            End If

            If OrganizerEMail.Length > 0 Then
                ' The organizer address is replaced in the existing "ORGANIZER:MAILTO" line. An
                ' empty address leaves the stored organizer unchanged.
                ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "ORGANIZER:MAILTO", OrganizerEMail)
            End If

            ' Only ReminderSet "1" touches the alarm. An existing VALARM keeps its block and gets
            ' a new TRIGGER; otherwise a display alarm is inserted before END:VEVENT using the
            ' detected newline. Any other value leaves a stored alarm as it is.
            If ReminderSet = "1" Then
                If ICAL.IndexOf("BEGIN:VALARM") > 0 Then
                    ICAL = AppointmentItem.ReplaceVCALPropertyValue(ICAL, "TRIGGER", ReminderTrigger)
                Else
                    Dim AlarmTXT As String = ""
                    Dim NewLine As String = ""
                    If blnUseCRLF Then
                        NewLine = vbCrLf
                    Else
                        NewLine = vbLf
                    End If

                    AlarmTXT &= "BEGIN:VALARM" & NewLine
                    AlarmTXT &= "TRIGGER:" & ReminderTrigger & NewLine
                    AlarmTXT &= "ACTION:DISPLAY" & NewLine
                    AlarmTXT &= "DESCRIPTION:Reminder" & NewLine
                    AlarmTXT &= "END:VALARM" & NewLine
                    ICAL = ICAL.Insert(ICAL.IndexOf("END:VEVENT"), AlarmTXT)
                End If
            End If

        Else
            ' The fresh calendar uses CR/LF throughout, a fixed PRODID, and METHOD taken as it is
            ' from the caller.
            ICAL = ""
            ICAL &= "BEGIN:VCALENDAR" & vbCrLf
            ICAL &= "PRODID:-//CylaTia//WebMail 3.0//EN" & vbCrLf
            ICAL &= "VERSION:2.0" & vbCrLf
            ICAL &= "METHOD:" & Method & vbCrLf

            ' add the calendar timezone info
            Dim ValidTimezoneID As String = ""
            ' A VTIMEZONE block is written only for a found zone with a non-empty display name,
            ' but the zone id alone is enough to qualify DTSTART and DTEND with TZID.
            If Not ValidTimeZone Is Nothing Then
                ValidTimezoneID = Trim(ValidTimeZone.Id)
                If ValidTimeZone.DisplayName.Length > 0 Then
                    ICAL += modTimeZone.GenerateVTimeZone(ValidTimezoneID, ValidTimeZone)
                End If
            End If

            ICAL &= "BEGIN:VEVENT" & vbCrLf

            If ValidTimezoneID.Length > 0 Then
                ICAL &= "DTSTART;TZID=" & ValidTimezoneID & ":" & DTStart & vbCrLf
                ICAL &= "DTEND;TZID=" & ValidTimezoneID & ":" & DTEnd & vbCrLf
            Else
                ICAL &= "DTSTART:" & DTStart & vbCrLf
                ICAL &= "DTEND:" & DTEnd & vbCrLf
            End If

            ICAL &= "LAST-MODIFIED:" & LastModified & vbCrLf

            If Not String.IsNullOrEmpty(Location) Then
                If GetUnicode = True Or String.IsNullOrEmpty(LocationQP) Then
                    ' Text lines are folded here by PerformLineFolding, or by PerformLineFoldingQP
                    ' for the quoted-printable form, before the line ending is appended.
                    ICAL &= AppointmentItem.PerformLineFolding("LOCATION:" & Location) & vbCrLf
                Else
                    ICAL &= AppointmentItem.PerformLineFoldingQP("LOCATION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:" & LocationQP) & vbCrLf
                End If
            End If

            ICAL &= "TRANSP:OPAQUE" & vbCrLf
            ' A new calendar always starts at SEQUENCE 0 and, further down, PRIORITY 5. These are
            ' fixed values, independent of the item's importance.
            ICAL &= "SEQUENCE:0" & vbCrLf
            ICAL &= "UID:" & UID & vbCrLf
            ICAL &= "DTSTAMP:" & DTStamp & vbCrLf

            If Not String.IsNullOrEmpty(Summary) Then
                If GetUnicode = True Or String.IsNullOrEmpty(SummaryQP) Then
                    ICAL &= AppointmentItem.PerformLineFolding("SUMMARY:" & Summary) & vbCrLf
                Else
                    ICAL &= AppointmentItem.PerformLineFoldingQP("SUMMARY;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:" & SummaryQP) & vbCrLf
                End If
            End If

            If Not String.IsNullOrEmpty(Description) Then
                If GetUnicode = True Or String.IsNullOrEmpty(DescriptionQP) Then
                    ICAL &= AppointmentItem.PerformLineFolding("DESCRIPTION:" & Description) & vbCrLf
                Else
                    ICAL &= AppointmentItem.PerformLineFoldingQP("DESCRIPTION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:" & DescriptionQP) & vbCrLf
                End If
            End If

            ICAL &= "PRIORITY:5" & vbCrLf
            ICAL &= "CLASS:" & ICalClass & vbCrLf
            If blnAllDayEvent = True Then
                ICAL &= "X-EPOCAGENDAENTRYTYPE:EVENT" & vbCrLf
            End If
            ' Unlike the patch branch, the fresh build always writes the X- all-day and importance
            ' lines. The busy line is written only when the stored status is non-empty.
            ICAL &= "X-MICROSOFT-CDO-ALLDAYEVENT:" & AllDayEvent & vbCrLf
            ICAL &= "X-MICROSOFT-CDO-IMPORTANCE:" & ICalImportance & vbCrLf
            If BusyStatus.Length > 0 Then
                ICAL &= "X-MICROSOFT-CDO-BUSYSTATUS:" & BusyStatus & vbCrLf
            End If

            ' Recurrence Rule if present
            If RecurrenceVal <> 0 Then
                ICAL &= "RRULE:" & sRecurrenceRule & vbCrLf
            End If

            If Attendees.Length > 0 Then
                ICAL &= strICalAttendees
            End If
            ' Attendees come before the organizer and the alarm, and END:VEVENT then END:VCALENDAR
            ' close the text.
            If OrganizerEMail.Length > 0 Then ICAL &= "ORGANIZER:MAILTO:" & OrganizerEMail & vbCrLf
            If ReminderSet = "1" Then
                ICAL &= "BEGIN:VALARM" & vbCrLf
                ICAL &= "TRIGGER:" & ReminderTrigger & vbCrLf
                ICAL &= "ACTION:DISPLAY" & vbCrLf
                ICAL &= "DESCRIPTION:Reminder" & vbCrLf
                ICAL &= "END:VALARM" & vbCrLf
            End If
            ICAL &= "END:VEVENT" & vbCrLf
            ICAL &= "END:VCALENDAR" & vbCrLf
        End If
        Return ICAL
    End Function

    '----------------------------------------------------------------------------
    ' Create an Appointment in CylaTia
    '----------------------------------------------------------------------------
    Private Function CreateAppointmentItem( _
                        ByRef oStoreItem As StoreItem, _
                        ByVal Postoffice As String, _
                        ByVal Mailbox As String, _
                        ByVal ItemID As String, _
                        ByVal sDescription As String, _
                        ByVal sNotes As String, _
                        ByVal sLocation As String, _
                        ByVal sAttendees As String, _
                        ByVal bIsMeeting As Boolean, _
                        ByVal sOptionalAttendees As String, _
                        ByVal sStartTime As String, _
                        ByVal sFinishTime As String, _
                        ByVal sAllDayEvent As String, _
                        ByVal sBusyStatus As String, _
                        ByVal sSensitivity As String, _
                        ByVal sReminderSet As String, _
                        ByVal sReminderMinutesBeforeStart As String, _
                        ByVal sSenderDisplayName As String, _
                        ByVal sSenderEMail As String, _
                        ByRef ModifiedDate As String, _
                        ByVal GMTOffSet As Long, _
                        ByVal AppointmentUID As String, _
                        Optional ByVal bGenerateVCAL As Boolean = False) As Long

        ' The function returns Save's result. It returns 0 when CreateItem does not return 1 or
        ' when any step throws. ModifiedDate is written only after a save that returns 1.
        CreateAppointmentItem = 0

        Try
            If oStoreItem.CreateItem(ItemID) = 1 Then

                oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID)

                If bIsMeeting = True Then
                    ' The meeting flag decides the stored item class, which is the one property
                    ' set here that UpdateAppointmentItem does not set.
                    oStoreItem.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.MEETING")
                Else
                    oStoreItem.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.PERSONAL")
                End If

                SetAppointmentProperties(oStoreItem, ItemID, sDescription, sNotes, sLocation, sAttendees, sOptionalAttendees, sStartTime, sFinishTime, sAllDayEvent, sBusyStatus, sSensitivity, sReminderSet, sReminderMinutesBeforeStart, sSenderDisplayName, sSenderEMail, GMTOffSet, AppointmentUID, True)

                CreateAppointmentItem = oStoreItem.Save

                If CreateAppointmentItem = 1 Then
                    ModifiedDate = oStoreItem.GetProperty(ItemID, "ME_ITEM_MODIFIEDDATE")
                End If

            End If
        Catch ex As Exception
            CreateAppointmentItem = 0
        End Try

    End Function

    ''' <summary>
    ''' Follows the same CreateItem, SetAppointmentProperties and Save sequence as
    ''' CreateAppointmentItem. The optional Object arguments are passed straight through, the sender
    ''' fields are omitted, and any exception leaves the result at 0.
    ''' </summary>
    Private Function UpdateAppointmentItem( _
                        ByRef oStoreItem As StoreItem, _
                        ByVal Postoffice As String, _
                        ByVal Mailbox As String, _
                        ByVal ItemID As String, _
                        ByVal sDescription As String, _
                        ByVal sLocation As String, _
                        ByVal sAttendees As String, _
                        ByVal sOptionalAttendees As String, _
                        ByVal sStartTime As String, _
                        ByVal sFinishTime As String, _
                        Optional ByVal sNotes As String = Nothing, _
                        Optional ByVal sAllDayEvent As Object = Nothing, _
                        Optional ByVal sBusyStatus As Object = Nothing, _
                        Optional ByVal sSensitivity As Object = Nothing, _
                        Optional ByVal sReminderSet As Object = Nothing, _
                        Optional ByVal sReminderMinutesBeforeStart As Object = Nothing, _
                        Optional ByRef ModifiedDate As String = "", _
                        Optional ByVal sSenderDisplayName As Object = Nothing, _
                        Optional ByVal sSenderEMail As Object = Nothing, _
                        Optional ByVal GMTOffset As Object = Nothing, _
                        Optional ByVal sAppointmentUID As Object = Nothing) As Long

        UpdateAppointmentItem = 0

        Try
            If oStoreItem.CreateItem(ItemID) = 1 Then

                oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID)

                SetAppointmentProperties(oStoreItem, ItemID, sDescription, sNotes, sLocation, sAttendees, sOptionalAttendees, sStartTime, sFinishTime, sAllDayEvent, sBusyStatus, sSensitivity, sReminderSet, sReminderMinutesBeforeStart, , , GMTOffset, sAppointmentUID)

                UpdateAppointmentItem = oStoreItem.Save

                If UpdateAppointmentItem = 1 Then
                    ModifiedDate = oStoreItem.GetProperty(ItemID, "ME_ITEM_MODIFIEDDATE")
                End If

            End If
        Catch ex As Exception
        End Try

    End Function

    '----------------------------------------------------------------------------
    ' get the address map entry
    ' This has been updated to query the local domain (postoffice), so that 
    ' internal users get RESOLVED as having the ME_SOURCE_MAILBOX
    '----------------------------------------------------------------------------
    Private Function GetLocalMailbox(ByVal SMTPAddress As String) As String

        ' The address map is queried in the gPostoffice account. A "[SMTP:" prefix is added unless
        ' already present, so "a@x" is looked up as "[SMTP:a@x]".
        Dim oAddressMap As AddressMap = New AddressMap()

        oAddressMap.Account = gPostoffice

        If Left(SMTPAddress, 6) = "[SMTP:" Then
            oAddressMap.SourceAddress = SMTPAddress
        Else
            oAddressMap.SourceAddress = "[SMTP:" & SMTPAddress & "]"
        End If

        oAddressMap.DestinationAddress = ""
        oAddressMap.Scope = ""

        ' On a lookup that returns 1, the mailbox is the part of the destination address that
        ' GetSubString takes between "/" and "]". Any other result gives "".
        If oAddressMap.GetAddressMap() = 1 Then
            Return GetSubString(oAddressMap.DestinationAddress, "/", "]")
        End If

        Return ""

    End Function


End Class
