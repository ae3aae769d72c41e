Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports CylaTia.Administration
Imports CylaTia.Messages
Imports CylaTia.Appointments
Imports CylaTia.Framework.WebMail
Imports PriraTo
Partial Public Class Request
    Inherits Page

    Dim GMT_Offset As Long

    ''' <summary>
    ''' Handles an accept reply for a meeting. An empty Folder means the meeting is already in the
    ''' user's Calendar. Otherwise it comes from an invite attached to a message. The reply is
    ''' mailed to the organiser, and the RETURNVALUE written is the send result, or the store result
    ''' when no calendar data was found.
    ''' </summary>
    Private Function Appointment_Attached_Accept() As Integer

        Dim ResponseType As Long
        Dim MailResult As Long = 0

        Dim Appointment As CylaTia.Appointments.AppointmentItem
        Dim Store As StoreItem

        Dim AppointmentUID As String = ""
        Dim AppointmentID As String = ""
        Dim FileName As String
        Dim Attachment As CylaTia.Messages.Message.Attachment
        Dim Folder As String = ""
        Dim vCalData As String = ""

        ' Store codes are 1 accept, 2 tentative and 0 decline. GetResponseVCal and
        ' DispatchVCalResponse use a different mapping: 0 accept, 1 tentative, 2 decline.
        ResponseType = 1    ' Accept

        AppointmentUID = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        Folder = GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        FileName = GetWebVar("Filename", Nothing, SessionValidation.ArgumentShape.FreeText)

        Appointment = New CylaTia.Appointments.AppointmentItem
        Appointment.Postoffice = Me.SelectedUser.Postoffice
        Appointment.Mailbox = Me.SelectedUser.Mailbox
        Appointment.RelativeFolderPath = Me.RelativeFolderPath

        Store = New StoreItem
        Store.Postoffice = Me.SelectedUser.Postoffice
        Store.Mailbox = Me.SelectedUser.Mailbox
        Store.Folder = "Calendar"
        Store.MessageClass = 2

        ' A String compared to Nothing with = also matches "", so an empty Folder parameter takes
        ' this branch too.
        If Folder = Nothing Then

            ' We are accepting a calendar item, not an attachment
            If Store.OpenFolder(1) Then

                ' With no match, AppointmentID and vCalData stay "". Then nothing is updated, no
                ' reply is sent and the result stays 0.
                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")
                    vCalData = Store.GetProperty(AppointmentID, "PR_BNP_vCalendar")

                End If

                If Len(vCalData) > 0 Then
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)
                End If

                Store.CloseFolder()

            End If

        Else

            Attachment = New CylaTia.Messages.Message.Attachment
            Attachment.Postoffice = Me.SelectedUser.Postoffice
            Attachment.UserName = Me.SelectedUser.Mailbox
            ' In this branch the ID parameter locates the message holding the attachment. It must
            ' be set before AppointmentUID is replaced by the invite's own UID below.
            Attachment.MessageID = AppointmentUID
            Attachment.RelativeFolderPath = Folder
            Attachment.AttachmentFileName = FileName

            ' The root path is overridden only when the session holds a non-empty value.
            If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then Attachment.PostofficeRootPath = CStr(Session.Item("POSTOFFICE_ROOT_PATH"))

            vCalData = Attachment.GetAttachmentAsString()
            ' The calendar is searched by the UID inside the invite, not by the request ID.
            AppointmentUID = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "UID", 0, 0)

            If Store.OpenFolder(1) Then

                ' Check to see if we have an existing appointment matching the UID
                ' in the calendar.
                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")

                End If


                ' No calendar item carries this UID, so the meeting is stored as new.
                If AppointmentID = "" Then
                    ' Create the meeting
                    MailResult = Appointment.CreateAppointmentFromString(vCalData, ResponseType, 0, "", 0)
                Else
                    ' If we have an existing appointment

                    ' Accept the meeting
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)

                    ' It DOES depend on whether any change was required to the existing appt.
                    If MailResult = 2 Then
                        ' Whenever vCalData is non-empty, the send result below replaces this
                        ' value.
                        MailResult = 1
                    End If
                End If

                Store.CloseFolder()

            End If

        End If

        ' A reply needs the calendar text. Empty data from either branch skips sending.
        If Len(vCalData) > 0 Then

            Dim Sender As String = ""
            Dim Organiser As String = ""
            Dim OrganiserEmailAddress As String = ""
            Dim InStrPos As Integer = 0
            Dim Subject As String
            Dim vCalString As String

            Sender = GetDefaultSender(0)

            Subject = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(vCalData, "SUMMARY")
            Subject = "Accepted: " & Subject

            Organiser = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "ORGANIZER", 0, 0)
            ' InStr is 1-based and case-insensitive, so "mailto:" also matches.
            InStrPos = InStr(Organiser, "MAILTO:", CompareMethod.Text)

            If InStrPos > 0 Then
                OrganiserEmailAddress = Mid(Organiser, InStrPos + Len("MAILTO:"))
            End If

            vCalString = CylaTia.Appointments.AppointmentItem.GetResponseVCal(vCalData, 0, Sender, Subject, Store)
            MailResult = DispatchVCalResponse(vCalString, Sender, OrganiserEmailAddress, 0)

        End If

        ' Cmd is read again and HTML-encoded because it is echoed inside an attribute value.
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.FreeText)) & """>")
        Response.Write("<RETURNVALUE>" & MailResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        Return MailResult


    End Function

    ''' <summary>
    ''' Same flow as Appointment_Attached_Accept, but it stores response type 2 and replies with
    ''' code 1 and a "Tentative: " subject.
    ''' </summary>
    Private Function Appointment_Attached_Tentative() As Integer

        Dim ResponseType As Long
        Dim MailResult As Long = 0

        Dim Appointment As CylaTia.Appointments.AppointmentItem
        Dim Store As StoreItem

        Dim AppointmentUID As String = ""
        Dim AppointmentID As String = ""
        Dim FileName As String
        Dim Attachment As CylaTia.Messages.Message.Attachment
        Dim Folder As String = ""
        Dim vCalData As String = ""

        ResponseType = 2    ' Tentative

        AppointmentUID = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        Folder = GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        FileName = GetWebVar("Filename", Nothing, SessionValidation.ArgumentShape.FreeText)

        Appointment = New CylaTia.Appointments.AppointmentItem
        Appointment.Postoffice = Me.SelectedUser.Postoffice
        Appointment.Mailbox = Me.SelectedUser.Mailbox
        Appointment.RelativeFolderPath = Me.RelativeFolderPath

        Store = New StoreItem
        Store.Postoffice = Me.SelectedUser.Postoffice
        Store.Mailbox = Me.SelectedUser.Mailbox
        Store.Folder = "Calendar"
        Store.MessageClass = 2

        ' An empty Folder also takes this branch.
        If Folder = Nothing Then

            ' We are responding to a calendar item, not an attachment
            If Store.OpenFolder(1) Then

                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")
                    vCalData = Store.GetProperty(AppointmentID, "PR_BNP_vCalendar")

                End If

                If Len(vCalData) > 0 Then
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)
                End If

                Store.CloseFolder()

            End If

        Else

            Attachment = New CylaTia.Messages.Message.Attachment
            Attachment.Postoffice = Me.SelectedUser.Postoffice
            Attachment.UserName = Me.SelectedUser.Mailbox
            Attachment.MessageID = AppointmentUID
            Attachment.RelativeFolderPath = Folder
            Attachment.AttachmentFileName = FileName

            If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then Attachment.PostofficeRootPath = CStr(Session.Item("POSTOFFICE_ROOT_PATH"))

            vCalData = Attachment.GetAttachmentAsString()
            AppointmentUID = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "UID", 0, 0)

            If Store.OpenFolder(1) Then

                ' Check to see if we have an existing appointment matching the UID
                ' in the calendar.
                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")

                End If


                If AppointmentID = "" Then
                    ' Create the meeting
                    MailResult = Appointment.CreateAppointmentFromString(vCalData, ResponseType, 0, "", 0)
                Else
                    ' If we have an existing appointment

                    ' Update the existing meeting
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)

                    ' It DOES depend on whether any change was required to the existing appt.
                    If MailResult = 2 Then
                        ' Whenever vCalData is non-empty, the send result below replaces this
                        ' value.
                        MailResult = 1
                    End If
                End If

                Store.CloseFolder()

            End If

        End If


        If Len(vCalData) > 0 Then

            Dim Sender As String = ""
            Dim Organiser As String = ""
            Dim OrganiserEmailAddress As String = ""
            Dim InStrPos As Integer = 0
            Dim Subject As String
            Dim vCalString As String

            Sender = GetDefaultSender(0)

            Subject = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(vCalData, "SUMMARY")
            Subject = "Tentative: " & Subject

            Organiser = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "ORGANIZER", 0, 0)
            InStrPos = InStr(Organiser, "MAILTO:", CompareMethod.Text)

            If InStrPos > 0 Then
                OrganiserEmailAddress = Mid(Organiser, InStrPos + Len("MAILTO:"))
            End If

            ' Reply code 1 here corresponds to store code 2 above.
            vCalString = CylaTia.Appointments.AppointmentItem.GetResponseVCal(vCalData, 1, Sender, Subject, Store)
            MailResult = DispatchVCalResponse(vCalString, Sender, OrganiserEmailAddress, 1)

        End If

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.FreeText)) & """>")
        Response.Write("<RETURNVALUE>" & MailResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        Return MailResult


    End Function

    ''' <summary>
    ''' Same flow as Appointment_Attached_Accept, but it stores response type 0 and replies with
    ''' code 2 and a "Declined: " subject.
    ''' </summary>
    Private Function Appointment_Attached_Decline() As Integer

        Dim ResponseType As Long
        Dim MailResult As Long = 0

        Dim Appointment As CylaTia.Appointments.AppointmentItem
        Dim Store As StoreItem

        Dim AppointmentUID As String = ""
        Dim AppointmentID As String = ""
        Dim FileName As String
        Dim Attachment As CylaTia.Messages.Message.Attachment
        Dim Folder As String = ""
        Dim vCalData As String = ""

        ResponseType = 0    ' Decline

        AppointmentUID = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        Folder = GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        FileName = GetWebVar("Filename", Nothing, SessionValidation.ArgumentShape.FreeText)

        Appointment = New CylaTia.Appointments.AppointmentItem
        Appointment.Postoffice = Me.SelectedUser.Postoffice
        Appointment.Mailbox = Me.SelectedUser.Mailbox
        Appointment.RelativeFolderPath = Me.RelativeFolderPath

        Store = New StoreItem
        Store.Postoffice = Me.SelectedUser.Postoffice
        Store.Mailbox = Me.SelectedUser.Mailbox
        Store.Folder = "Calendar"
        Store.MessageClass = 2

        ' An empty Folder also takes this branch.
        If Folder = Nothing Then

            ' We are responding to a calendar item, not an attachment
            If Store.OpenFolder(1) Then

                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")
                    vCalData = Store.GetProperty(AppointmentID, "PR_BNP_vCalendar")

                End If

                If Len(vCalData) > 0 Then
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)
                End If

                Store.CloseFolder()

            End If

        Else

            Attachment = New CylaTia.Messages.Message.Attachment
            Attachment.Postoffice = Me.SelectedUser.Postoffice
            Attachment.UserName = Me.SelectedUser.Mailbox
            Attachment.MessageID = AppointmentUID
            Attachment.RelativeFolderPath = Folder
            Attachment.AttachmentFileName = FileName

            If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then Attachment.PostofficeRootPath = CStr(Session.Item("POSTOFFICE_ROOT_PATH"))

            vCalData = Attachment.GetAttachmentAsString()
            AppointmentUID = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "UID", 0, 0)

            If Store.OpenFolder(1) Then

                ' Check to see if we have an existing appointment matching the UID
                ' in the calendar.
                If Store.SelectItemByField("APPOINTMENTUID", AppointmentUID) = 1 Then

                    AppointmentID = Store.GetProperty("", "ME_ITEM_ID")

                End If


                If AppointmentID = "" Then
                    ' Create the meeting
                    MailResult = Appointment.CreateAppointmentFromString(vCalData, ResponseType, 0, "", 0)
                Else
                    ' If we have an existing appointment

                    ' Update the existing meeting
                    MailResult = Appointment.UpdateAppointmentByString(vCalData, ResponseType, 0, AppointmentID, Me.GMT_Offset)

                    ' It DOES depend on whether any change was required to the existing appt.
                    If MailResult = 2 Then
                        ' Whenever vCalData is non-empty, the send result below replaces this
                        ' value.
                        MailResult = 1
                    End If
                End If

                Store.CloseFolder()

            End If

        End If


        If Len(vCalData) > 0 Then

            Dim Sender As String = ""
            Dim Organiser As String = ""
            Dim OrganiserEmailAddress As String = ""
            Dim InStrPos As Integer = 0
            Dim Subject As String
            Dim vCalString As String

            Sender = GetDefaultSender(0)

            Subject = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(vCalData, "SUMMARY")
            Subject = "Declined: " & Subject

            Organiser = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(vCalData, "ORGANIZER", 0, 0)
            InStrPos = InStr(Organiser, "MAILTO:", CompareMethod.Text)

            If InStrPos > 0 Then
                OrganiserEmailAddress = Mid(Organiser, InStrPos + Len("MAILTO:"))
            End If

            ' Reply code 2 here corresponds to store code 0 above.
            vCalString = CylaTia.Appointments.AppointmentItem.GetResponseVCal(vCalData, 2, Sender, Subject, Store)
            MailResult = DispatchVCalResponse(vCalString, Sender, OrganiserEmailAddress, 2)

        End If

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.FreeText)) & """>")
        Response.Write("<RETURNVALUE>" & MailResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        Return MailResult


    End Function

    ''' <summary>
    ''' Mails a calendar response from the attendee to the organiser. ResponseType 3 sends a CANCEL
    ''' and any other value sends a REPLY. It returns 1 when sent, or when a cancel has no organiser
    ''' address. It returns 3 when sending fails and 4 when recipients do not resolve.
    ''' </summary>
    Private Function DispatchVCalResponse(ByVal VCal As String, ByVal AttendeeAddress As String, ByVal OrganiserAddress As String, ByVal ResponseType As Long) As Integer

        Dim MessageSent As Integer
        Dim Encoding As Long
        Dim IsBinary As Boolean

        ' Text that needs no encoding goes out as the text/calendar body itself. Otherwise the
        ' body is plain text and the vCalendar travels as a quoted-printable attachment.
        Encoding = 1    ' UTF-8

        IsBinary = DataStringNeedsEncoding(VCal)

        If IsBinary = True Then
            Encoding = 0    ' Quoted-printable
        End If


        Dim Message As MailMessage
        ' Subject and description come from the response vCalendar built by the caller, not from
        ' the stored item.
        Dim Description As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(VCal, "DESCRIPTION", "")
        Dim Subject As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(VCal, "SUMMARY", "")
        Dim Method As String

        If ResponseType = 3 Then
            Method = "CANCEL"
        Else
            Method = "REPLY"
        End If


        Message = New MailMessage()
        Message.Postoffice = Me.SelectedUser.Postoffice
        Message.UserName = Me.SelectedUser.Mailbox
        Message.Password = Me.gPassword
        ' Each response is composed as a new draft with its own message ID.
        Message.MessageID = MailMessage.GetUniqueMessageID
        Message.RelativeFolderPath = "/Drafts"
        Message.ComposeMode = True

        ' The raw address is set first so ResolveRecipients can check it. It is replaced by the
        ' formatted header further down.
        Message.ToRecipients = OrganiserAddress

        ' If we are attempting to cancel, and we don't have a specified bounce address
        ' then return without sending.
        If Method = "CANCEL" And OrganiserAddress.Length = 0 Then Return 1


        If Message.ResolveRecipients(False) = True Then

            Dim FromString As String
            Dim ToString As String
            Dim Body As String

            FromString = Message.FormatRecipientHeader(AttendeeAddress, False, False)
            ToString = Message.FormatRecipientHeader(OrganiserAddress, False, False)

            If Encoding = 1 Then

                ' The method header is set only in the text/calendar form. The plain-text form
                ' carries the method solely inside the attached vCalendar.
                Message.HeaderContentTypeMethod = Method
                Message.HeaderContentType = "text/calendar"
                Message.ContentType = "text/calendar"
                Body = VCal

            Else
                Body = Subject & vbCrLf

                Body = Body & vbCrLf & "Description: " & vbCrLf & "====================" & vbCrLf & Description & vbCrLf

            End If

            Message.FromRecipients = FromString
            Message.ToRecipients = ToString
            Message.FlagStatus = "0"
            Message.Subject = Subject
            Message.Body = Body

            If Encoding = 0 Then
                ' Save message to disk
                Message.Compose_SaveMessageDetails(True, True)
            Else

                ' Save message to disk
                Message.Compose_SaveMessageDetails(False, True)

            End If


            ' Recipients are resolved again after saving, because To and From now hold formatted
            ' headers.
            If Message.ResolveRecipients(False) = True Then

                If Encoding = 0 Then

                    Dim Data As Byte()
                    Dim VCalQPEncoded As String

                    ' UTF-8 bytes are encoded so non-ASCII text survives quoted-printable. For
                    ' example, "é" becomes C3 A9 and is written as "=C3=A9".
                    Data = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(VCal)
                    VCalQPEncoded = modQuotedPrintable.QuotedPrintableEncode(Data, False)
                    Message.Compose_AddMessagePart(1, "text/calendar", VCalQPEncoded, "", "appointment.vcs", "", "attachment", "quoted-printable")

                End If


                MessageSent = Message.SendMessage(True)
                If MessageSent <> 1 Then
                    ' Every send status other than 1 is reported as 3.
                    MessageSent = 3
                End If

            Else

                MessageSent = 4

            End If

        Else

            MessageSent = 4
        End If


        Return MessageSent

    End Function

    ''' <summary>
    ''' Splits a ";"-separated list and keeps field 1 of each "|"-separated entry. Entry order and
    ''' ";" positions are preserved. An empty input yields "".
    ''' </summary>
    Private Function GetAttendeeList(ByVal sAttendeeData As String) As String

        Dim AttendeeList() As String
        Dim AttendeeCount As Integer
        Dim i As Integer
        Dim Output As String = ""

        AttendeeList = Split(sAttendeeData, ";")
        AttendeeCount = UBound(AttendeeList) + 1

        For i = 0 To AttendeeCount - 1

            If i = 0 Then
                Output = GetListItem(AttendeeList(i), "|", 1)
            Else
                Output = Output + ";" + GetListItem(AttendeeList(i), "|", 1)
            End If
        Next

        Return Output

    End Function

    ''' <summary>
    ''' Writes free/busy XML for the current user, or for each listed attendee. Mode 0 writes a busy
    ''' mask per mailbox. Any other mode writes a status per mailbox, and RETURNVALUE becomes 1 if
    ''' any mailbox reports status 1.
    ''' </summary>
    Private Function FreeBusy_Get(ByVal Cmd As String, Optional ByVal Mode As Long = 0) As Integer

        Dim Mailboxes As List(Of KeyValuePair(Of String, String))
        Dim EndDate As Date
        Dim StartDate As Date
        Dim Interval As Long
        Dim ReturnValue As Long
        Dim Appointments As AppointmentItems
        Dim Attendees As String
        Dim EndDateString As String
        Dim FreeBusyMask As String
        Dim AppointmentID As String
        Dim IntervalString As String
        Dim StartDateString As String = GetWebVar("StartDate", Nothing, SessionValidation.ArgumentShape.FreeText)

        EndDateString = GetWebVar("EndDate", Nothing, SessionValidation.ArgumentShape.FreeText)
        IntervalString = GetWebVar("Interval", Nothing, SessionValidation.ArgumentShape.FreeText)
        Attendees = GetWebVar("Attendees", Nothing, SessionValidation.ArgumentShape.FreeText)
        AppointmentID = GetWebVar("ID", Nothing, SessionValidation.ArgumentShape.Identifier)

        Mailboxes = New List(Of KeyValuePair(Of String, String))

        Dim AttendeeArray() As String
        Dim AttendeeList As String
        Dim i As Integer
        Dim LocalMailbox As String
        Dim Mailbox As KeyValuePair(Of String, String)
        Dim Status As Long

        ' IsNullOrEmpty already covers Nothing. The non-short-circuit Or is harmless here.
        If Attendees Is Nothing Or String.IsNullOrEmpty(Attendees) Then
            ' Only the current user
            Mailboxes.Add(New KeyValuePair(Of String, String)(Me.SelectedUser.Mailbox, ""))
        Else
            AttendeeList = GetAttendeeList(Attendees)
            AttendeeArray = Split(AttendeeList, ";")

            If IsArray(AttendeeArray) Then
                For i = 0 To UBound(AttendeeArray)
                    ' Entries without "@" are dropped. If none remain, ITEMS is written empty.
                    If InStr(AttendeeArray(i), "@", CompareMethod.Text) > 0 Then
                        LocalMailbox = GetLocalMailbox(AttendeeArray(i))
                        ' The key is the mailbox that is queried. The value is the original
                        ' address echoed back in ADDRESS.
                        Mailboxes.Add(New KeyValuePair(Of String, String)(LocalMailbox, AttendeeArray(i)))
                    End If
                Next
            End If
        End If

        If IsNumeric(IntervalString) Then
            Interval = SafeStringToLong(IntervalString)
        Else
            ' A missing or non-numeric Interval falls back to 60.
            Interval = 60
        End If

        StartDate = modTime.GetGMTDateFromString(StartDateString, 0, True)
        EndDate = modTime.GetGMTDateFromString(EndDateString, 0, True)

        Appointments = New AppointmentItems
        Appointments.Postoffice = Me.SelectedUser.Postoffice
        Appointments.Mailbox = Me.SelectedUser.Mailbox

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<ITEMS>")

        ReturnValue = 0

        For Each Mailbox In Mailboxes

            ' One AppointmentItems object is reused, switching only its Mailbox for each attendee.
            Appointments.Mailbox = Mailbox.Key

            If Mode = 0 Then

                ' CInt throws OverflowException if Interval exceeds the Integer range.
                FreeBusyMask = Appointments.GetFreeBusyMask(StartDate, EndDate, CInt(Interval), Me.GMT_Offset)
                Response.Write("<ITEM>")
                Response.Write("<ADDRESS>" & CDATA(Mailbox.Value) & "</ADDRESS>" & vbCrLf)
                Response.Write("<FREEBUSY>" & FreeBusyMask & "</FREEBUSY>" & vbCrLf)
                ' The request strings are echoed as received, not the parsed GMT dates.
                Response.Write("<STARTDATE>" & HttpUtility.HtmlEncode(StartDateString) & "</STARTDATE>" & vbCrLf)
                Response.Write("<ENDDATE>" & HttpUtility.HtmlEncode(EndDateString) & "</ENDDATE>" & vbCrLf)
                Response.Write("</ITEM>")

            Else

                Response.Write("<ITEM>")
                Response.Write("<ADDRESS>" & CDATA(Mailbox.Value) & "</ADDRESS>" & vbCrLf)
                Status = Appointments.CheckFreeBusy(StartDate, EndDate, CInt(Interval), Me.GMT_Offset, AppointmentID)
                Response.Write("<STATUS>" & Status & "</STATUS>" & vbCrLf)
                Response.Write("</ITEM>")

                If Status = 1 Then
                    ReturnValue = 1
                End If

            End If

        Next

        Response.Write("</ITEMS>")
        Response.Write("<RETURNVALUE>" & ReturnValue & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        Return 0

    End Function

End Class
