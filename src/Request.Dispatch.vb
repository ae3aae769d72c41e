''' <summary>
''' How GetWebVar checks a request variable before handing it on.
''' </summary>
Public Class SessionValidation
    ''' <summary>
    ''' Only Identifier and FolderPath change what GetWebVar returns; a value asked for as Any or
    ''' FreeText comes back exactly as it was sent.
    ''' </summary>
    Public Enum ArgumentShape
        Any
        Identifier
        FolderPath
        FreeText
    End Enum
End Class

Partial Public Class Request
    Inherits System.Web.UI.Page

#Region " Request - dispatcher and login "

    ''' <summary>
    ''' Runs the command named by Cmd for the session user and writes its reply.
    ''' </summary>
    Private Sub ProcessCommand()

        ' SelectedUser is filled from the session post office and user name before any handler
        ' runs, so Contact_Save and OpenCalendar work on the logged-in mailbox, while the
        ' appointment calls below also pass gPostoffice and gUserName directly.
        SelectedUser.Postoffice = gPostoffice
        SelectedUser.Mailbox = gUserName

        Select Case Cmd
            Case "CHANGE-PASSWORD" : ChangePassword()
            Case "GET-AUTORESPONSE" : GetAutoResponse()
            Case "SET-AUTORESPONSE" : SetAutoResponse()
            Case "GET-AUTOSIGNATURE" : GetAutoSignature()
            Case "SET-MAILBOXOPTION" : SetMailboxOption()
            Case "GET-MAILBOXOPTION" : GetMailboxOption()
            ' This handler's BASEELEMENT wrapper is written here around GetDirectorySources, while
            ' the other handlers write their own; Cmd is HTML-encoded because it is echoed inside
            ' an attribute.
            Case "GET-DIRECTORYSOURCES"
                Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
                GetDirectorySources()
                Response.Write("</BASEELEMENT>")
            ' Folder is read as FolderPath, so a folder holding ".." arrives as Nothing and
            ' Contact_Save falls back to \Contacts; the id is read as Any, leaving its path and
            ' bracket checks to Contact_Save.
            Case "ADD-CONTACT" : Contact_Save(GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Any), GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath), CONTACT_ADD_MODE)
            Case "EDIT-CONTACT" : Contact_Save(GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Any), GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath), CONTACT_EDIT_MODE)
            ' Appointment_Save takes 0 for add and 1 for edit, the same numbers its Mode test
            ' uses.
            Case "ADD-APPOINTMENT" : Appointment_Save(0)
            Case "EDIT-APPOINTMENT" : Appointment_Save(1)
            Case "GET-APPOINTMENT" : Appointment_Get()
            Case "ACCEPT-MEETING" : Appointment_Attached_Accept()
            Case "TENTATIVE-MEETING" : Appointment_Attached_Tentative()
            Case "DECLINE-MEETING" : Appointment_Attached_Decline()
            ' Both free/busy commands share one routine, told apart by the second argument, with
            ' Cmd passed along.
            Case "GET-FREEBUSY" : FreeBusy_Get(Cmd, 0)
            Case "CHECK-FREEBUSY" : FreeBusy_Get(Cmd, 1)
            ' An unknown command answers with schema VALUE and a nested ERROR block rather than
            ' the RESULT shape the handlers use.
            Case Else
                Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>Unknown command</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
        End Select

    End Sub

    ''' <summary>
    ''' Logs "mailbox@postoffice" in and keeps the login in the session; 1 on success. An empty
    ''' password is refused here, because GetLogin matches on the name alone without one.
    ''' </summary>
    Private Function ProcessLogin(ByVal Username As String, ByVal Password As String) As Integer

        ' Len of Nothing is 0, so a missing name or password also returns 0 before any login
        ' object is made.
        If Len(Username) = 0 Or Len(Password) = 0 Then Return 0

        ' Using disposes the login object on every exit, including the early Return 0 when
        ' GetLogin fails.
        Using oLogin As New CylaTia.Administration.Login
            ' The account is the second "@" field: "jo@po1" gives "po1"; a name without "@" gives
            ' "" because there is no second field.
            oLogin.Account = GetListItem(Username, "@", 2)
            oLogin.UserName = Username
            oLogin.Password = Password
            If oLogin.GetLogin = 0 Then Return 0
        End Using

        ' These session values are written only after GetLogin has succeeded; the post office part
        ' is kept twice, as AUTH_ACCOUNT and as POSTOFFICE.
        Session("AUTH_USERNAME") = GetListItem(Username, "@", 1)
        Session("AUTH_ACCOUNT") = GetListItem(Username, "@", 2)
        Session("POSTOFFICE") = GetListItem(Username, "@", 2)
        Session("AUTH_PASSWORD") = Password
        ' The language is fixed at "en", so the token map path built below always uses the en map.
        Session("lang") = "en"

        ' A licensing refusal right after the login is written with the user's token map.
        oLanguageTokens = New LanguageTokens(RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") & "\Webmail-pelvezo.net-tokens-" & Session("lang") & ".map", False)

        Return 1

    End Function

#End Region

#Region " Request - variables "

    ''' <summary>
    ''' A request variable, or during a batch the current line's; Default when it was not sent or
    ''' does not fit its shape (an Identifier holding "/", "\" or "..", a FolderPath holding "..").
    ''' </summary>
    Private Function GetWebVar(ByVal Name As String, ByVal DefaultValue As String, ByVal Shape As SessionValidation.ArgumentShape) As String

        ' PageVarsStatus 1 means a batch line is active; then only its variables are consulted and
        ' the live request is not, so a name missing from the line yields DefaultValue.
        Dim Value As String = Nothing

        If PageVarsStatus = 1 Then
            If PageVars.Contains(Name) Then Value = PageVars(Name)
        Else
            ' The page's Request indexer looks the name up across query string, form, cookies and
            ' server variables.
            Value = Request(Name)
        End If

        ' Shape checks run after the lookup, so to the caller a rejected value looks like a
        ' missing one: "a/b" asked for as Identifier returns DefaultValue.
        If Value Is Nothing Then Return DefaultValue
        If Shape = SessionValidation.ArgumentShape.Identifier AndAlso (Value.Contains("/") Or Value.Contains("\") Or Value.Contains("..")) Then Return DefaultValue
        If Shape = SessionValidation.ArgumentShape.FolderPath AndAlso Value.Contains("..") Then Return DefaultValue

        Return Value

    End Function

    ''' <summary>
    ''' Takes one batch line, a URL-encoded query string, as the variables GetWebVar answers from.
    ''' </summary>
    Private Sub SetPageVars(ByVal Line As String)

        ' ParseQueryString decodes the line, so "ID=a%2Fb" yields ID "a/b"; a part without "=" is
        ' kept under a Nothing key, which the loop skips.
        Dim Vars As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Line)

        ' A fresh Collection for each line keeps nothing from the previous line; Collection keys
        ' ignore case, so GetWebVar finds "id" as well as "ID".
        PageVars = New Collection
        For Each Name As String In Vars.AllKeys
            If Name IsNot Nothing Then PageVars.Add(Vars(Name), Name)
        Next
        ' The status is raised only after PageVars is fully built.
        PageVarsStatus = 1

    End Sub

    ''' <summary>
    ''' Clearing both returns GetWebVar to reading the live request.
    ''' </summary>
    Private Sub ClearPageVars()
        PageVars = Nothing
        PageVarsStatus = 0
    End Sub

#End Region

#Region " Request - appointments "

    ''' <summary>
    ''' The caller owns the opened store and must call CloseFolder on it, as both appointment
    ''' handlers do.
    ''' </summary>
    Private Function OpenCalendar() As StoreItem
        Dim oStoreItem As New StoreItem
        oStoreItem.Postoffice = SelectedUser.Postoffice
        oStoreItem.Mailbox = SelectedUser.Mailbox
        oStoreItem.Folder = "Calendar"
        oStoreItem.MessageClass = 2
        oStoreItem.OpenFolder(1)
        Return oStoreItem
    End Function

    ''' <summary>
    ''' ADD-APPOINTMENT (Mode 0) stores a new appointment under ID or a generated UID;
    ''' EDIT-APPOINTMENT (Mode 1) changes an existing one with what the request gives.
    ''' </summary>
    Private Sub Appointment_Save(ByVal Mode As Integer)

        ' The calendar is opened before any variable is read and closed once after both branches,
        ' so every path through this method closes it.
        Dim oStoreItem As StoreItem = OpenCalendar()
        ' Read as Identifier, so an id holding "/", "\" or ".." becomes Nothing; in add mode that
        ' leads to a generated UID.
        Dim ItemID As String = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        Dim Attendees As String = GetWebVar("Attendees", Nothing, SessionValidation.ArgumentShape.FreeText)
        Dim ModifiedDate As String = ""
        Dim iResult As Long = 0

        ' Mode 0 always creates; any other mode edits only when the id exists, shown by a
        ' non-empty ME_ITEM_ID, else iResult stays 0 and the reply holds RETURNVALUE 0 with no
        ' UID.
        If Mode = 0 Then
            If Len(ItemID) = 0 Then ItemID = oStoreItem.GenerateUID()
            ' The argument after Attendees is True for any non-empty attendee list; ItemID is
            ' passed both as the item name and as the last argument.
            iResult = CreateAppointmentItem(oStoreItem, gPostoffice, gUserName, ItemID,
                GetWebVar("Subject", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("Notes", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("Location", Nothing, SessionValidation.ArgumentShape.FreeText), Attendees, Len(Attendees) > 0,
                GetWebVar("OptionalAttendees", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("StartTime", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("FinishTime", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("AllDayEvent", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("BusyStatus", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("Sensitivity", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("ReminderSet", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("ReminderMinutes", Nothing, SessionValidation.ArgumentShape.FreeText),
                SystemOption.GetSystemOption(2, gPostoffice & "/" & gUserName, "DisplayName", "", "", Nothing), GetDefaultSender(0), ModifiedDate, GMT_Offset, ItemID)
        ElseIf Len(ItemID) > 0 AndAlso oStoreItem.GetProperty(ItemID, "ME_ITEM_ID") <> "" Then
            ' The edit call passes no sender name or address, leaving those two optional arguments
            ' blank.
            iResult = UpdateAppointmentItem(oStoreItem, gPostoffice, gUserName, ItemID,
                GetWebVar("Subject", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("Location", Nothing, SessionValidation.ArgumentShape.FreeText),
                Attendees, GetWebVar("OptionalAttendees", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("StartTime", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("FinishTime", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("Notes", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("AllDayEvent", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("BusyStatus", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("Sensitivity", Nothing, SessionValidation.ArgumentShape.FreeText),
                GetWebVar("ReminderSet", Nothing, SessionValidation.ArgumentShape.FreeText), GetWebVar("ReminderMinutes", Nothing, SessionValidation.ArgumentShape.FreeText),
                ModifiedDate, , , GMT_Offset)
        End If

        oStoreItem.CloseFolder()

        ' RETURNVALUE echoes iResult as a number, so whatever the create or update call returned
        ' is reported unchanged.
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>" & vbCrLf)
        If iResult = 1 Then
            ' In add mode this is the generated UID when no usable id was sent.
            Response.Write("<UID>" & HttpUtility.HtmlEncode(ItemID) & "</UID>" & vbCrLf)
            Response.Write("<MODIFIEDDATE>" & ModifiedDate & "</MODIFIEDDATE>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' GET-APPOINTMENT answers the stored appointment ID as iCalendar, in the zone TimeZone names.
    ''' </summary>
    Private Sub Appointment_Get()

        ' Zone is Nothing when GetTimeZonebyID finds no match, and then the stored times go out
        ' unconverted.
        Dim oStoreItem As StoreItem = OpenCalendar()
        Dim ItemID As String = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        Dim TimeZone As String = GetWebVar("TimeZone", Nothing, SessionValidation.ArgumentShape.FreeText)
        Dim Zone As InteropTimeZoneInfo = modTimeZone.GetTimeZonebyID(TimeZone)
        Dim ICAL As String = ""

        If Len(ItemID) > 0 AndAlso oStoreItem.GetProperty(ItemID, "ME_ITEM_ID") <> "" Then
            ' The stored times are GMT; a timed item is handed on in the zone's local time, to pair with its TZID.
            Dim StartTime As Date = CDate(oStoreItem.GetProperty(ItemID, "PR_START_DATE"))
            Dim FinishTime As Date = CDate(oStoreItem.GetProperty(ItemID, "PR_END_DATE"))
            ' All-day items skip conversion so their dates do not shift: a midnight GMT start
            ' shown in a zone behind GMT would land on the previous day.
            If Zone IsNot Nothing AndAlso Not BoolFromString(oStoreItem.GetProperty(ItemID, "PR_BNP_AllDayEvent")) Then
                ' FindSystemTimeZoneById throws TimeZoneNotFoundException when the id is not
                ' registered on the server.
                Dim LocalZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(Zone.Id)
                ' CDate gives an Unspecified kind, which ConvertTimeFromUtc treats as UTC: 14:00
                ' stored, in a zone two hours ahead, becomes 16:00.
                StartTime = TimeZoneInfo.ConvertTimeFromUtc(StartTime, LocalZone)
                FinishTime = TimeZoneInfo.ConvertTimeFromUtc(FinishTime, LocalZone)
            End If
            ICAL = GetAppointmentAsVCal(ItemID, Nothing, "REQUEST", Nothing, StartTime, FinishTime,
                oStoreItem.GetProperty(ItemID, "PR_LOCATION"), oStoreItem.GetProperty(ItemID, "PR_SUBJECT"), oStoreItem.GetProperty(ItemID, "PR_BODY"),
                GMT_Offset, oStoreItem.GetProperty(ItemID, "PR_BNP_ReminderSet"), oStoreItem.GetProperty(ItemID, "PR_BNP_ReminderMinutesBeforeStart"),
                oStoreItem, False, TimeZone)
        End If

        oStoreItem.CloseFolder()

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        ' RETURNVALUE is 1 exactly when calendar text was produced, so a missing id, an unknown
        ' item or an empty result all answer 0.
        Response.Write("<RETURNVALUE>" & If(Len(ICAL) > 0, 1, 0) & "</RETURNVALUE>" & vbCrLf)
        If Len(ICAL) > 0 Then Response.Write("<VCALENDAR>" & CDATA(ICAL) & "</VCALENDAR>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Writes an appointment's properties; a value that is Nothing is left as it is. Busy status
    ''' may be sent as 0-3 or as FREE, TENTATIVE, BUSY or OOF.
    ''' </summary>
    Private Sub SetAppointmentProperties(ByRef oStoreItem As StoreItem, ByVal ItemID As String, ByVal sDescription As Object, ByVal sNotes As Object, ByVal sLocation As Object,
                                         ByVal sAttendees As Object, ByVal sOptionalAttendees As Object, ByVal sStartTime As Object, ByVal sFinishTime As Object,
                                         ByVal sAllDayEvent As Object, ByVal sBusyStatus As Object, ByVal sSensitivity As Object, ByVal sReminderSet As Object,
                                         ByVal sReminderMinutesBeforeStart As Object, Optional ByVal sSenderDisplayName As Object = Nothing, Optional ByVal sSenderEMail As Object = Nothing,
                                         Optional ByVal GMTOffset As Object = Nothing, Optional ByVal AppointmentUID As Object = Nothing, Optional ByVal bNewItem As Boolean = False)

        ' Array order maps numbers to names: 0 FREE, 1 TENTATIVE, 2 BUSY, 3 OOF.
        Dim BusyStatuses As String() = {"FREE", "TENTATIVE", "BUSY", "OOF"}

        ' These defaults apply only to a new item, which gets BUSY and not all-day; an edit leaves
        ' both fields untouched when they were not sent.
        If bNewItem And sBusyStatus Is Nothing Then sBusyStatus = "BUSY"
        If bNewItem And sAllDayEvent Is Nothing Then sAllDayEvent = "0"
        ' And 3 keeps the index in 0-3: "6" gives 2, BUSY, and "-1" gives 3, OOF; non-numeric text
        ' is passed on to UCase below.
        If IsNumeric(sBusyStatus) Then sBusyStatus = BusyStatuses(CInt(sBusyStatus) And 3)

        If sDescription IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_SUBJECT", sDescription)
        If sNotes IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BODY", sNotes)
        If sLocation IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_LOCATION", sLocation)
        If sAttendees IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_ATTENDEES", sAttendees)
        If sOptionalAttendees IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_OPTIONAL_ATTENDEES", sOptionalAttendees)
        ' Start and finish are stored as GMT through GetGMTDateFromString, the form
        ' Appointment_Get converts back from.
        If sStartTime IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_START_DATE", modTime.GetGMTDateFromString(sStartTime, 0, True))
        If sFinishTime IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_END_DATE", modTime.GetGMTDateFromString(sFinishTime, 0, True))
        ' Stored as TRUE or FALSE: "1" or "true" give TRUE, anything else FALSE.
        If sAllDayEvent IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BNP_AllDayEvent", BoolToString(BoolFromString(sAllDayEvent)))
        If sBusyStatus IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BNP_BusyStatus", UCase(sBusyStatus))
        ' Masked to 0-3, so 5 is stored as 1; non-numeric text becomes 0 through SafeStringToLong.
        If sSensitivity IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_SENSITIVITY", SafeStringToLong(sSensitivity) And 3)
        ' The reminder flag is stored as "1" or "0", not TRUE/FALSE; BoolFromString reads both
        ' forms back.
        If sReminderSet IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BNP_ReminderSet", If(BoolFromString(sReminderSet), "1", "0"))
        If sReminderMinutesBeforeStart IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BNP_ReminderMinutesBeforeStart", SafeStringToLong(sReminderMinutesBeforeStart))
        If sSenderDisplayName IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_SENT_REPRESENTING_NAME", sSenderDisplayName)
        If sSenderEMail IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS", sSenderEMail)
        If AppointmentUID IsNot Nothing Then oStoreItem.SetProperty(ItemID, "PR_BNP_AppointmentUID", AppointmentUID)

    End Sub

#End Region

#Region " Request - helpers "

    ''' <summary>
    ''' Splitting any "]]&gt;" across two sections stops the text from closing the section early:
    ''' "a]]&gt;b" becomes "&lt;![CDATA[a]]]]&gt;&lt;![CDATA[&gt;b]]&gt;".
    ''' </summary>
    Private Function CDATA(ByVal Text As String) As String
        Return "<![CDATA[" & Replace(Text, "]]>", "]]]]><![CDATA[>") & "]]>"
    End Function

    ''' <summary>
    ''' The text of an HTML fragment; with LineBreaks, &lt;br&gt; and the ends of paragraphs and
    ''' divisions become line breaks.
    ''' </summary>
    Private Function StripTags(ByVal Html As String, ByVal LineBreaks As Boolean) As String
        ' Breaks are inserted before tags are removed, since the marking tags are gone afterwards:
        ' "<p>a</p><p>b</p>" gives "a", CRLF, "b", the trailing break being trimmed.
        If LineBreaks Then Html = Regex.Replace(Html, "<br\s*/?>|</p>|</div>", vbCrLf, RegexOptions.IgnoreCase)
        ' Decoding after stripping keeps an encoded "&lt;b&gt;" as literal text instead of
        ' removing it as a tag.
        Return HttpUtility.HtmlDecode(Regex.Replace(Html, "<[^>]*>", "")).Trim()
    End Function

    ''' <summary>
    ''' IsNumeric rejects text that is not wholly numeric, such as "12abc", which gives 0; "2.5"
    ''' gives 2 because CLng rounds halves to even.
    ''' </summary>
    Private Function SafeStringToLong(ByVal Text As String) As Long
        If IsNumeric(Text) Then Return CLng(Val(Text))
        Return 0
    End Function

    ''' <summary>
    ''' The text between the first StartText and the EndText after it; "" when either is missing.
    ''' </summary>
    Private Function GetSubString(ByVal Text As String, ByVal StartText As String, ByVal EndText As String) As String
        ' InStr is 1-based and returns 0 when not found; the end search starts after StartText, so
        ' "x[a]y" with "[" and "]" gives "a".
        Dim StartPos As Integer = InStr(Text, StartText)
        If StartPos = 0 Then Return ""
        Dim EndPos As Integer = InStr(StartPos + Len(StartText), Text, EndText)
        If EndPos = 0 Then Return ""
        Return Mid(Text, StartPos + Len(StartText), EndPos - StartPos - Len(StartText))
    End Function

    ''' <summary>
    ''' Field Index (1-based) of a Delimiter-separated list; "" when there is no such field.
    ''' </summary>
    Private Function GetListItem(ByVal List As String, ByVal Delimiter As String, ByVal Index As Integer) As String
        ' "jo@po1" split on "@" gives "jo" for 1 and "po1" for 2; 0 or 3 give "".
        Dim Items As String() = Split(List, Delimiter)
        If Index < 1 Or Index > Items.Length Then Return ""
        Return Items(Index - 1)
    End Function

    ''' <summary>
    ''' TRUE and FALSE are spellings that BoolFromString reads back.
    ''' </summary>
    Private Function BoolToString(ByVal Value As Boolean) As String
        Return If(Value, "TRUE", "FALSE")
    End Function

    Private Function BoolFromString(ByVal Value As String) As Boolean
        ' Surrounding spaces are ignored and TRUE matches in any case: " true " is True, while
        ' "yes" or "2" is False; Nothing trims to "" and gives False.
        Return UCase(Trim(Value)) = "TRUE" Or Trim(Value) = "1"
    End Function

    Private Sub LogException(ByVal ex As Exception, ByVal Source As String)
        ' Each entry goes to standard error, prefixed with the caller's source label.
        Console.Error.WriteLine(Source & ": " & ex.ToString())
    End Sub

    ''' <summary>
    ''' RFC 5545 TEXT escaping: backslash, semicolon, comma and line breaks.
    ''' </summary>
    Private Function EncodeVTextField(ByVal Text As String) As String
        ' Backslash is escaped first so the backslashes added for the other characters are not
        ' doubled; CRLF is replaced before lone LF, so a Windows break becomes one "\n" with no
        ' stray CR.
        Return Text.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' The address the session user sends from: their reply address.
    ''' </summary>
    Private Function GetDefaultSender(ByVal Mode As Integer) As String
        ' The result depends only on the session post office and user name; Mode is not consulted.
        Return Options.GetReplyAddress(gPostoffice, gUserName)
    End Function

    Private Function IsPersonalDirectoryEntry(ByVal ItemID As String) As Boolean
        ' Ordinal and case-insensitive, so "[JO]" matches mailbox "jo", in line with the
        ' upper-cased comparison Contact_Save makes before its directory branch.
        Return String.Equals(ItemID, "[" & SelectedUser.Mailbox & "]", StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
