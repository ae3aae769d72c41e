' Stand-in for the mail server's administration library (CylaTia.Administration): logins, mailbox
' settings and options, the address map and the directory, kept as files under the data folder:
' <data>/<postoffice>/<mailbox>/mailbox.txt (login and permissions, auto-reply), options.txt (the
' mailbox's options), signature.html; <data>/addressmap.txt; <data>/<section>.txt (system options);
' <data>/<postoffice>/directory/<id>.txt (published directory entries).
Imports Microsoft.Win32

Namespace CylaTia.Administration

    Public Module RegistryAccess

        ''' <summary>
        ''' MachineName is ignored in this stub, so only the local machine's HKEY_LOCAL_MACHINE is
        ''' read. A missing key gives DefaultValue, and so does a missing value.
        ''' </summary>
        Public Function GetRegistryString(ByVal KeyName As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal MachineName As String) As String
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
                If Key Is Nothing Then Return DefaultValue
                Return CStr(Key.GetValue(ValueName, DefaultValue))
            End Using
        End Function

    End Module

    Public Module Options

        Friend Function MailboxFile(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return DataFolder.MailboxPath(Postoffice, Mailbox, "mailbox.txt")
        End Function

        Friend Function OptionsFile(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return DataFolder.MailboxPath(Postoffice, Mailbox, "options.txt")
        End Function

        ''' <summary>
        ''' Inherit is ignored in this stub. Only the mailbox's own options.txt is read, with no
        ''' fallback to wider settings.
        ''' </summary>
        Public Function GetMailboxOption(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Inherit As Boolean) As String
            Return DataFolder.Load(OptionsFile(Postoffice, Mailbox)).ValueOf(Name, DefaultValue)
        End Function

        ''' <summary>
        ''' Section is ignored in this stub. The value comes from the mailbox's options.txt, as in
        ''' GetMailboxOption.
        ''' </summary>
        Public Function GetSingleUserOptionValue(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Section As String) As String
            Return GetMailboxOption(Postoffice, Mailbox, Name, DefaultValue, False)
        End Function

        ' A system option lives in <data>/<section>.txt.
        Public Function GetOptionString(ByVal Name As String, ByVal DefaultValue As String, ByVal MachineName As String, ByVal Section As String) As String
            ' MachineName is ignored in this stub.
            Return DataFolder.Load(DataFolder.PathOf(Section & ".txt")).ValueOf(Name, DefaultValue)
        End Function

        ' The mailbox's "defaultaddress" option when set, else mailbox@postoffice.
        Public Function GetReplyAddress(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Dim Address As String = GetMailboxOption(Postoffice, Mailbox, "defaultaddress", "", False)
            If Len(Address) = 0 Then Address = Mailbox & "@" & Postoffice
            Return Address
        End Function

        ' Permissions are set in mailbox.txt by the administrator; a permission not written there is granted.
        Public Function CanChangePassword(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return DataFolder.Load(MailboxFile(Postoffice, Mailbox)).ValueOf("CanChangePassword", "1") <> "0"
        End Function

        Public Function CanConfigureAutoResponder(ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
            Return DataFolder.Load(MailboxFile(Postoffice, Mailbox)).ValueOf("CanConfigureAutoResponder", "1") <> "0"
        End Function

    End Module

    Public Class SystemOption
        Implements IDisposable

        Public Value As String
        Public ValueName As String
        Public Scope As Integer
        Public Query As String

        ' Scope 2 is a mailbox's own option; Query is "postoffice/mailbox".
        Public Function SetOption() As Integer
            Dim Owner As String() = Split(Query, "/")
            DataFolder.SetValue(OptionsFile(Owner(0), Owner(1)), ValueName, If(Value, ""))
            Return 1
        End Function

        ''' <summary>
        ''' Scope, Section and Connection are ignored in this stub. Query alone picks the mailbox
        ''' whose options.txt is read.
        ''' </summary>
        Public Shared Function GetSystemOption(ByVal Scope As Integer, ByVal Query As String, ByVal Name As String, ByVal DefaultValue As String, ByVal Section As String, ByVal Connection As Object) As String
            Dim Owner As String() = Split(Query, "/")
            Return GetMailboxOption(Owner(0), Owner(1), Name, DefaultValue, False)
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub, which keeps no resources open between calls.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Login
        Implements IDisposable

        Public Account As String
        Public UserName As String
        Public Password As String
        Public Rights As String
        Public Description As String
        Public Status As Long
        Public LastAttempt As Long
        Public LastSuccessfulLogin As Long
        Public LoginAttempts As Long

        ''' <summary>
        ''' The postoffice comes from Account, not from the text after "@" in the login name.
        ''' </summary>
        Private Shared Function LoginFile(ByVal LoginName As String, ByVal Account As String) As String
            Return MailboxFile(Account, Split(LoginName, "@")(0))
        End Function

        ' 1 when the login "mailbox@postoffice" exists and, unless Password is empty, has that password.
        Public Function GetLogin() As Integer
            If Not IO.File.Exists(LoginFile(UserName, Account)) Then Return 0
            Dim Values As Dictionary(Of String, String) = DataFolder.Load(LoginFile(UserName, Account))
            If Len(Password) > 0 AndAlso Password <> Values.ValueOf("Password") Then Return 0
            Status = CLng(Values.ValueOf("Status", "1"))
            Rights = Values.ValueOf("Rights", "")
            Description = Values.ValueOf("Description", "")
            Return 1
        End Function

        ' Stores the login's new password, status, description and rights; 1 on success.
        Public Function EditLogin(ByVal LoginName As String, ByVal NewStatus As Long, ByVal NewPassword As String, ByVal LoginAccount As String, ByVal NewDescription As String, ByVal ChangeAtNextLogin As Boolean, ByVal CannotChange As Boolean, ByVal NeverExpires As Boolean, ByVal NewRights As String) As Integer
            ' ChangeAtNextLogin, CannotChange and NeverExpires are ignored in this stub, and none
            ' of them is stored.
            Dim FileName As String = LoginFile(LoginName, LoginAccount)
            If Not IO.File.Exists(FileName) OrElse Len(NewPassword) = 0 Then Return 0
            Dim Values As Dictionary(Of String, String) = DataFolder.Load(FileName)
            Values("Password") = NewPassword
            Values("Status") = CStr(NewStatus)
            Values("Description") = NewDescription
            Values("Rights") = NewRights
            DataFolder.Save(FileName, Values)
            Return 1
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Mailbox
        Public Postoffice As String
        Public Mailbox As String

        Private Function Setting(ByVal Name As String) As String
            Return DataFolder.Load(MailboxFile(Postoffice, Mailbox)).ValueOf(Name, "")
        End Function

        Public Function GetAutoResponderStatus() As Boolean
            Return Setting("AutoResponderEnabled") = "1"
        End Function

        Public Sub SetAutoResponderStatus(ByVal Enabled As Boolean)
            DataFolder.SetValue(MailboxFile(Postoffice, Mailbox), "AutoResponderEnabled", If(Enabled, "1", "0"))
        End Sub

        ' Headers are CRLF-separated "Name: value" lines.
        Public Sub SetAutoResponderContents(ByVal Headers As String, ByVal Body As String)
            DataFolder.SetValue(MailboxFile(Postoffice, Mailbox), "AutoResponderHeaders", Headers)
            DataFolder.SetValue(MailboxFile(Postoffice, Mailbox), "AutoResponderBody", If(Body, ""))
        End Sub

        Public Function GetAutoResponderContents() As String
            Return Setting("AutoResponderBody")
        End Function

        ' The plain subject, decoded from the stored (RFC 2047) Subject header.
        Public Function GetAutoResponderSubject() As String
            For Each Header As String In Split(Setting("AutoResponderHeaders"), vbCrLf)
                If Header.StartsWith("Subject:", StringComparison.OrdinalIgnoreCase) Then Return MimeKit.Utils.Rfc2047.DecodeText(Text.Encoding.UTF8.GetBytes(Header.Substring(8).Trim()))
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The postoffice and mailbox passed in pick the file; the object's own Postoffice and
        ''' Mailbox fields are not used.
        ''' </summary>
        Public Function GetSignature(ByVal SignaturePostoffice As String, ByVal SignatureMailbox As String) As String
            Dim FileName As String = DataFolder.MailboxPath(SignaturePostoffice, SignatureMailbox, "signature.html")
            If Not IO.File.Exists(FileName) Then Return ""
            Return IO.File.ReadAllText(FileName)
        End Function
    End Class

    ' <data>/addressmap.txt maps "[SMTP:address]" to "[SF:postoffice/mailbox]".
    Public Class AddressMap
        Public Account As String
        Public SourceAddress As String
        Public DestinationAddress As String
        Public Scope As String

        Public Function GetAddressMap() As Integer
            Dim Destination As String = DataFolder.Load(DataFolder.PathOf("addressmap.txt")).ValueOf(SourceAddress)
            If Len(Destination) = 0 Then Return 0
            If Len(Account) > 0 AndAlso Not Destination.StartsWith("[SF:" & Account & "/", StringComparison.OrdinalIgnoreCase) Then Return 0
            DestinationAddress = Destination
            Return 1
        End Function
    End Class

    ''' <summary>
    ''' This stub defines only Unknown.
    ''' </summary>
    Public Enum DirectoryType
        Unknown = 0
    End Enum

    ' Published directory entries, one file each: <data>/<postoffice>/directory/<DIRECTORYID>.txt.
    Public Class Directory
        Public Account As String
        Public DirectoryLocatorID As String
        Public DirectoryEntryID As String
        Public DisplayName As String
        Public MailAddress As String
        Public EntryType As DirectoryType

        Private Filter As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Entry As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function EntryFile(ByVal Postoffice As String, ByVal EntryID As String) As String
            Return DataFolder.PathOf(LCase(Postoffice), "directory", EntryID & ".txt")
        End Function

        Public Function DirectoryEntry_Clear() As Integer
            Entry.Clear()
            Return 1
        End Function

        Public Function Directory_ClearFilter() As Integer
            Filter.Clear()
            Return 1
        End Function

        Public Function Directory_SetFilterProperty(ByVal Name As String, ByVal Value As String) As Integer
            Filter(Name) = Value
            Return 1
        End Function

        ' 1 when an entry of the filter's postoffice, mailbox and id exists.
        Public Function Directory_GetEntry() As Integer
            Dim Found As Dictionary(Of String, String) = DataFolder.Load(EntryFile(Filter.ValueOf("POSTOFFICE"), Filter.ValueOf("DIRECTORYID")))
            If Found.Count = 0 OrElse Not String.Equals(Found.ValueOf("MAILBOX"), Filter.ValueOf("MAILBOX"), StringComparison.OrdinalIgnoreCase) Then Return 0
            Return 1
        End Function

        ''' <summary>
        ''' LocatorID is ignored in this stub. Properties collect in one pending entry until
        ''' DirectoryEntry_Commit.
        ''' </summary>
        Public Function DirectoryEntry_SetProperty(ByVal LocatorID As String, ByVal Name As String, ByVal Value As Object) As Integer
            Entry(Name) = If(TypeOf Value Is Date, CDate(Value).ToString("yyyy-MM-dd"), CStr(Value))
            Return 1
        End Function

        Public Function DirectoryEntry_Commit() As Integer
            DataFolder.Save(EntryFile(Entry.ValueOf("POSTOFFICE"), Entry.ValueOf("DIRECTORYID")), Entry)
            Return 1
        End Function

        Public Function Directory_CreateEntry() As Integer
            ' In this stub, creating an entry is the same as committing it, so an existing file
            ' with that id is overwritten.
            Return DirectoryEntry_Commit()
        End Function

        Public Function RemoveDirectory() As Integer
            If Not IO.File.Exists(EntryFile(Account, DirectoryEntryID)) Then Return 0
            IO.File.Delete(EntryFile(Account, DirectoryEntryID))
            Return 1
        End Function
    End Class

End Namespace
