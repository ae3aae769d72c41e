' Stand-in for the mail server's calendar library (CylaTia.Appointments): the vCalendar helpers the
' page calls, meeting invites kept as items of the mailbox's Calendar folder and the replies to
' them, free/busy over those items, time zones and quoted-printable text.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports CylaTia.Store

Namespace CylaTia.Appointments

    Public Class InteropTimeZoneInfo
        Public ReadOnly Property Id As String
        Public ReadOnly Property DisplayName As String
        Friend ReadOnly Zone As TimeZoneInfo

        Friend Sub New(ByVal Zone As TimeZoneInfo)
            Me.Zone = Zone
            Id = Zone.Id
            DisplayName = Zone.DisplayName
        End Sub
    End Class

    Public Module modTimeZone

        Friend ReadOnly DayNames As String() = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}

        ' The system's zone of that id; Nothing for "", "-1" or an id it does not know.
        Public Function GetTimeZonebyID(ByVal ID As String) As InteropTimeZoneInfo
            If String.IsNullOrEmpty(ID) OrElse ID = "-1" Then Return Nothing
            Try
                Return New InteropTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(ID))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function OffsetText(ByVal Offset As TimeSpan) As String
            Return If(Offset < TimeSpan.Zero, "-", "+") & Offset.Duration().ToString("hhmm")
        End Function

        ' A VTIMEZONE block: one STANDARD or DAYLIGHT part for each change of the zone's offset this
        ' year, with its yearly rule (weekday of the month), or one STANDARD part for a fixed offset.
        Public Function GenerateVTimeZone(ByVal ID As String, ByVal TimeZone As InteropTimeZoneInfo) As String
            ' Offset changes are sampled hourly over the current UTC year only, so each rule comes
            ' from this year's transitions.
            Dim Result As String = "BEGIN:VTIMEZONE" & vbCrLf & "TZID:" & ID & vbCrLf
            Dim YearStart As New Date(Date.UtcNow.Year, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Dim Offset As TimeSpan = TimeZone.Zone.GetUtcOffset(YearStart)
            Dim Parts As Integer = 0
            For Hour As Integer = 1 To 365 * 24
                Dim NewOffset As TimeSpan = TimeZone.Zone.GetUtcOffset(YearStart.AddHours(Hour))
                If NewOffset <> Offset Then
                    Dim Local As Date = YearStart.AddHours(Hour).Add(Offset)
                    Dim Kind As String = If(NewOffset > Offset, "DAYLIGHT", "STANDARD")
                    Dim Week As String = If(Local.Day + 7 > Date.DaysInMonth(Local.Year, Local.Month), "-1", CStr((Local.Day - 1) \ 7 + 1))
                    Result &= "BEGIN:" & Kind & vbCrLf & "DTSTART:" & Local.ToString("yyyyMMdd'T'HHmmss") & vbCrLf & "TZOFFSETFROM:" & OffsetText(Offset) & vbCrLf & "TZOFFSETTO:" & OffsetText(NewOffset) & vbCrLf
                    Result &= "RRULE:FREQ=YEARLY;BYDAY=" & Week & DayNames(Local.DayOfWeek) & ";BYMONTH=" & Local.Month & vbCrLf & "END:" & Kind & vbCrLf
                    Offset = NewOffset
                    Parts += 1
                End If
            Next
            If Parts = 0 Then Result &= "BEGIN:STANDARD" & vbCrLf & "DTSTART:19700101T000000" & vbCrLf & "TZOFFSETFROM:" & OffsetText(Offset) & vbCrLf & "TZOFFSETTO:" & OffsetText(Offset) & vbCrLf & "END:STANDARD" & vbCrLf
            Return Result & "END:VTIMEZONE" & vbCrLf
        End Function

    End Module

    Public Module modCalendar

        ' The date alone when not GMT, else yyyyMMdd'T'HHmmss and the suffix.
        Public Function GetVCalTimeString(ByVal Value As Date, ByVal UseGMT As Boolean, Optional ByVal Suffix As String = "") As String
            ' This stub drops the time and Suffix when UseGMT is False.
            If Not UseGMT Then Return Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Return Value.ToString("yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture) & Suffix
        End Function

        ' True when the text holds anything but printable ASCII, tabs and line breaks.
        Public Function DataStringNeedsEncoding(ByVal Data As String) As Boolean
            Return Data IsNot Nothing AndAlso Data.Any(Function(c) (c < " "c OrElse c > "~"c) AndAlso Not (vbCrLf & vbTab).Contains(c))
        End Function

    End Module

    Public Module modQuotedPrintable

        ' RFC 2045 quoted-printable. Otherwise CRLF pairs stay line breaks and lines wrap with soft
        ' breaks; SingleLine (one property value) encodes line breaks and "_" too and never wraps.
        Public Function QuotedPrintableEncode(ByVal Data As Byte(), ByVal SingleLine As Boolean) As String
            Dim Result As New StringBuilder()
            Dim LineLength As Integer = 0
            Dim i As Integer = 0
            While i < Data.Length
                Dim b As Byte = Data(i)
                Dim Token As String
                If Not SingleLine AndAlso b = 13 AndAlso i + 1 < Data.Length AndAlso Data(i + 1) = 10 Then
                    Result.Append(vbCrLf)
                    LineLength = 0
                    i += 2
                    Continue While
                End If
                If (b > 32 AndAlso b < 127 AndAlso b <> 61 AndAlso Not (SingleLine AndAlso b = 95)) OrElse (b = 32 AndAlso i + 1 < Data.Length AndAlso Data(i + 1) <> 13) Then
                    Token = ChrW(b)
                Else
                    Token = "=" & b.ToString("X2")
                End If
                If Not SingleLine AndAlso LineLength + Token.Length > 75 Then
                    Result.Append("=" & vbCrLf)
                    LineLength = 0
                End If
                Result.Append(Token)
                LineLength += Token.Length
                i += 1
            End While
            Return Result.ToString()
        End Function

    End Module

    Public Module modTime

        ' "yyyy-MM-dd HH:mm:ss" as sent; a local time (IsGMT False) is moved by Offset minutes.
        Public Function GetGMTDateFromString(ByVal Value As String, ByVal Offset As Long, ByVal IsGMT As Boolean) As Date
            Dim Result As Date
            Date.TryParse(Value, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
            Return If(IsGMT, Result, Result.AddMinutes(Offset))
        End Function

    End Module

    Public Class AppointmentItem
        Public Postoffice As String
        Public Mailbox As String
        Public RelativeFolderPath As String

#Region " vCalendar text "

        Private Shared Function NewLineOf(ByVal vCal As String) As String
            Return If(vCal.Contains(vbCrLf), vbCrLf, vbLf)
        End Function

        Private Shared Function SplitLines(ByVal vCal As String) As List(Of String)
            Return New List(Of String)(vCal.Split(New String() {NewLineOf(vCal)}, StringSplitOptions.None))
        End Function

        Private Shared Function PropertyName(ByVal Line As String) As String
            Return Line.Split(":"c, ";"c)(0).ToUpperInvariant()
        End Function

        ' Where the value starts: after the first ":" outside quoted parameters.
        Private Shared Function ValueStart(ByVal Line As String) As Integer
            Dim Quoted As Boolean = False
            For i As Integer = 0 To Line.Length - 1
                If Line(i) = """"c Then Quoted = Not Quoted
                If Line(i) = ":"c AndAlso Not Quoted Then Return i + 1
            Next
            Return Line.Length
        End Function

        ' The line after a property's last one: folded lines, and quoted-printable soft breaks.
        Private Shared Function PropertyEnd(ByVal Lines As List(Of String), ByVal i As Integer) As Integer
            Dim QP As Boolean = Lines(i).Substring(0, ValueStart(Lines(i))).ToUpperInvariant().Contains("QUOTED-PRINTABLE")
            Dim j As Integer = i + 1
            While j < Lines.Count AndAlso (Lines(j).StartsWith(" ") OrElse Lines(j).StartsWith(vbTab) OrElse (QP AndAlso Lines(j - 1).EndsWith("=")))
                j += 1
            End While
            Return j
        End Function

        ' The VEVENT's lines that start a property of that name; with EventOnly, none of a nested
        ' component such as VALARM.
        Private Shared Function PropertyLines(ByVal Lines As List(Of String), ByVal Name As String, ByVal EventOnly As Boolean) As List(Of Integer)
            Dim Found As New List(Of Integer)
            Dim Depth As Integer = -1
            For i As Integer = 0 To Lines.Count - 1
                Dim Upper As String = Lines(i).ToUpperInvariant()
                If Upper.StartsWith("BEGIN:VEVENT") Then
                    Depth = 0
                ElseIf Upper.StartsWith("END:VEVENT") Then
                    Exit For
                ElseIf Depth >= 0 AndAlso Upper.StartsWith("BEGIN:") Then
                    Depth += 1
                ElseIf Depth > 0 AndAlso Upper.StartsWith("END:") Then
                    Depth -= 1
                ElseIf (Depth = 0 OrElse (Depth > 0 AndAlso Not EventOnly)) AndAlso PropertyName(Upper) = Name Then
                    Found.Add(i)
                End If
            Next
            Return Found
        End Function

        ' The whole property line, unfolded; "" when there is none.
        Private Shared Function PropertyLine(ByVal vCal As String, ByVal Name As String, Optional ByVal Occurrence As Integer = 0) As String
            Dim Lines As List(Of String) = SplitLines(vCal)
            Dim Found As List(Of Integer) = PropertyLines(Lines, Name, False)
            If Found.Count <= Occurrence Then Return ""
            Dim Line As String = Lines(Found(Occurrence))
            For j As Integer = Found(Occurrence) + 1 To PropertyEnd(Lines, Found(Occurrence)) - 1
                Line = If(Lines(j).StartsWith(" ") OrElse Lines(j).StartsWith(vbTab), Line & Lines(j).Substring(1), Line.Substring(0, Line.Length - 1) & Lines(j))
            Next
            Return Line
        End Function

        ' The raw value of the VEVENT's property, e.g. "MAILTO:a@b" for ORGANIZER.
        Public Shared Function GetVCALPropVal(ByVal vCal As String, ByVal Name As String, ByVal Flags As Long, ByVal Occurrence As Long) As String
            ' Flags is ignored in this stub.
            Dim Line As String = PropertyLine(vCal, Name, CInt(Occurrence))
            Return Line.Substring(ValueStart(Line))
        End Function

        ' The value as text, decoded when the property is quoted-printable.
        Public Shared Function GetVCALPropertyValueAsUTF8(ByVal vCal As String, ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
            Dim Line As String = PropertyLine(vCal, Name)
            If Line = "" Then Return DefaultValue
            Dim Value As String = Line.Substring(ValueStart(Line))
            If Not Line.Substring(0, ValueStart(Line)).ToUpperInvariant().Contains("QUOTED-PRINTABLE") Then Return Value
            Dim Input As Byte() = Encoding.ASCII.GetBytes(Value)
            Dim Decoder As New MimeKit.Encodings.QuotedPrintableDecoder()
            Dim Output(Decoder.EstimateOutputLength(Input.Length)) As Byte
            Return Encoding.UTF8.GetString(Output, 0, Decoder.Decode(Input, 0, Input.Length, Output))
        End Function

        ' Replaces the VEVENT's property (Name may carry parameters), or adds it before END:VEVENT,
        ' in the text's own line endings. KeepParameters keeps the stored line's parameters (TZID),
        ' but a UTC value (one that ends in "Z") is written without a TZID, as RFC 5545 wants.
        Public Shared Function ReplaceVCALPropertyValue(ByVal vCal As String, ByVal Name As String, ByVal Value As String, Optional ByVal Fold As Boolean = False, Optional ByVal FoldQP As Boolean = False, Optional ByVal EventOnly As Boolean = False, Optional ByVal KeepParameters As Boolean = False) As String
            Dim Lines As List(Of String) = SplitLines(vCal)
            Dim Found As List(Of Integer) = PropertyLines(Lines, PropertyName(Name), EventOnly)
            Dim Line As String = Name & ":" & Value
            Dim At As Integer
            If Found.Count > 0 Then
                At = Found(0)
                If KeepParameters Then
                    Line = Lines(At).Substring(0, ValueStart(Lines(At)))
                    If Value.EndsWith("Z") Then Line = Regex.Replace(Line, ";TZID=(""[^""]*""|[^;:]*)", "", RegexOptions.IgnoreCase)
                    Line &= Value
                End If
                Lines.RemoveRange(At, PropertyEnd(Lines, At) - At)
            Else
                At = Lines.FindIndex(Function(l) l.ToUpperInvariant().StartsWith("END:VEVENT"))
                If At < 0 Then Return vCal
            End If
            If FoldQP Then
                Line = PerformLineFoldingQP(Line)
            ElseIf Fold Then
                Line = PerformLineFolding(Line)
            End If
            Lines.Insert(At, Line.Replace(vbCrLf, NewLineOf(vCal)))
            Return String.Join(NewLineOf(vCal), Lines)
        End Function

        ' Removes every line of the VEVENT's property; with EventOnly, not from nested components.
        Public Shared Function ClearVCALProperty(ByVal vCal As String, ByVal Name As String, Optional ByVal EventOnly As Boolean = False) As String
            Dim Lines As List(Of String) = SplitLines(vCal)
            Dim Found As List(Of Integer) = PropertyLines(Lines, PropertyName(Name), EventOnly)
            For k As Integer = Found.Count - 1 To 0 Step -1
                Lines.RemoveRange(Found(k), PropertyEnd(Lines, Found(k)) - Found(k))
            Next
            Return String.Join(NewLineOf(vCal), Lines)
        End Function

        ' Folds a line at 75 octets: CRLF and a space before each continuation.
        Public Shared Function PerformLineFolding(ByVal Line As String) As String
            Dim Result As New StringBuilder()
            Dim Octets As Integer = 0
            For Each c As Char In Line
                Dim Size As Integer = If(Char.IsLowSurrogate(c), 0, If(Char.IsHighSurrogate(c), 4, Encoding.UTF8.GetByteCount({c})))
                If Octets + Size > 75 Then
                    Result.Append(vbCrLf & " ")
                    Octets = 1
                End If
                Result.Append(c)
                Octets += Size
            Next
            Return Result.ToString()
        End Function

        ' Folds a quoted-printable line with soft breaks ("=" and CRLF) at 75 octets, never inside an
        ' "=XX" escape.
        Public Shared Function PerformLineFoldingQP(ByVal Line As String) As String
            Dim Result As New StringBuilder()
            While Line.Length > 75
                Dim Cut As Integer = 74
                If Line(Cut - 1) = "="c Then
                    Cut -= 1
                ElseIf Line(Cut - 2) = "="c Then
                    Cut -= 2
                End If
                Result.Append(Line.Substring(0, Cut) & "=" & vbCrLf)
                Line = Line.Substring(Cut)
            End While
            Return Result.Append(Line).ToString()
        End Function

#End Region

#Region " Values "

        ' 0 PUBLIC, 1 PERSONAL, 2 PRIVATE, 3 CONFIDENTIAL.
        Public Shared Function GetVCalClassFromString(ByVal Sensitivity As String) As String
            Dim Classes As String() = {"PUBLIC", "PERSONAL", "PRIVATE", "CONFIDENTIAL"}
            Dim Index As Integer = If(IsNumeric(Sensitivity), CInt(Val(Sensitivity)), 0)
            Return Classes(If(Index >= 0 AndAlso Index <= 3, Index, 0))
        End Function

        ' The CDO importance: 0 low, 1 normal, 2 high.
        Public Shared Function ImportanceFromString(ByVal Importance As String) As String
            If Importance = "0" OrElse Importance = "2" Then Return Importance
            Return "1"
        End Function

        ' The week of the month, 1 to 5 (5 the last); -1 when none is set.
        Public Shared Function RecurInstanceFromString(ByVal Instance As String) As Long
            If IsNumeric(Instance) AndAlso Val(Instance) >= 1 AndAlso Val(Instance) <= 5 Then Return CLng(Val(Instance))
            Return -1
        End Function

        ' 0 daily, 1 weekly, 2 and 3 monthly, 5 and 6 yearly.
        Public Shared Function GetVCalFrequencyFromLong(ByVal RecurrenceType As Long) As String
            Select Case RecurrenceType
                Case 0 : Return "DAILY"
                Case 1 : Return "WEEKLY"
                Case 2, 3 : Return "MONTHLY"
                Case 5, 6 : Return "YEARLY"
            End Select
            Return ""
        End Function

        ' Sunday 1 … Saturday 64 as "SU,MO,…".
        Public Shared Function GetVCalDaysOfWeekFromMask(ByVal Mask As Long) As String
            Return String.Join(",", DayNames.Where(Function(d, i) (Mask And (1L << i)) <> 0))
        End Function

#End Region

#Region " Meetings "

        Private Function Calendar() As StoreItem
            ' Items of the mailbox's Calendar folder are written through StoreItem.
            Dim Store As New StoreItem With {.Postoffice = Postoffice, .Mailbox = Mailbox, .Folder = "Calendar", .MessageClass = 2}
            Store.OpenFolder(1)
            Return Store
        End Function

        ' A DTSTART or DTEND as GMT: "…Z" is GMT already, a TZID names the zone, a bare date is all-day.
        Private Shared Function DateOf(ByVal vCal As String, ByVal Name As String) As Date
            Dim Line As String = PropertyLine(vCal, Name)
            Dim Value As String = Line.Substring(ValueStart(Line)).Trim()
            Dim Result As Date = Date.ParseExact(Value.TrimEnd("Z"c), {"yyyyMMdd'T'HHmmss", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
            Dim Zone As InteropTimeZoneInfo = GetTimeZonebyID(Regex.Match(Line, ";TZID=""?([^;:""]+)").Groups(1).Value)
            If Value.Length > 8 AndAlso Not Value.EndsWith("Z") AndAlso Zone IsNot Nothing Then Result = TimeZoneInfo.ConvertTimeToUtc(Result, Zone.Zone)
            Return Result
        End Function

        Private Shared Function AddressIn(ByVal Value As String) As String
            Return Regex.Replace(Value, "^mailto:", "", RegexOptions.IgnoreCase)
        End Function

        ' The Calendar item's properties from an invite; the busy status from the answer: 1 accept
        ' BUSY, 2 tentative TENTATIVE, 0 decline FREE. An RRULE becomes the page's recurrence numbers.
        Private Shared Function PropertiesOf(ByVal vCal As String, ByVal ResponseType As Long) As Dictionary(Of String, String)
            Dim Start As Date = DateOf(vCal, "DTSTART")
            Dim Attendees As New List(Of String)
            While PropertyLine(vCal, "ATTENDEE", Attendees.Count) <> ""
                Attendees.Add(AddressIn(GetVCALPropVal(vCal, "ATTENDEE", 0, Attendees.Count)))
            End While
            Dim Properties As New Dictionary(Of String, String) From {
                {"PR_BNP_vCalendar", vCal},
                {"PR_BNP_AppointmentUID", GetVCALPropVal(vCal, "UID", 0, 0)},
                {"PR_SUBJECT", GetVCALPropertyValueAsUTF8(vCal, "SUMMARY")},
                {"PR_BODY", GetVCALPropertyValueAsUTF8(vCal, "DESCRIPTION")},
                {"PR_LOCATION", GetVCALPropertyValueAsUTF8(vCal, "LOCATION")},
                {"PR_START_DATE", DataFolder.DateText(Start)},
                {"PR_END_DATE", DataFolder.DateText(If(PropertyLine(vCal, "DTEND") = "", Start, DateOf(vCal, "DTEND")))},
                {"PR_BNP_AllDayEvent", If(GetVCALPropVal(vCal, "DTSTART", 0, 0).Trim().Length = 8, "TRUE", "FALSE")},
                {"PR_SENT_REPRESENTING_EMAIL_ADDRESS", AddressIn(GetVCALPropVal(vCal, "ORGANIZER", 0, 0))},
                {"PR_ATTENDEES", String.Join(";", Attendees)},
                {"PR_BNP_BusyStatus", {"FREE", "BUSY", "TENTATIVE"}(CInt(ResponseType))},
                {"PR_BNP_IsRecurring", If(GetVCALPropVal(vCal, "RRULE", 0, 0) = "", "0", "1")}}
            If Properties("PR_BNP_IsRecurring") = "0" Then Return Properties

            Dim Rule As Dictionary(Of String, String) = GetVCALPropVal(vCal, "RRULE", 0, 0).ToUpperInvariant().Split(";"c).Select(Function(p) p.Split("="c)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0), Function(p) p(1))
            Dim Mask As Long = 0
            For Each Day As String In Rule.ValueOf("BYDAY").Split(","c)
                If Array.IndexOf(DayNames, Right(Day, 2)) >= 0 Then Mask = Mask Or (1L << Array.IndexOf(DayNames, Right(Day, 2)))
            Next
            Dim Instance As String = Rule.ValueOf("BYSETPOS", Regex.Match(Rule.ValueOf("BYDAY"), "^[+-]?\d+").Value)
            Dim Frequency As Integer = Array.IndexOf({"DAILY", "WEEKLY", "MONTHLY", "YEARLY"}, Rule.ValueOf("FREQ"))
            Dim Interval As Integer = CInt(Rule.ValueOf("INTERVAL", "1"))
            Properties("PR_BNP_RecurrenceType") = CStr({0, 1, If(Mask = 0, 2, 3), If(Mask = 0, 5, 6)}(Math.Max(Frequency, 0)))
            Properties("PR_BNP_RecurrenceInterval") = CStr(Interval)
            Properties("PR_BNP_RecurrenceDayOfWeekMask") = CStr(Mask)
            Properties("PR_BNP_RecurrenceDayOfMonth") = Rule.ValueOf("BYMONTHDAY", "0")
            Properties("PR_BNP_RecurrenceMonthOfYear") = Rule.ValueOf("BYMONTH", "0")
            Properties("PR_BNP_RecurrenceInstance") = If(Instance = "-1", "5", Instance)
            Properties("PR_BNP_Occurrences") = Rule.ValueOf("COUNT", "0")
            Properties("PR_BNP_NoEndDate") = If(Rule.ContainsKey("COUNT") OrElse Rule.ContainsKey("UNTIL"), "0", "1")
            ' Without UNTIL the end is the COUNT-th period after the start.
            Dim Periods As Integer = Interval * (CInt(Rule.ValueOf("COUNT", "1")) - 1)
            Dim Finish As Date = {Start.AddDays(Periods), Start.AddDays(7 * Periods), Start.AddMonths(Periods), Start.AddYears(Periods)}(Math.Max(Frequency, 0))
            If Rule.ContainsKey("UNTIL") Then Finish = DateOf("BEGIN:VEVENT" & vbLf & "UNTIL:" & Rule("UNTIL"), "UNTIL")
            Properties("PR_BNP_PatternEndDate") = DataFolder.DateText(Finish)
            Return Properties
        End Function

        ' Stores a Calendar item from the invite; 1 on success, 0 when it holds no event.
        Public Function CreateAppointmentFromString(ByVal vCal As String, ByVal ResponseType As Long, ByVal Flags As Long, ByVal ItemID As String, ByVal GMTOffset As Long) As Long
            ' Flags and GMTOffset are ignored in this stub. Times come only from the vCalendar
            ' text, through DateOf.
            If GetVCALPropVal(vCal, "UID", 0, 0) = "" Then Return 0
            Dim Store As StoreItem = Calendar()
            If ItemID = "" Then ItemID = Store.GenerateUID()
            Store.CreateItem(ItemID)
            Store.SetProperty(ItemID, "ME_ITEM_ID", ItemID)
            Store.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.MEETING")
            For Each Item As KeyValuePair(Of String, String) In PropertiesOf(vCal, ResponseType)
                Store.SetProperty(ItemID, Item.Key, Item.Value)
            Next
            Return Store.Save()
        End Function

        ' Brings the Calendar item in line with the invite and answer: 1 when it changed, 2 when
        ' nothing needed changing, 0 when there is no such item.
        Public Function UpdateAppointmentByString(ByVal vCal As String, ByVal ResponseType As Long, ByVal Flags As Long, ByVal ItemID As String, ByVal GMTOffset As Long) As Long
            Dim Store As StoreItem = Calendar()
            ' Flags and GMTOffset are ignored in this stub.
            If GetVCALPropVal(vCal, "UID", 0, 0) = "" OrElse Store.GetProperty(ItemID, "ME_ITEM_ID") = "" Then Return 0
            Dim Result As Long = 2
            For Each Item As KeyValuePair(Of String, String) In PropertiesOf(vCal, ResponseType)
                If Store.GetProperty(ItemID, Item.Key) <> Item.Value Then
                    Store.SetProperty(ItemID, Item.Key, Item.Value)
                    Result = 1
                End If
            Next
            If Result = 1 Then Store.Save()
            Return Result
        End Function

        ' The attendee's METHOD:REPLY to the invite: code 0 accepted, 1 tentative, 2 declined.
        Public Shared Function GetResponseVCal(ByVal vCal As String, ByVal ResponseCode As Long, ByVal Sender As String, ByVal Subject As String, ByVal Store As StoreItem) As String
            ' The Store argument is ignored in this stub. The reply is built only from the
            ' invite's text, Sender and Subject.
            Dim Result As String = "BEGIN:VCALENDAR" & vbCrLf & "PRODID:-//CylaTia//Calendar stand-in//EN" & vbCrLf & "VERSION:2.0" & vbCrLf & "METHOD:REPLY" & vbCrLf & "BEGIN:VEVENT" & vbCrLf
            For Each Name As String In {"UID", "SEQUENCE", "DTSTART", "DTEND", "ORGANIZER"}
                If PropertyLine(vCal, Name) <> "" Then Result &= PerformLineFolding(PropertyLine(vCal, Name)) & vbCrLf
            Next
            Result &= PerformLineFolding("SUMMARY:" & Subject) & vbCrLf
            Result &= "ATTENDEE;PARTSTAT=" & {"ACCEPTED", "TENTATIVE", "DECLINED"}(CInt(ResponseCode)) & ":MAILTO:" & Sender & vbCrLf
            Result &= "DTSTAMP:" & GetVCalTimeString(Date.UtcNow, True, "Z") & vbCrLf
            Return Result & "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf
        End Function

#End Region

    End Class

    Public Class AppointmentItems
        Public Postoffice As String
        Public Mailbox As String

        ' The page's AVAILABILITY_* values by busy status, and how they rank: out of office, then
        ' busy, then tentative, then free.
        Private Shared ReadOnly Statuses As String() = {"FREE", "BUSY", "TENTATIVE", "OOF"}
        Private Shared ReadOnly Rank As Integer() = {0, 2, 1, 3}

        Private Function Periods() As List(Of (Start As Date, Finish As Date, Status As Integer, ID As String, UID As String))
            ' All items of the Calendar folder are read, whatever their message class.
            Dim Store As New StoreItem With {.Postoffice = Postoffice, .Mailbox = Mailbox, .Folder = "Calendar"}
            Dim Result As New List(Of (Start As Date, Finish As Date, Status As Integer, ID As String, UID As String))
            For Each ID As String In Store.ItemIDs()
                Dim Start, Finish As Date
                If Date.TryParse(Store.GetProperty(ID, "PR_START_DATE"), CultureInfo.InvariantCulture, DateTimeStyles.None, Start) AndAlso Date.TryParse(Store.GetProperty(ID, "PR_END_DATE"), CultureInfo.InvariantCulture, DateTimeStyles.None, Finish) Then
                    Dim Status As Integer = Array.IndexOf(Statuses, Store.GetProperty(ID, "PR_BNP_BusyStatus").ToUpperInvariant())
                    Result.Add((Start, Finish, If(Status < 0, 1, Status), ID, Store.GetProperty(ID, "PR_BNP_AppointmentUID")))
                End If
            Next
            Return Result
        End Function

        ' The strongest availability of the items over [Start, Finish), leaving ExcludeID out.
        Private Shared Function Strongest(ByVal Items As List(Of (Start As Date, Finish As Date, Status As Integer, ID As String, UID As String)), ByVal Start As Date, ByVal Finish As Date, ByVal ExcludeID As String) As Integer
            Dim Result As Integer = 0
            For Each Item In Items
                If Item.Start < Finish AndAlso Item.Finish > Start AndAlso Rank(Item.Status) > Rank(Result) AndAlso (String.IsNullOrEmpty(ExcludeID) OrElse (Item.ID <> ExcludeID AndAlso Item.UID <> ExcludeID)) Then Result = Item.Status
            Next
            Return Result
        End Function

        ' One digit a slot of Interval minutes from Start to Finish.
        Public Function GetFreeBusyMask(ByVal Start As Date, ByVal Finish As Date, ByVal Interval As Integer, ByVal GMTOffset As Long) As String
            ' GMTOffset is ignored in this stub, so slots are taken in the same time basis as
            ' Start and Finish.
            Dim Items = Periods()
            Dim Mask As New StringBuilder()
            Dim Slot As Date = Start
            While Interval > 0 AndAlso Slot < Finish
                Mask.Append(Strongest(Items, Slot, Slot.AddMinutes(Interval), Nothing))
                Slot = Slot.AddMinutes(Interval)
            End While
            Return Mask.ToString()
        End Function

        ' 1 when an item other than ExcludeID that is not free overlaps [Start, Finish), else 0.
        Public Function CheckFreeBusy(ByVal Start As Date, ByVal Finish As Date, ByVal Interval As Integer, ByVal GMTOffset As Long, ByVal ExcludeID As String) As Long
            ' Interval and GMTOffset are ignored in this stub. The whole range is checked as one
            ' span.
            Return If(Strongest(Periods(), Start, Finish, ExcludeID) = 0, 0, 1)
        End Function

        ' How many days the GMT start lies after the local one; Offset turns the GMT start local.
        Private Shared Function DayShift(ByVal Start As Date, ByVal Offset As Long) As Integer
            Return (Start.Date - Start.AddMinutes(Offset).Date).Days
        End Function

        ' Moves a day-of-week mask (Sunday 1 … Saturday 64) by the days the offset moves the start.
        Public Shared Function AdjustDOWMask(ByVal Mask As Long, ByVal Start As Date, ByVal Offset As Long) As Long
            Select Case DayShift(Start, Offset)
                Case 1 : Return ((Mask << 1) Or (Mask >> 6)) And 127
                Case -1 : Return ((Mask >> 1) Or (Mask << 6)) And 127
            End Select
            Return Mask
        End Function

        Public Shared Function AdjustRecurrenceDayOfMonth(ByVal Day As Long, ByVal Start As Date, ByVal Offset As Long) As Long
            Dim Local As Date = Start.AddMinutes(Offset)
            Dim Moved As Long = Day + DayShift(Start, Offset)
            If Moved < 1 Then Return Date.DaysInMonth(Local.AddMonths(-1).Year, Local.AddMonths(-1).Month)
            If Moved > Date.DaysInMonth(Local.Year, Local.Month) Then Return 1
            Return Moved
        End Function

        Public Shared Function AdjustRecurrenceMonthOfYear(ByVal Month As Long, ByVal Day As Long, ByVal Start As Date, ByVal Offset As Long) As Long
            Dim Moved As Long = Day + DayShift(Start, Offset)
            If Moved < 1 Then Return If(Month = 1, 12, Month - 1)
            If Moved > Date.DaysInMonth(Start.AddMinutes(Offset).Year, CInt(Month)) Then Return If(Month = 12, 1, Month + 1)
            Return Month
        End Function
    End Class

End Namespace
