' Serves an XML command endpoint, and Page_Load sets every reply's content type to text/xml.
' Page_Load first handles logins, either the LOGIN command or credentials sent with any other
' command. It then checks that the session holds credentials, that the request passes validation
' and that the session cache has an entry. After that it loads the language tokens, resolves the
' working folder and dispatches to ProcessCommand, once or once per line of a BATCH. The handlers
' here read arguments through GetWebVar and identity from session values or the g* fields, and
' each writes its own result element echoing Cmd. They rely on Page_Load having set Cmd,
' gUserName, gPostoffice and oLanguageTokens first.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports CylaTia.Administration
Imports CylaTia.Clients.Web
Imports CylaTia.Store
Imports System.ComponentModel
Imports System.Web
Imports ARPDev


#Region " Request (startup page) "
Partial Public Class Request
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page_Load gives this helper the Request and Cache before the cache lookup, and the Response,
    ''' Application, session and language tokens after it.
    ''' </summary>
    Private oWebRequest As New WebRequest

#Region " Variables "

    ''' <summary>
    ''' Supplies the postoffice and mailbox that SetMailboxOption and GetMailboxOption act on, in
    ''' place of the session identity.
    ''' </summary>
    Public SelectedUser As New CylaTia.Clients.Web.User
    Dim gPassword As String = "xyz123hhhhteykjs"
    ''' <summary>
    ''' Page_Load replaces this default on every request that gets past the session checks: with the
    ''' URI, with the Folder argument, or with "\".
    ''' </summary>
    Dim RelativeFolderPath As String = "\Inbox"
    Dim gLanguage As String = "en"
    Dim gItemsPerPage As Integer = 20
    Dim gContactsPerPage As Integer = 10
    ''' <summary>
    ''' Used as a 1-based page number.
    ''' </summary>
    Dim CurrentPage As Integer = 1
    Public gUserName As String = ""
    Public gPostoffice As String = ""
    Dim gURI As String
    ''' <summary>
    ''' Filled from the Browser argument by SafeStringToLong; the values are meant to match the
    ''' BROWSER_TYPE_* constants.
    ''' </summary>
    Dim gClientBrowserType As Long

    ''' <summary>
    ''' Add and edit modes share the values 0 and 1, both for contacts and for tasks.
    ''' </summary>
    Const CONTACT_ADD_MODE = 0
    Const CONTACT_EDIT_MODE = 1

    Const TASK_ADD_MODE = 0
    Const TASK_EDIT_MODE = 1

    ''' <summary>
    ''' Browser codes run from 1 to 4, with Safari added last as 4.
    ''' </summary>
    Const BROWSER_TYPE_IE = 1
    Const BROWSER_TYPE_FF = 2
    Const BROWSER_TYPE_OTHER = 3
    Const BROWSER_TYPE_SAFARI = 4

    ''' <summary>
    ''' Feature numbers passed to IsFeatureLicensed; FEATURE_OUTLOOKSYNC is checked at login for the
    ''' MESYNC client.
    ''' </summary>
    Const FEATURE_TASKS = 1
    Const FEATURE_COLLABORATION = 2
    Const FEATURE_OUTLOOKSYNC = 101
    Const FEATURE_FILES = 201

    ''' <summary>
    ''' Seven-bit day masks: 127 is binary 1111111, so all seven bits are set, and 65 is 1000001, so
    ''' only the lowest and highest bits are set.
    ''' </summary>
    Const DOW_MASK_WEEKEND As Long = 65
    Const DOW_MASK_ANYDAY As Long = 127

    ''' <summary>
    ''' Availability codes run from 0 to 3.
    ''' </summary>
    Const AVAILABILITY_FREE As Long = 0
    Const AVAILABILITY_BUSY As Long = 1
    Const AVAILABILITY_TENTATIVE As Long = 2
    Const AVAILABILITY_OUT As Long = 3

    Dim PageVarsStatus As Long
    Dim PageVars As Collection = Nothing
    Dim boolAllowCreation As Boolean = True
    Public oMessages As New CylaTia.Messages.MailMessages
    Public oSecurity As New Security

    ''' <summary>
    ''' Allow-list for SetMailboxOption, which looks up the trimmed, lower-cased Prop name here.
    ''' Array.IndexOf only needs one match, so a name that appears twice has the same effect as one
    ''' that appears once.
    ''' </summary>
    Private Shared ReadOnly AllMailboxOptions As String() = New String() {
                                                                  "webmail-mailboxexpanded",
                                                                  "webmail-publicfoldersexpanded",
                                                                  "webmail-sharesexpanded",
                                                                  "webmail-myfilesexpanded",
                                                                  "webmail-publicfoldersexpanded",
                                                                  "webmail-messagepreviewpane",
                                                                  "webmail-allownewwindows",
                                                                  "webmail-hidebulk",
                                                                  "webmail-messagepreviewpane",
                                                                  "webmail-previewpaneorientation",
                                                                  "webmail-messageslistheight",
                                                                  "webmail-messageslistwidth",
                                                                  "webmail-leftpanewidth",
                                                                  "webmail-hidebulk",
                                                                  "webmail-favourites",
                                                                  "webmail-startuppage",
                                                                  "webmail-messagepreviewpane",
                                                                  "webmail-previewpaneorientation",
                                                                  "webmail-usedeleteditemsfolder",
                                                                  "webmail-cleardeletedonlogoff",
                                                                  "webmail-appointmentcreationmode",
                                                                  "webmail-spellcheckemailsbeforesending",
                                                                  "webmail-addnewcontactsonsend",
                                                                  "webmail-editorfontsize",
                                                                  "webmail-editorfont",
                                                                  "webmail-noteslistheight",
                                                                  "webmail-taskslistheight",
                                                                  "webmail-fileslistheight",
                                                                  "webmail-contactslistheight",
                                                                  "webmail-personalisationenabled",
                                                                  "webmail-watermarkurl",
                                                                  "webmail-watermarkposition",
                                                                  "webmail-interfaceopacity",
                                                                  "webmail-watermarktiling",
                                                                  "webmail-allownewwindows",
                                                                  "webmail-enablesecretquestions",
                                                                  "webmail-secretquestion#1",
                                                                  "webmail-secretanswer#1",
                                                                  "webmail-secretquestion#2",
                                                                  "webmail-secretanswer#2",
                                                                  "webmail-enablealternateemail",
                                                                  "webmail-alternateemail",
                                                                  "globaladdresslist",
                                                                  "messagereportasspam",
                                                                  "autocomplete",
                                                                  "spamfiltering",
                                                                  "banneradvertisingenabled",
                                                                  "calendaring enabled",
                                                                  "theme",
                                                                  "mailbox-spamfilteringaction-low",
                                                                  "mailbox-spamfilteringaction-medium",
                                                                  "mailbox-spamfilteringaction-high",
                                                                  "mailbox-spamfilteringdata-low",
                                                                  "mailbox-spamfilteringdata-medium",
                                                                  "mailbox-spamfilteringdata-high",
                                                                  "mailbox-spamfilteringstatus",
                                                                  "mailbox-mailboxrulesstatus",
                                                                  "usedesktopwebmail",
                                                                  "publish access mode",
                                                                  "calendarview",
                                                                  "startworkday",
                                                                  "endworkday",
                                                                  "workdaysonly",
                                                                  "displayname",
                                                                  "defaultaddress",
                                                                  "smtp-greylisting",
                                                                  "xmpp-autologin",
                                                                  "charset",
                                                                  "timezone",
                                                                  "culture",
                                                                  "autoresponderrestrictionstate",
                                                                  "autoresponderstarttime",
                                                                  "autoresponderendtime",
                                                                  "autoresponderfinishtime",
                                                                  "msgformat",
                                                                  "contactviewtype",
                                                                  "mailbox-autosignatureenabled"
                                                              }

#End Region

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs at Init, before Page_Load, and only calls the designer's empty InitializeComponent.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Request - licensing failure response "

    ''' <summary>
    ''' Tells the client that the licence blocks the requested feature. RETURNVALUE 5 marks this
    ''' case, separate from 0 (login failure) and 1 (success).
    ''' </summary>
    Private Sub NotLicensedResponse()
        ' The Cmd argument is read again here and not taken from the Cmd field, so the METHOD
        ' attribute echoes the raw request argument, HTML-encoded.
        Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)) & """>" & vbCrLf)
        Response.Write("<RETURNVALUE>5</RETURNVALUE>" & vbCrLf)
        Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-TheLicenseForThisSoftwarePreventsAccessToRequestedFunctionality]", True)) & "</ERROR_DESCRIPTION>")
        Response.Write("</BASEELEMENT>")
        ' Response.End ends the request here, so the caller's code after this call never runs. At
        ' login this means no success element follows.
        Response.End()
    End Sub

#End Region

#Region " Request - return the directory sources for a specified user "

    ''' <summary>
    ''' Writes only ITEM elements with no enclosing element. IDs 0 (contacts) and 1 (global address
    ''' list) are written every time, and ID 2 only when the user's WebMail-LDAP option is "1".
    ''' </summary>
    Private Function GetDirectorySources() As Integer
        Response.Write("<ITEM ID=""0""><NAME>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]", True)) & "</NAME></ITEM>")
        Response.Write("<ITEM ID=""1""><NAME>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]", True)) & "</NAME></ITEM>")

        Dim LDAPActive As String

        ' The option is looked up for the current postoffice and user with "0" as the fallback, so
        ' an unset option hides the LDAP entry.
        LDAPActive = Options.GetSingleUserOptionValue(gPostoffice, gUserName, "WebMail-LDAP", "0", "")
        If LDAPActive = "1" Then
            Response.Write("<ITEM ID=""2""><NAME>LDAP Directory</NAME></ITEM>")
        End If

    End Function

#End Region '// Directory Sources 

#Region "Req - Utility"

    ''' <summary>
    ''' Returns the attribute text " dir=""RTL"" ", ready to splice into a tag, when sLang is in the
    ''' configured RTL list, and an empty string otherwise.
    ''' </summary>
    Shared Function CheckForRTL(ByVal sLang As String) As String
        Dim sTestData As String = ""
        ' The list is read from the options store on every call and is not cached. Entries must be
        ' comma-separated with no spaces, because " he" would not match "he".
        Dim sRTL As String = CylaTia.Administration.Options.GetOptionString("RTL Languages", "", "", "WebMail")
        ' Commas are put around both, so only a whole entry matches, the last one too. Example: list
        ' "ar,he" and lang "he" test ",ar,he," for ",he,". CompareMethod.Text makes the match
        ' case-insensitive.
        If InStr("," & sRTL & ",", "," & sLang & ",", CompareMethod.Text) > 0 Then
            sTestData = " dir=""RTL"" "
        End If
        Return sTestData
    End Function

    ''' <summary>
    ''' Does the same whole-entry, case-insensitive test as CheckForRTL but returns a Boolean
    ''' instead of attribute text.
    ''' </summary>
    Public Shared Function IsRTL(ByVal sLang As String) As Boolean
        Dim sRTL As String = CylaTia.Administration.Options.GetOptionString("RTL Languages", "", "", "WebMail")
        If InStr("," & sRTL & ",", "," & sLang & ",", CompareMethod.Text) > 0 Then
            Return True
        End If
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Read from the request in Page_Load and read again for each BATCH line. Every handler echoes
    ''' it, HTML-encoded, in its METHOD attribute.
    ''' </summary>
    Dim Cmd As String = ""

    ''' <summary>
    ''' Runs the request through a fixed order of gates: explicit LOGIN, credentials sent with the
    ''' command, session credentials, request validation, session cache, then setup and dispatch.
    ''' Each gate that fails writes a TIMEOUT or error element and stops.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Read before anything else, so even the failure replies below can echo the command name.
        Cmd = GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)
        ' Set before any output is written, so every reply from this page, errors included, goes
        ' out as XML.
        Response.ContentType = "text/xml"

        ' Process the incomming LOGIN request ( Set the session variables )
        '---------------------------------------------------------------------------------

        If Cmd = "LOGIN" Then

            ' ProcessLogin returning 1 means success, and any other value is a failure. A LOGIN
            ' request never reaches the command dispatch below, because both of its branches end
            ' the response.
            If ProcessLogin(GetWebVar("Username", Nothing, SessionValidation.ArgumentShape.Any), GetWebVar("Password", Nothing, SessionValidation.ArgumentShape.Any)) <> 1 Then

                Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>Invalid Username or Password</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Response.End()


            Else

                'AUTHENTICATION for Outlook Sync
                '---------------------------------------------------------------------------------
                'Here we need to check that the Outlook Sync Feature is licensed otherwise we should not be sorting contacts etc...
                If GetWebVar("Client", Nothing, SessionValidation.ArgumentShape.Any) = "MESYNC" Then
                    ' Only clients that identify as MESYNC need the FEATURE_OUTLOOKSYNC licence.
                    ' NotLicensedResponse ends the request, so the success element below is not
                    ' written for them.
                    If IsFeatureLicensed(FEATURE_OUTLOOKSYNC) = False Then
                        NotLicensedResponse()
                    End If
                End If

                ' A successful LOGIN replies with only RETURNVALUE 1. The credentials are kept by
                ' ProcessLogin, and later requests are authenticated from the session.
                Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
                Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
                Response.Write("</BASEELEMENT>")

                ' Ends the request so that a LOGIN request is not also run as a command.
                Response.End()

            End If

        End If

        ' Try to process the Login Process incase someone is trying to sneak the login properties into the CMD itself
        '---------------------------------------------------------------------------------

        If Len(GetWebVar("Username", Nothing, SessionValidation.ArgumentShape.Any)) > 0 And Len(GetWebVar("Password", Nothing, SessionValidation.ArgumentShape.Any)) > 0 Then
            ' Lets any command carry its own Username and Password. Success falls through to the
            ' normal checks, and failure writes the login error and clears the session.
            If ProcessLogin(GetWebVar("Username", Nothing, SessionValidation.ArgumentShape.Any), GetWebVar("Password", Nothing, SessionValidation.ArgumentShape.Any)) <> 1 Then

                Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>Invalid Username or Password</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")

                ' Blanking both session values makes later requests from this session fail the
                ' session-credential check and get a TIMEOUT reply.
                Session("AUTH_USERNAME") = ""
                Session("AUTH_PASSWORD") = ""
                Response.End()

            End If

        End If

        ' We have a timeout at this point.
        '---------------------------------------------------------------------------------

        If Len(Session("AUTH_USERNAME")) <= 0 Or Len(Session("AUTH_PASSWORD")) <= 0 Then

            ' A reply with SCHEMA "TIMEOUT" tells the client that the session has no login.
            ' Return, not Response.End, is used, so the page lifecycle still completes without
            ' dispatching.
            Response.Write("<BASEELEMENT SCHEMA=""TIMEOUT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Return

        End If

        ' Check to see if we have a HACK Attempt!
        '---------------------------------------------------------------------------------
        If WebRequest.RequestValidationFailed(Me.Request, Session.SessionID) Then

            Response.Write("<BASEELEMENT SCHEMA=""TIMEOUT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Response.End()
            Return

        End If

        ' Set some variables
        '---------------------------------------------------------------------------------

        gUserName = Session("AUTH_USERNAME")
        ' The postoffice comes from AUTH_ACCOUNT. SetAutoResponse and GetAutoSignature use these
        ' fields, while ChangePassword and the auto-responder mailbox read the session directly.
        gPostoffice = Session("AUTH_ACCOUNT")
        gPassword = Session("AUTH_PASSWORD")
        gLanguage = Session("lang")

        Dim bCached As Long

        ' Request and Cache must be set before LoadFromCache, which looks up the entry for this
        ' session.
        oWebRequest.Request = Me.Request
        oWebRequest.Cache = Cache

        ' A result of 0 means no cache entry was found.
        bCached = oWebRequest.LoadFromCache("ASP.NET_SessionId")

        ' And binds more tightly than AndAlso, so this reads as bCached = 0 AndAlso (account empty
        ' And username empty).
        If bCached = 0 AndAlso Len(CStr(Session("AUTH_ACCOUNT"))) = 0 And Len(CStr(Session("AUTH_USERNAME"))) = 0 Then


            ' IT'S A HACK ATTEMPT - since there is no entry in the session cache, and this 
            ' is where we send things from sessions first, this session does not exist.
            ' Effectively do not log the attempt but show this user the door.
            '---------------------------------------------------------------------------------
            Response.Write("<BASEELEMENT SCHEMA=""TIMEOUT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Return

        Else

            ' We have entries in our cache, so this session exists and we should have the information in our cache
            '---------------------------------------------------------------------------------

            oWebRequest.Request = Me.Request
            ' The Response and Application are attached only once the session has passed the
            ' checks, just before UpdateFromSession copies the session values in.
            oWebRequest.Response = Response
            oWebRequest.Application = Application

            ' Must run before oLanguageTokens is assigned below, because the helper is refreshed
            ' from the session first.
            oWebRequest.UpdateFromSession(Session)

            ' Reset the web request settings if necessary - this should always now be in the session or in the cache
            '---------------------------------------------------------------------------------

            Dim sTokenMapFile As String

            ' Path example: with lang "en" this gives "<Application
            ' Directory>\Webmail-pelvezo.net-tokens-en.map".
            sTokenMapFile = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") & "\Webmail-pelvezo.net-tokens-" & Session("lang") & ".map"

            ' Token lookups in every handler's error text go through this object, so it has to be
            ' built before ProcessCommand runs.
            oLanguageTokens = New LanguageTokens(sTokenMapFile, False)
            oWebRequest.oLanguageTokens = oLanguageTokens

            ' Work out the browser type
            '---------------------------------------------------------------------------------
            gClientBrowserType = SafeStringToLong(GetWebVar("Browser", Nothing, SessionValidation.ArgumentShape.Any))

            '---------------------------------------------------------------------------------
            ' Retrieve Folder 
            ' If one is set then grab it else assume we are looking at the inbox
            '---------------------------------------------------------------------------------
            If GetWebVar("URI", Nothing, SessionValidation.ArgumentShape.Any) <> "" Then

                ' A URI argument takes precedence over Folder. Forward slashes become backslashes,
                ' so a resource of "/Inbox/Work" gives "\Inbox\Work".
                RelativeFolderPath = Replace(Security.GetResourceFromURI(GetWebVar("URI", Nothing, SessionValidation.ArgumentShape.Any)), "/", "\")

            Else

                ' Folder is read with the FolderPath argument shape, while URI above is read with
                ' Any.
                If GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath) <> "" Then
                    RelativeFolderPath = Replace(GetWebVar("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath), "/", "\")
                Else
                    ' With neither URI nor Folder given, the working folder is the root "\" and
                    ' not the field's "\Inbox" default.
                    RelativeFolderPath = "\"
                End If

            End If


            ' Look for a batch poking about in pagevars
            '---------------------------------------------------------------------------------


            If Cmd = "BATCH" Then

                ' Turning buffering off sends each command's output as soon as it is written,
                ' instead of holding the whole batch.
                Response.Buffer = False

                Dim cmds As String()
                ' Each CRLF-separated line is one command. A trailing CRLF produces an extra empty
                ' final element, which still counts in LENGTH and is still processed.
                cmds = Split(Request("Batch"), vbCrLf)

                ' LENGTH is the number of split lines. For example, two lines joined by one CRLF
                ' give LENGTH="2".
                Response.Write("<BATCH SCHEMA=""RESULTS"" METHOD=""BATCH"" LENGTH=""" & cmds.Length & """>" & vbCrLf)

                Dim counter As Long

                For counter = 0 To cmds.Length - 1

                    ' SetPageVars loads this line as the argument source, so the GetWebVar call on
                    ' the next line, and the ones inside ProcessCommand, read this line's values.
                    SetPageVars(cmds(counter))
                    ' Cmd must be refreshed for each line, because the handlers echo it and
                    ' ProcessCommand dispatches on it.
                    Cmd = GetWebVar("Cmd", Nothing, SessionValidation.ArgumentShape.Any)

                    ProcessCommand()

                Next

                Response.Write("</BATCH>")

                ' Clears the batch arguments once every line has run.
                ClearPageVars()

            Else

                ' Without BATCH, the command runs once against the request's own arguments.
                ProcessCommand()

            End If

        End If

    End Sub

#Region "Auth Stuff"

    ''' <summary>
    ''' Changes the current user's password and keeps their status, description and rights. It looks
    ''' the login up once without a password to read those values, checks permission, then looks it
    ''' up again with the old password before calling EditLogin.
    ''' </summary>
    Sub ChangePassword()

        Dim sPassword As String
        Dim sNewPassword As String

        Dim iResult As Integer
        Dim sError As String

        sPassword = GetWebVar("Password", Nothing, SessionValidation.ArgumentShape.Any)
        sNewPassword = GetWebVar("NewPassword", Nothing, SessionValidation.ArgumentShape.Any)

        Dim sDescription As String
        Dim sRights As String
        Dim lStatus As Integer


        sError = ""
        iResult = 1

        ' The login name is built as user@account, the same form used for both lookups and for
        ' EditLogin.
        Using oLogin As New CylaTia.Administration.Login

            sDescription = ""
            sRights = ""

            oLogin.Account = Session("AUTH_ACCOUNT")

            oLogin.UserName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")

            ' The -1 and empty values are set on every field before GetLogin, so nothing is left
            ' from defaults; GetLogin returning non-zero means the login was found.
            oLogin.LastAttempt = -1
            oLogin.LastSuccessfulLogin = -1
            oLogin.LoginAttempts = -1
            oLogin.Password = ""
            oLogin.Rights = ""
            oLogin.Status = -1

            ' Status, rights and description are saved here so that EditLogin can write them back
            ' unchanged.
            If oLogin.GetLogin <> 0 Then

                lStatus = oLogin.Status
                sRights = oLogin.Rights
                sDescription = oLogin.Description

            Else

                iResult = 0
                sError = "Hmmm.... strangely we do not know who you are!"

            End If

            If iResult = 1 Then

                ' The permission check uses Session("POSTOFFICE") and AUTH_USERNAME, not
                ' AUTH_ACCOUNT.
                If Options.CanChangePassword(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then

                    Using oLoginEdit As New CylaTia.Administration.Login

                        'We are running under a normal user login, so 
                        'we need to be able to set their password and
                        'settings, but only their OWN settings.
                        'We are also running this in an account context.
                        oLoginEdit.Account = Session("AUTH_ACCOUNT")

                        oLoginEdit.LastAttempt = -1
                        oLoginEdit.LastSuccessfulLogin = -1
                        oLoginEdit.LoginAttempts = -1
                        oLoginEdit.Rights = ""
                        oLoginEdit.Status = -1
                        oLoginEdit.UserName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")

                        ' The second lookup includes the old password, so GetLogin returning
                        ' non-zero here is taken as proof of the old password.
                        If Len(sPassword) > 0 Then
                            oLoginEdit.Password = sPassword
                        Else
                            ' An empty old password is replaced by a fixed string before the
                            ' lookup, so an empty value is never sent as the password.
                            oLoginEdit.Password = "01pwddoesnotmatchany01"
                        End If

                        If oLoginEdit.GetLogin <> 0 Then

                            Dim sLoginName As String
                            sLoginName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")
                            Try
                                ' EditLogin gets the saved status, description and rights, so only
                                ' the password changes; a return of 1 is success.
                                iResult = oLoginEdit.EditLogin(sLoginName, lStatus, sNewPassword, Session("AUTH_ACCOUNT"), sDescription, False, False, False, sRights)
                                If iResult <> 1 Then
                                    sError = oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheaccountcouldnotbefound.]", True)
                                End If

                            Catch u As Exception
                                ' Err is set alongside the caught exception in VB, so Err.Number
                                ' provides the code shown in the message.
                                iResult = 0
                                sError = oLanguageTokens.GetTokenValue("[ME_TXT-Error(EditLogin)]", True) & ": " & CStr(Err.Number) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-Anerroroccuredchangingthepasswordof]", True) & " [" & Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT") & "]."
                            End Try

                        Else

                            iResult = 0
                            sError = oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheoldpasswordwasprobablywrong.]", True)

                        End If

                    End Using

                Else

                    iResult = 0
                    sError = "Password change not permitted to this user"

                End If

            End If

        End Using


        ' The reply carries RETURNVALUE 1 on success, or 0 with ERRORDETAILS on any failure:
        ' unknown login, permission refused, wrong old password or an EditLogin error.
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>")

        If iResult <> 1 Then
            Response.Write("<ERRORDETAILS>" & sError & "</ERRORDETAILS>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

#End Region

#Region " GetAutoResponse "

    ''' <summary>
    ''' Reads the auto-responder for the session's account and user and returns ENABLED (1 or 0),
    ''' SUBJECT and BODY.
    ''' </summary>
    Sub GetAutoResponse()

        Dim sAutoReply As String
        Dim iAutoReplyMode As Integer

        ' These starting values are all replaced by what the mailbox returns below.
        iAutoReplyMode = 1

        Dim sSubject As String

        sSubject = "Gone fishing"
        sAutoReply = "away"


        Dim oMailbox As New CylaTia.Administration.Mailbox

        oMailbox.Postoffice = Session("AUTH_ACCOUNT")
        oMailbox.Mailbox = Session("AUTH_USERNAME")

        ' The Boolean status is mapped to 1 or 0 for the ENABLED element.
        If oMailbox.GetAutoResponderStatus Then
            iAutoReplyMode = 1
        Else
            iAutoReplyMode = 0
        End If

        sSubject = oMailbox.GetAutoResponderSubject
        sAutoReply = oMailbox.GetAutoResponderContents

        ' The subject and body are wrapped with CDATA so that text containing markup does not
        ' break the XML.
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<ENABLED>" & iAutoReplyMode & "</ENABLED>")
        Response.Write("<SUBJECT>" & CDATA(sSubject) & "</SUBJECT>")
        Response.Write("<BODY>" & CDATA(sAutoReply) & "</BODY>")
        Response.Write("</BASEELEMENT>")

    End Sub

#End Region

#Region " SetAutoResponse "

    ''' <summary>
    ''' Saves the auto-responder subject, body and on/off state after checking permission. The
    ''' stored contents begin with From, Subject and Reply-To header lines built from the user's
    ''' reply address and display name.
    ''' </summary>
    Sub SetAutoResponse()

        Dim sAutoReply As String

        Dim iAutoReplyMode As Integer

        ' Only an Enabled value of exactly 1 turns the responder on. Any other integer, such as 0
        ' or 2, turns it off.
        iAutoReplyMode = CInt(GetWebVar("Enabled", Nothing, SessionValidation.ArgumentShape.Any))
        Dim sSubject As String = GetWebVar("Subject", Nothing, SessionValidation.ArgumentShape.Any)

        sAutoReply = GetWebVar("Body", Nothing, SessionValidation.ArgumentShape.Any)

        Dim iResult As Integer
        iResult = 1

        Dim sError As String
        sError = ""

        ' A user without permission skips every write and gets RETURNVALUE 0 with the error text.
        If Options.CanConfigureAutoResponder(Session("POSTOFFICE"), Session("AUTH_USERNAME")) = False Then
            iResult = 0
            sError = "Configuring of auto response not permitted to this user"
            ' Jumps to the shared reply-writing code so that both outcomes produce the same
            ' element shape.
            GoTo Write_Result
        End If

        Dim oMailbox As New CylaTia.Administration.Mailbox
        oMailbox.Postoffice = Session("AUTH_ACCOUNT")
        oMailbox.Mailbox = Session("AUTH_USERNAME")

        Dim sFrom As String
        Dim sFromAddress As String

        ' The reply address fills both From and Reply-To.
        sFromAddress = Options.GetReplyAddress(gPostoffice, gUserName)
        ' Scope 2 with "postoffice/user" reads the user-level DisplayName, using the same scope
        ' and query shape that SetMailboxOption writes.
        sFrom = CylaTia.Administration.SystemOption.GetSystemOption(2, gPostoffice & "/" & gUserName, "DisplayName", "", "", Nothing)

        ' With display name D and reply address R this gives From: "D" <R>, and with no display
        ' name it gives From: R.
        If Len(sFrom) = 0 Then
            sFrom = "From: " & sFromAddress
        Else
            sFrom = "From: """ & sFrom & """ <" & sFromAddress & ">"
        End If

        ' The subject is MIME-encoded as UTF-8, so non-ASCII text stays valid in a header. The
        ' headers are joined with CRLF.
        sFrom = sFrom & vbCrLf & "Subject: " & TransferEncoding.EncodeMIMEHeader(sSubject, "UTF-8", False, False)
        sFrom = sFrom & vbCrLf & "Reply-To: <" & sFromAddress & ">"

        ' The header block goes in as the first argument and the body as the second.
        oMailbox.SetAutoResponderContents(sFrom, sAutoReply)

        If iAutoReplyMode = 1 Then
            oMailbox.SetAutoResponderStatus(True)
        Else
            oMailbox.SetAutoResponderStatus(False)
        End If

        iResult = 1


' Both paths reach this label: the permission failure through GoTo, and success by falling
' through.
Write_Result:

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>")

        ' An error description is written only on failure, wrapped with CDATA.
        If iResult <> 1 Then
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(sError) & "</ERROR_DESCRIPTION>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

#End Region

#Region " GetAutoSignature "

    ''' <summary>
    ''' Returns the current user's signature, unchanged when HTMLFormat is "1" and passed through
    ''' StripTags otherwise.
    ''' </summary>
    Sub GetAutoSignature()

        Dim bConvertToHTML As Boolean

        ''-----------------------------------------------------------
        ''get the users settings
        ''-----------------------------------------------------------
        Dim oMailbox As New CylaTia.Administration.Mailbox
        oMailbox.Postoffice = gPostoffice
        oMailbox.Mailbox = gUserName

        Dim sSig As String

        ' Uses gPostoffice and gUserName, which Page_Load filled from the session.
        sSig = oMailbox.GetSignature(gPostoffice, gUserName)

        ' Any HTMLFormat value other than exactly "1", including a missing one, selects the
        ' StripTags path.
        bConvertToHTML = (GetWebVar("HTMLFormat", Nothing, SessionValidation.ArgumentShape.Any) = "1")

        If bConvertToHTML = False Then

            sSig = StripTags(sSig, True)

        End If

        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<SIGNATURE>" & CDATA(sSig) & "</SIGNATURE>")
        Response.Write("</BASEELEMENT>")


    End Sub

#End Region '' GetAutoSignature


    ''' <summary>
    ''' Writes one user-level option, but only if its name is in AllMailboxOptions. Names not in the
    ''' list get an error element and nothing is saved.
    ''' </summary>
    Public Sub SetMailboxOption()
        ' The name is trimmed and lower-cased for the check, so " Theme " matches "theme". A name
        ' outside the list gets an ERROR element with no RETURNVALUE.
        If Array.IndexOf(AllMailboxOptions, Trim(GetWebVar("Prop", Nothing, SessionValidation.ArgumentShape.Any)).ToLowerInvariant) < 0 Then
            Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
            Response.Write("<ERROR>" & vbCrLf)
            Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
            Response.Write("<ERRORDETAILS>Invalid option</ERRORDETAILS>" & vbCrLf)
            Response.Write("</ERROR>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If
        ' SystemOption is disposed at the end of the Using block, after the reply has been
        ' written.
        Using oSysOpts As New SystemOption
            oSysOpts.Value = GetWebVar("Val", Nothing, SessionValidation.ArgumentShape.Any)
            ' ValueName keeps the caller's casing, trimmed, while the comparison below uses a
            ' lower-cased copy.
            oSysOpts.ValueName = Trim(GetWebVar("Prop", "", SessionValidation.ArgumentShape.Any))
            ' Scope 2 with "postoffice/mailbox" targets the option for SelectedUser alone.
            oSysOpts.Scope = 2
            oSysOpts.Query = SelectedUser.Postoffice & "/" & SelectedUser.Mailbox
            Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)

            Dim propName As String = oSysOpts.ValueName.ToLowerInvariant.Trim

            ' These two names return RETURNVALUE 0 and are not saved, even when they reach this
            ' point.
            If propName = "mailbox-dropeventstatus" OrElse _
               propName = "mailbox-dropevent" Then

                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Else
                ' Every other allowed name is saved and returns RETURNVALUE 1.
                oSysOpts.SetOption()
                Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            End If

            ' An ERROR element with empty details is written in both branches, so clients see the
            ' same element shape either way.
            Response.Write("<ERROR>" & vbCrLf)
            Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
            Response.Write("<ERRORDETAILS></ERRORDETAILS>" & vbCrLf)
            Response.Write("</ERROR>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End Using
    End Sub

    ''' <summary>
    ''' Reads one option for SelectedUser and echoes its name and value, both HTML-encoded. Unlike
    ''' SetMailboxOption, it does not check the name against AllMailboxOptions.
    ''' </summary>
    Public Sub GetMailboxOption()
        Dim oMailBox As New CylaTia.Administration.Mailbox

        oMailBox.Mailbox = SelectedUser.Mailbox
        oMailBox.Postoffice = SelectedUser.Postoffice

        Response.Write("<BASEELEMENT SCHEMA=""VALUE"" METHOD=""" & HttpUtility.HtmlEncode(Cmd) & """>" & vbCrLf)
        Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
        Response.Write("<OPTION>" & HttpUtility.HtmlEncode(GetWebVar("Prop", Nothing, SessionValidation.ArgumentShape.Any)) & "</OPTION>" & vbCrLf)
        ' Val is passed as the fourth argument to Options.GetMailboxOption. RETURNVALUE is 1
        ' whatever value comes back.
        Response.Write("<VALUE>" & HttpUtility.HtmlEncode(CylaTia.Administration.Options.GetMailboxOption(oMailBox.Postoffice, oMailBox.Mailbox, GetWebVar("Prop", Nothing, SessionValidation.ArgumentShape.Any), GetWebVar("Val", Nothing, SessionValidation.ArgumentShape.Any), False)) & "</VALUE>" & vbCrLf)
        Response.Write("<ERROR>" & vbCrLf)
        Response.Write("<ERRORVALUE>0</ERRORVALUE>" & vbCrLf)
        Response.Write("<ERRORDETAILS></ERRORDETAILS>" & vbCrLf)
        Response.Write("</ERROR>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub

End Class
#End Region
