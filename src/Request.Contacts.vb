' Saves a contact posted by the web client and writes an XML RESULT element back to the response.
' Contact_Save reads each field from request variables and MIME-encodes most of them as UTF-8
' headers. It then runs its rejection checks before opening any directory or store object. An item
' ID equal to "[" plus the selected user's mailbox is written as that user's directory entry,
' which is committed or created and then removed again unless Publish is 1. Any other ID is
' written as an item in a contacts folder of the user's store. On success every webmail client of
' the mailbox is notified and the UID and modified date are returned; otherwise a generic
' internal-error result is written.
Imports ARPDev.TransferEncoding
Imports CylaTia.Administration
Imports CylaTia.Resources

Imports CylaTia.Engine
Imports System.Web.UI
Imports CylaTia.Utilities.Compression
Imports System.Reflection
Imports CylaTia.Clients.Web

Imports ARPDev.Licensing

Partial Public Class Request
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Supplies the localized text for the access-denied and internal-error descriptions; it is
    ''' read only on those paths and must already hold a value when they run.
    ''' </summary>
    Private oLanguageTokens As LanguageTokens

#Region "Contacts"



    ''' <summary>
    ''' Mode is compared with CONTACT_ADD_MODE and CONTACT_EDIT_MODE, ItemID may be empty (a UID is
    ''' then generated for store items), and Folder is used only for store items, with "\Contacts"
    ''' as the default.
    ''' </summary>
    Private Sub Contact_Save(ByVal ItemID As String, ByVal Folder As String, ByVal Mode As Integer)

        Dim PersonalEntry As Boolean

        Dim iRet As Integer
        iRet = 0

        Dim LastModifiedDate As String
        LastModifiedDate = "0"

        Dim PublishEntry As Boolean

        Dim oDirectory As Directory

        ' DIRECTORY NODES (Email, LastName, Title, Email3_DisplayName, 
        ' Phone-M, InstantMessageUID, Email2_Address, 
        ' State, Email3_Address, Email2_DisplayName, 
        ' ProviderUID, Phone-F, PO_Box, LocationIsWork, EmailDisplayAs, 
        ' GAL, Phone-P, PublicKey, X509PublicKey, ASSISTANT, 
        ' HTTPPostURL, Sensitivity, ServerType, CERT_Emailaddress, Phone-W, 
        ' Phone-H, Notes, Nickname, ItemID, 
        ' Interests, MiddleName, FirstName, Business, Department, 
        ' EasServerID, Birthday, MSMessenger, HTTPPostType, PostalCode, 
        ' HomePage, Publish, ContactFormat, City, UID, 
        ' Name, CompanyName, PGPPublicKey, Country

        Dim FirstName, MiddleName, LastName, FullName As String
        ' Each GetWebVar result may be Nothing, and every later write is skipped for a field that
        ' is Nothing, so a request changes only the fields it actually sends.
        FirstName = EncodeMIMEHeader(GetWebVar("FirstName", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        MiddleName = EncodeMIMEHeader(GetWebVar("MiddleName", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        LastName = EncodeMIMEHeader(GetWebVar("LastName", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        FullName = EncodeMIMEHeader(GetWebVar("FullName", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")

        Dim Title, Nickname, EMail As String
        Title = EncodeMIMEHeader(GetWebVar("Title", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        Nickname = EncodeMIMEHeader(GetWebVar("NickName", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        ' Email is kept unencoded so it can be checked for characters that would need encoding and
        ' rejected outright instead of being stored in encoded form.
        EMail = GetWebVar("Email", Nothing, SessionValidation.ArgumentShape.Any)
        If StringNeedsEncoding(EMail) Then
            ' The Cmd value is passed through SecurityElement.Escape because it is placed inside
            ' an XML attribute; this early result carries no error code, unlike the failure result
            ' at the end.
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & System.Security.SecurityElement.Escape(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """>")
            Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA("The e-mail address supplied contains invalid characters") & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If
        Dim PhoneW, PhoneH, PhoneM, PhoneF, PhoneP As String
        PhoneW = EncodeMIMEHeader(GetWebVar("PhoneW", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        PhoneH = EncodeMIMEHeader(GetWebVar("PhoneH", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        PhoneM = EncodeMIMEHeader(GetWebVar("PhoneM", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")

        Dim Business, Department, Note As String
        Business = EncodeMIMEHeader(GetWebVar("Business", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        Department = EncodeMIMEHeader(GetWebVar("Department", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        ' Note, Publish, Sensitivity and Birthday are read raw, without MIME encoding; Note and
        ' Sensitivity are written only on the store-item path.
        Note = GetWebVar("Note", Nothing, SessionValidation.ArgumentShape.Any)

        Dim Publish As String
        Publish = GetWebVar("Publish", Nothing, SessionValidation.ArgumentShape.Any)

        Dim Sensitivity As String
        Sensitivity = GetWebVar("Sensitivity", Nothing, SessionValidation.ArgumentShape.Any)

        Dim StreetAddress, PostalCode, Locality, Country, Province As String
        StreetAddress = EncodeMIMEHeader(GetWebVar("StreetAddress", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        PostalCode = EncodeMIMEHeader(GetWebVar("PostalCode", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        Locality = EncodeMIMEHeader(GetWebVar("Locality", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        Country = EncodeMIMEHeader(GetWebVar("Country", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        Province = EncodeMIMEHeader(GetWebVar("Province", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")

        Dim Assistant, HomePage, MsMessenger As String
        Assistant = EncodeMIMEHeader(GetWebVar("Assistant", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        HomePage = EncodeMIMEHeader(GetWebVar("HomePage", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        PhoneF = EncodeMIMEHeader(GetWebVar("PhoneF", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        PhoneP = EncodeMIMEHeader(GetWebVar("PhoneP", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")
        MsMessenger = EncodeMIMEHeader(GetWebVar("MSMessenger", Nothing, SessionValidation.ArgumentShape.Any), "UTF-8")

        Dim Birthday As String
        Birthday = GetWebVar("Birthday", Nothing, SessionValidation.ArgumentShape.Any)

        ' SECURITY CHECK
        If Not oSecurity.HasAccess(GetWebVar("URI", Nothing, SessionValidation.ArgumentShape.Any), "F") Then
            ' Access needs the "F" right on the URI request variable; the check runs after all
            ' fields are read but before any ItemID checks or storage calls.
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & System.Security.SecurityElement.Escape(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """>")
            Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]")) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        ' IDs containing "..", "/" or "\" are refused with the same access-denied result, so an ID
        ' can never carry path separators or parent-directory steps into the directory or store
        ' calls.
        If Not String.IsNullOrEmpty(ItemID) AndAlso (ItemID.Contains("..") Or ItemID.Contains("/") Or ItemID.Contains("\")) Then
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & System.Security.SecurityElement.Escape(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """>")
            Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]")) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If


        ' A bracketed ID is accepted only when IsPersonalDirectoryEntry approves it, so the later
        ' personal-entry comparison is reached only for bracketed IDs that passed this test.
        If Not String.IsNullOrEmpty(ItemID) AndAlso ItemID.StartsWith("[") AndAlso Not IsPersonalDirectoryEntry(ItemID) Then
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & System.Security.SecurityElement.Escape(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """>")
            Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]")) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        ' A blank full name is built from the trimmed first and last names, for example "Ann" and
        ' "Lee" give "Ann Lee"; when both are missing the result is a single space, so FullName is
        ' never Nothing after this line.
        If Len(Trim(FullName)) = 0 Then FullName = Trim(FirstName) & " " & Trim(LastName)

        PersonalEntry = False

        PublishEntry = False

        ' Check the publish method
        If Not Publish Is Nothing Then
            Try
                ' Only a value that converts to 1 publishes. Nothing, other numbers or non-numeric
                ' text leave PublishEntry False, and a failed conversion is caught rather than
                ' raised.
                PublishEntry = CInt(Publish) = 1
            Catch ex As Exception
                PublishEntry = False
            End Try
        End If

        oDirectory = New Directory
        Dim DirectoryEntryExists As Boolean

        PersonalEntry = False
        DirectoryEntryExists = False

        If Not IsNothing(ItemID) Then
            ' The comparison ignores case, so with mailbox "sales" both "[SALES]" and "[sales]"
            ' select the directory path.
            If ItemID.ToUpper = "[" & SelectedUser.Mailbox.ToUpper & "]" Then
                PersonalEntry = True
            End If
        End If

        If PersonalEntry = True Then
            ' The entry and filter are cleared first so that values from earlier use of the object
            ' cannot leak into the lookup; the filter then narrows the lookup to this post office,
            ' mailbox and ID.
            iRet = oDirectory.DirectoryEntry_Clear

            iRet = oDirectory.Directory_ClearFilter
            iRet = oDirectory.Directory_SetFilterProperty("POSTOFFICE", SelectedUser.Postoffice)
            iRet = oDirectory.Directory_SetFilterProperty("MAILBOX", SelectedUser.Mailbox)
            iRet = oDirectory.Directory_SetFilterProperty("DIRECTORYID", ItemID)
            ' Directory_GetEntry returning 1 means an entry was found, which later chooses between
            ' committing an existing entry and creating a new one.
            DirectoryEntryExists = oDirectory.Directory_GetEntry = 1

            Dim DirectoryLocator As String
            ' use empty locator id
            DirectoryLocator = ""

            ' sync the values in ...
            iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "POSTOFFICE", SelectedUser.Postoffice)
            ' The owning post office, mailbox and ID are set on the entry on both paths, so a
            ' newly created entry is keyed the same way the lookup filter searched for it.
            iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "MAILBOX", SelectedUser.Mailbox)
            iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "DIRECTORYID", ItemID)

            ' object name
            If Not FullName Is Nothing Then
                ' The one full name fills the display name, its PR_ form and the subject, keeping
                ' the three in step.
                iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "DISPLAYNAME", FullName)
                iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_DISPLAY_NAME", FullName)
                iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_SUBJECT", FullName)
            End If

            ' static properties - general
            If Not EMail Is Nothing Then
                iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "EMAIL", EMail)
                iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_EMAIL_ADDRESS", EMail)
            End If

            If Not Title Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_DISPLAY_NAME_PREFIX", Title)
            If Not FirstName Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_GIVEN_NAME", FirstName)
            If Not MiddleName Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_MIDDLE_NAME", MiddleName)
            If Not LastName Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_SURNAME", LastName)
            If Not Nickname Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_NICKNAME", Nickname)
            If Not PhoneW Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_OFFICE_TELEPHONE_NUMBER", PhoneW)
            If Not PhoneM Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_CELLULAR_TELEPHONE_NUMBER", PhoneM)
            If Not PhoneH Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_HOME_TELEPHONE_NUMBER", PhoneH)
            If Not Department Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_DEPARTMENT_NAME", Department)
            If Not Business Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_COMPANY_NAME", Business)
            If Not StreetAddress Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_STREET_ADDRESS", StreetAddress)
            If Not PostalCode Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_POSTAL_CODE", PostalCode)
            If Not Locality Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_LOCALITY", Locality)
            If Not Country Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_COUNTRY", Country)
            If Not Province Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_STATE_OR_PROVINCE", Province)
            If Not Assistant Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_ASSISTANT", Assistant)
            If Not HomePage Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_BUSINESS_HOME_PAGE", HomePage)
            If Not PhoneF Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_BUSINESS_FAX_NUMBER", PhoneF)
            If Not PhoneP Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_PAGER_TELEPHONE_NUMBER", PhoneP)
            If Not MsMessenger Is Nothing Then iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_MSMESSENGER", MsMessenger)

            ' the date is in the format yyyy-mm-dd
            Try
                If Not Birthday Is Nothing And Not Birthday = "" Then
                    Dim Bday() As String
                    Dim BirthdayProperty As Date

                    Bday = Split(Birthday, "-")
                    ' For "1990-07-15" Split gives "1990", "07" and "15", giving 15 July 1990;
                    ' input such as "1990-02-30" or "1990-07" throws inside the Try and leaves the
                    ' birthday untouched.
                    BirthdayProperty = New Date(CInt(Bday(0)), CInt(Bday(1)), CInt(Bday(2)))
                    iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_BIRTHDAY", BirthdayProperty)
                Else
                    ' An empty or missing birthday is written as an empty string, which replaces
                    ' any previously stored value.
                    iRet = oDirectory.DirectoryEntry_SetProperty(DirectoryLocator, "PR_BIRTHDAY", "")
                End If
            Catch ex As Exception
                ' A birthday that cannot be set is not critical
            End Try


            ' The result reported at the end comes from whichever call here last set iRet:
            ' DirectoryEntry_Commit on commit, Directory_CreateEntry on create, or RemoveDirectory
            ' below when Publish is not 1.
            If DirectoryEntryExists Then
                ' commit the values
                iRet = oDirectory.DirectoryEntry_Commit()
            Else
                ' commit the values
                iRet = oDirectory.Directory_CreateEntry()
                ' After this line DirectoryEntryExists is True on both branches, so the removal
                ' below runs whenever PublishEntry is False.
                DirectoryEntryExists = True
            End If

            ' END OF DIRECTORY ENTRY / SYNC 

            oDirectory.Account = SelectedUser.Postoffice
            ' The object is re-pointed at the entry just saved, with an empty locator and the item
            ' ID, so that RemoveDirectory acts on that same entry.
            oDirectory.DirectoryLocatorID = ""
            oDirectory.DirectoryEntryID = ItemID


            If Not PublishEntry Then
                ' remove directory entry 
                If DirectoryEntryExists Then
                    ' Display name, mail address and entry type are blanked before removal, so the
                    ' call is identified only by account, locator and entry ID.
                    oDirectory.DisplayName = ""
                    oDirectory.MailAddress = ""
                    oDirectory.EntryType = DirectoryType.Unknown

                    iRet = oDirectory.RemoveDirectory
                End If
            End If

            ' The directory path leaves LastModifiedDate at "0", so personal entries always report
            ' a modified date of 0.
            oDirectory = Nothing


        Else
            Dim oStoreItem As StoreItem
            oStoreItem = New StoreItem
            ' Using Or rather than OrElse is harmless here, because comparing Nothing with "" in
            ' Visual Basic treats Nothing as an empty string and raises no error.
            If Folder Is Nothing Or Folder = "" Then Folder = "\Contacts"
            oStoreItem.Folder = Folder

            oStoreItem.Postoffice = SelectedUser.Postoffice
            oStoreItem.Mailbox = SelectedUser.Mailbox
            ' The message class marks anything created in the folder as a contact item.
            oStoreItem.MessageClass = MessageClassType.CYLATIA_CLASS_CONTACT

            iRet = oStoreItem.OpenFolder

            ' OpenFolder's integer result is read as a Boolean, so any nonzero value proceeds; a
            ' zero result skips the save entirely and then reaches the failure response.
            If iRet Then
                ' A generated UID replaces an empty ID in both add and edit modes, and that UID is
                ' the one returned to the client.
                If ItemID Is Nothing Or ItemID = "" Then ItemID = oStoreItem.GenerateUID()
                Try
                    If Mode = CONTACT_ADD_MODE Then
                        ' Only add mode creates the item; in edit mode the properties are set on
                        ' the existing item with this ID.
                        oStoreItem.CreateItem(ItemID)
                    End If

                    ' The item's own ID is also stored as a property so it can be read back from
                    ' the item itself.
                    oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID)


                    If Not FirstName Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_GIVEN_NAME", FirstName)
                    If Not Sensitivity Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_SENSITIVITY", Sensitivity)
                    If Not MiddleName Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_MIDDLE_NAME", MiddleName)
                    If Not LastName Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_SURNAME", LastName)
                    If Not FullName Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_DISPLAY_NAME", FullName)
                    If Not Title Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_DISPLAY_NAME_PREFIX", Title)
                    If Not Nickname Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_NICKNAME", Nickname)
                    If Not EMail Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_EMAIL_ADDRESS", EMail)
                    If Not PhoneW Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_OFFICE_TELEPHONE_NUMBER", PhoneW)
                    If Not PhoneH Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_HOME_TELEPHONE_NUMBER", PhoneH)
                    If Not PhoneM Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_CELLULAR_TELEPHONE_NUMBER", PhoneM)
                    If Not Business Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_COMPANY_NAME", Business)
                    If Not Department Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_DEPARTMENT_NAME", Department)
                    If Not Note Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_NOTE_UNICODE", Note)
                    If Not StreetAddress Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_STREET_ADDRESS", StreetAddress)
                    If Not PostalCode Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_POSTAL_CODE", PostalCode)
                    If Not Locality Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_LOCALITY", Locality)
                    If Not Country Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_COUNTRY", Country)
                    If Not Province Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_STATE_OR_PROVINCE", Province)
                    If Not Assistant Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_ASSISTANT", Assistant)
                    If Not HomePage Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_BUSINESS_HOME_PAGE", HomePage)
                    If Not PhoneF Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_BUSINESS_FAX_NUMBER", PhoneF)
                    If Not PhoneP Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_PAGER_TELEPHONE_NUMBER", PhoneP)
                    If Not MsMessenger Is Nothing Then oStoreItem.SetProperty(ItemID, "PR_MSMESSENGER", MsMessenger)
                    ' the date is in the format yyyy-mm-dd
                    Try
                        ' The same yyyy-mm-dd parsing as the directory path applies, and a bad
                        ' date is dropped in the same way without failing the save.
                        If Not Birthday Is Nothing And Not Birthday = "" Then
                            Dim Bday() As String
                            Dim BirthdayProperty As Date

                            Bday = Split(Birthday, "-")
                            BirthdayProperty = New Date(CInt(Bday(0)), CInt(Bday(1)), CInt(Bday(2)))

                            oStoreItem.SetProperty(ItemID, "PR_BIRTHDAY", BirthdayProperty)
                        Else
                            oStoreItem.SetProperty(ItemID, "PR_BIRTHDAY", "")
                        End If
                    Catch ex As Exception
                        ' A birthday that cannot be set is not critical
                    End Try


                    ' Save returning 1 is the only success value; only then is the stored
                    ' modification date read back for the response.
                    iRet = oStoreItem.Save()
                    If iRet = 1 Then
                        LastModifiedDate = oStoreItem.GetProperty(ItemID, "ME_MODIFIED_DATE")
                    End If
                Catch ex As Exception
                    ' Nothing was stored, so the save is reported as failed.
                    iRet = 0
                End Try


                ' The folder is closed whether the save succeeded or threw, since the exception is
                ' caught inside the block above.
                oStoreItem.CloseFolder()
            End If


        End If

        Dim NotifyType As String


        ' NotifyType stays "ADD" unless the mode is the edit mode, which turns it into "MOD" for
        ' the notification.
        NotifyType = "ADD"

        If Mode = CONTACT_ADD_MODE Then
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""ADD-CONTACT"">" & vbCrLf)
        ElseIf Mode = CONTACT_EDIT_MODE Then
            Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""EDIT-CONTACT"">" & vbCrLf)
            NotifyType = "MOD"
        End If

        ' Success means exactly 1 from the last call that set iRet, which differs by path: commit,
        ' create or removal for directory entries, and open or save for store items.
        If iRet = 1 Then
            ' NOTIFY EVENTS
            Dim Notify As CylaTia.Connections.Notify
            Dim MessageText As String

            Notify = New CylaTia.Connections.Notify


            ' Implement notification in webmail
            MessageText = Notify.BuildGenericResponseHeader(NotifyType, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "Contacts", "", Notify.FormatDelimitedMessageList(ItemID, ","))
            ' It is sent to every webmail client of this mailbox, with the message length passed
            ' alongside the text.
            Notify.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", MessageText, MessageText.Length)


            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            ' The UID is escaped because it comes from the request or from GenerateUID and is
            ' placed directly in XML text.
            Response.Write("<UID>" & System.Security.SecurityElement.Escape(ItemID) & "</UID>" & vbCrLf)
            Response.Write("<MODIFIEDDATE>" & LastModifiedDate & "</MODIFIEDDATE>" & vbCrLf)
        Else
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            ' Every failure from either path reports error code 3 with the localized
            ' internal-error text, so the cause of a failure is not visible to the client.
            Response.Write("<ERROR_CODE>3</ERROR_CODE>" & vbCrLf)
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

#End Region


End Class
