' Stand-in for the mail server's client notification service (CylaTia.Connections). No push server
' runs here, so a notice is recorded for the mailbox in <data>/<postoffice>/<mailbox>/notify.log.
Imports System.IO

Namespace CylaTia.Connections

    Public Class Notify

        Public Function BuildGenericResponseHeader(ByVal NotifyType As String, ByVal Kind As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal Extra As String, ByVal Items As String) As String
            Return String.Join(vbTab, NotifyType, Kind, Postoffice, Mailbox, Folder, Extra, Items)
        End Function

        ' The list's entries, trimmed, without empty ones.
        Public Function FormatDelimitedMessageList(ByVal Items As String, ByVal Delimiter As String) As String
            Return String.Join(Delimiter, Split(Items, Delimiter).Select(Function(i) Trim(i)).Where(Function(i) i <> ""))
        End Function

        ' Records the notice for the mailbox; gives the number of clients told.
        Public Function SendToAllClients(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal Client As String, ByVal MessageText As String, ByVal Length As Integer) As Integer
            Dim FileName As String = DataFolder.MailboxPath(Postoffice, Mailbox, "notify.log")
            IO.Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            File.AppendAllText(FileName, Client & vbTab & Folder & vbTab & Left(MessageText, Length) & vbLf)
            Return 1
        End Function

    End Class

End Namespace
