' Stand-in for the mail server's web client library (CylaTia.Clients.Web): the session user, the
' per-request state kept in the ASP.NET cache, the access checks and the language token maps.
Imports System.Web
Imports System.Web.Caching
Imports System.Web.SessionState

Namespace CylaTia.Clients.Web

    Public Class User
        Public Postoffice As String = ""
        Public Mailbox As String = ""
    End Class

    Public Class WebRequest
        Public Request As HttpRequest
        Public Response As HttpResponse
        Public Cache As Cache
        Public Application As HttpApplicationState
        Public oLanguageTokens As LanguageTokens

        ' 1 when the cache holds an entry for the session that the named cookie carries.
        Public Function LoadFromCache(ByVal CookieName As String) As Long
            Dim Cookie As HttpCookie = Request.Cookies(CookieName)
            If Cookie Is Nothing OrElse Cache("WEBREQUEST:" & Cookie.Value) Is Nothing Then Return 0
            Return 1
        End Function

        ' Keeps the session's login in the cache, where LoadFromCache finds it next time.
        Public Sub UpdateFromSession(ByVal Session As HttpSessionState)
            Cache("WEBREQUEST:" & Session.SessionID) = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")
        End Sub

        ' True when the request's Origin or Referer names another host than the one it was sent to.
        Public Shared Function RequestValidationFailed(ByVal Request As HttpRequest, ByVal SessionID As String) As Boolean
            For Each Source As String In New String() {Request.Headers("Origin"), Request.Headers("Referer")}
                Dim SourceUri As Uri = Nothing
                If Not String.IsNullOrEmpty(Source) AndAlso Not (Uri.TryCreate(Source, UriKind.Absolute, SourceUri) AndAlso String.Equals(SourceUri.Authority, Request.Headers("Host"), StringComparison.OrdinalIgnoreCase)) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class Security

        ' "SCHEME://postoffice/mailbox/Inbox/Sub" gives postoffice, mailbox and "Inbox/Sub".
        Private Shared Function SplitURI(ByVal URI As String) As String()
            Dim Parts As String() = Mid(URI, InStr(URI, "://") + If(InStr(URI, "://") > 0, 3, 1)).Split(New Char() {"/"c}, 3)
            ReDim Preserve Parts(2)
            Return Parts
        End Function

        Public Shared Function GetResourceFromURI(ByVal URI As String) As String
            Return "/" & SplitURI(URI)(2)
        End Function

        ' The session user may use an empty URI or one of their own mailbox; no other mailbox is shared.
        Public Function HasAccess(ByVal URI As String, ByVal Right As String) As Boolean
            If String.IsNullOrEmpty(URI) Then Return True
            Dim Owner As String() = SplitURI(URI)
            Dim Session As HttpSessionState = HttpContext.Current.Session
            Return String.Equals(Owner(0), CStr(Session("AUTH_ACCOUNT")), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Owner(1), CStr(Session("AUTH_USERNAME")), StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    ' A map file of "[TOKEN]=text" lines; a token the map lacks comes back as sent.
    Public Class LanguageTokens
        Private ReadOnly Tokens As Dictionary(Of String, String)

        Public Sub New(ByVal FileName As String, ByVal Cached As Boolean)
            Tokens = DataFolder.Load(Replace(FileName, "\", "/"))
        End Sub

        Public Function GetTokenValue(ByVal Token As String, Optional ByVal Translate As Boolean = True) As String
            Dim Value As String = Nothing
            If Token IsNot Nothing AndAlso Tokens.TryGetValue(Token, Value) Then Return Value
            Return Token
        End Function
    End Class

End Namespace
