' Stand-in for the mail server's message library (CylaTia.Messages). Messages are MIME files,
' <data>/<postoffice>/<mailbox>/<folder>/<id>.eml; a sent message goes to the outgoing queue,
' <data>/queue/<id>.eml. MimeKit does the MIME work.
Imports System.IO
Imports MimeKit

Namespace CylaTia.Messages

    Public Class MailMessages
    End Class

    Public Class MailMessage
        Public Postoffice As String
        Public UserName As String
        Public Password As String
        Public MessageID As String
        Public RelativeFolderPath As String
        Public ComposeMode As Boolean
        Public ToRecipients As String
        Public FromRecipients As String
        Public HeaderContentTypeMethod As String
        Public HeaderContentType As String
        Public ContentType As String
        Public FlagStatus As String
        Public Subject As String
        Public Body As String

        Private ReadOnly Parts As New List(Of MimePart)

        Public Shared Function GetUniqueMessageID() As String
            Return MimeKit.Utils.MimeUtils.GenerateMessageId()
        End Function

        ' True when every recipient is a valid address.
        Public Function ResolveRecipients(ByVal AddToContacts As Boolean) As Boolean
            Dim Recipients As InternetAddressList = Nothing
            Return InternetAddressList.TryParse(If(ToRecipients, ""), Recipients) AndAlso Recipients.Count > 0 AndAlso Recipients.All(Function(r) TypeOf r Is MailboxAddress AndAlso CType(r, MailboxAddress).Address.Contains("@"))
        End Function

        Public Function FormatRecipientHeader(ByVal Address As String, ByVal WithName As Boolean, ByVal Encode As Boolean) As String
            Dim Parsed As MailboxAddress = Nothing
            If MailboxAddress.TryParse(Address, Parsed) Then Return Parsed.ToString()
            Return Address
        End Function

        Private Function Build() As MimeMessage
            Dim Message As New MimeMessage()
            Message.From.AddRange(InternetAddressList.Parse(FromRecipients))
            Message.To.AddRange(InternetAddressList.Parse(ToRecipients))
            Message.Subject = Subject
            Message.MessageId = MessageID.Trim("<"c, ">"c)
            Dim Text As New TextPart(If(ContentType = "text/calendar", "calendar", "plain")) With {.Text = Body}
            If ContentType = "text/calendar" AndAlso Len(HeaderContentTypeMethod) > 0 Then Text.ContentType.Parameters.Add("method", HeaderContentTypeMethod)
            If Parts.Count = 0 Then
                Message.Body = Text
            Else
                Dim Mixed As New Multipart("mixed") From {Text}
                Parts.ForEach(AddressOf Mixed.Add)
                Message.Body = Mixed
            End If
            Message.Prepare(EncodingConstraint.SevenBit)
            Return Message
        End Function

        Private Function DraftFile() As String
            Return DataFolder.MailboxPath(Postoffice, UserName, RelativeFolderPath, MessageID.Trim("<"c, ">"c) & ".eml")
        End Function

        ' Saves the message as composed so far to its folder.
        Public Sub Compose_SaveMessageDetails(ByVal WithParts As Boolean, ByVal SaveToDisk As Boolean)
            If Not SaveToDisk Then Return
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(DraftFile()))
            Build().WriteTo(DraftFile())
        End Sub

        ' Adds a part whose Data is already in the given transfer encoding.
        Public Sub Compose_AddMessagePart(ByVal Index As Integer, ByVal PartContentType As String, ByVal Data As String, ByVal ContentID As String, ByVal FileName As String, ByVal Description As String, ByVal Disposition As String, ByVal TransferEncoding As String)
            Dim Encoding As ContentEncoding
            MimeKit.Utils.MimeUtils.TryParse(TransferEncoding, Encoding)
            Parts.Add(New MimePart(PartContentType) With {
                .Content = New MimeContent(New MemoryStream(System.Text.Encoding.ASCII.GetBytes(Data)), Encoding),
                .ContentTransferEncoding = Encoding,
                .ContentDisposition = New ContentDisposition(Disposition),
                .FileName = FileName})
        End Sub

        ' Writes the message to the outgoing queue and drops its draft; 1 when sent.
        Public Function SendMessage(ByVal DeleteDraft As Boolean) As Integer
            Dim QueueFile As String = DataFolder.PathOf("queue", MessageID.Trim("<"c, ">"c) & ".eml")
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(QueueFile))
            Build().WriteTo(QueueFile)
            If DeleteDraft AndAlso File.Exists(DraftFile()) Then File.Delete(DraftFile())
            Return 1
        End Function
    End Class

End Namespace

Namespace CylaTia.Messages.Message

    Public Class Attachment
        Public Postoffice As String
        Public UserName As String
        Public MessageID As String
        Public RelativeFolderPath As String
        Public AttachmentFileName As String
        Public PostofficeRootPath As String = ""

        ' The text of the attachment of that name in the stored message; "" when there is none.
        Public Function GetAttachmentAsString() As String
            Dim FileName As String = DataFolder.MailboxPath(Postoffice, UserName, RelativeFolderPath, MessageID & ".eml")
            If Len(PostofficeRootPath) > 0 Then FileName = Path.Combine(Replace(PostofficeRootPath, "\", "/"), LCase(UserName), Replace(RelativeFolderPath, "\", "/").Trim("/"c), MessageID & ".eml")
            If Len(MessageID) = 0 OrElse Not File.Exists(FileName) Then Return ""
            For Each Part As MimePart In MimeMessage.Load(FileName).BodyParts.OfType(Of MimePart)()
                If String.Equals(Part.FileName, AttachmentFileName, StringComparison.OrdinalIgnoreCase) Then
                    Using Decoded As New MemoryStream()
                        Part.Content.DecodeTo(Decoded)
                        Return System.Text.Encoding.UTF8.GetString(Decoded.ToArray())
                    End Using
                End If
            Next
            Return ""
        End Function
    End Class

End Namespace
