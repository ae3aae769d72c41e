' A client of the started page: form posts with one session cookie, as the webmail front end sends them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WebMailClient
    Private ReadOnly Http As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer()})

    Public Shared ReadOnly Property Url As String = Environment.GetEnvironmentVariable("WEBMAIL_URL")
    Public Shared ReadOnly Property DataFolder As String = Environment.GetEnvironmentVariable("WEBMAIL_DATA")

    ' Sends "Name", "Value", … pairs and gives the reply's text.
    Public Function Send(ParamArray NamesAndValues() As String) As String
        Return SendFrom(Nothing, NamesAndValues)
    End Function

    ' The same, with an Origin header naming the site the request comes from.
    Public Function SendFrom(Origin As String, ParamArray NamesAndValues() As String) As String
        Dim Form As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Form.Add(New KeyValuePair(Of String, String)(NamesAndValues(i), NamesAndValues(i + 1)))
        Next
        Dim Request As New HttpRequestMessage(HttpMethod.Post, Url) With {.Content = New FormUrlEncodedContent(Form)}
        If Origin IsNot Nothing Then Request.Headers.Add("Origin", Origin)
        Return Http.SendAsync(Request).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function LoggedIn(Mailbox As String) As WebMailClient
        Dim Client As New WebMailClient()
        Assert.Equal("1", Value(Client.Send("Cmd", "LOGIN", "Username", Mailbox & "@example.com", "Password", Mailbox & "-secret"), "RETURNVALUE"))
        Return Client
    End Function

    ' The text of the reply's first element of that name, without its CDATA wrapper.
    Public Shared Function Value(Reply As String, Element As String) As String
        Return Regex.Match(Reply, "<" & Element & ">(?:<!\[CDATA\[)?(.*?)(?:\]\]>)?</" & Element & ">", RegexOptions.Singleline).Groups(1).Value
    End Function

    ' A stored file of the data folder, e.g. "example.com/alice/Contacts/<id>.item".
    Public Shared Function Stored(RelativePath As String) As String
        Dim FileName As String = Path.Combine(DataFolder, RelativePath)
        Return If(File.Exists(FileName), File.ReadAllText(FileName), "")
    End Function
End Class
