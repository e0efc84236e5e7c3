' Talks to the started site over HTTP as the browser's scripts would: form posts, the session
' cookie and the CSRF token. The site is started by .ci/run (bash start.sh PORT); OBBELIA_URL
' points the tests at it.
Imports System.Net

Public Class Site
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("OBBELIA_URL"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))
    Public ReadOnly Cookies As New CookieContainer()
    Public ReadOnly Client As HttpClient
    Public Property CsrfToken As String = ""

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False}) With {
            .BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromSeconds(180)}
    End Sub

    Public Function [Get](sPath As String) As String
        Return Client.GetAsync(sPath).Result.Content.ReadAsStringAsync().Result
    End Function

    ' POSTs the fields as a form, with the CSRF token once one is known.
    Public Function Post(sPath As String, ParamArray fields() As String) As String
        Return Send(sPath, fields).Content.ReadAsStringAsync().Result
    End Function

    Public Function Send(sPath As String, ParamArray fields() As String) As HttpResponseMessage
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 2 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim req As New HttpRequestMessage(HttpMethod.Post, sPath) With {.Content = New FormUrlEncodedContent(pairs)}
        If CsrfToken <> "" Then req.Headers.Add("X-CSRF-Token", CsrfToken)
        Return Client.SendAsync(req).Result
    End Function

    Public Shared Function UniqueName(sPrefix As String) As String
        Return sPrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' A project folder copied from template_project on disk, as addproject copies it (no manage session).
    Public Shared Function CopyTemplate(sPrefix As String) As String
        Dim sName = UniqueName(sPrefix)
        Dim sFrom = IO.Path.Combine(Root, "template_project")
        For Each f In IO.Directory.GetFiles(sFrom, "*", IO.SearchOption.AllDirectories)
            Dim sTarget = IO.Path.Combine(Root, sName) & f.Substring(sFrom.Length)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sTarget))
            IO.File.Copy(f, sTarget)
        Next
        Return sName
    End Function

    ' Runs one statement on a project's SQLite database and returns the first value.
    Public Shared Function Sql(sProject As String, sCommand As String) As Object
        Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & IO.Path.Combine(Root, sProject, "data", "project.db"))
            cn.Open()
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sCommand
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Opens the project page, which gives the CSRF token, and signs in; returns the login reply.
    Public Function SignIn(sProject As String, sUser As String, sPassword As String) As String
        CsrfToken = Text.RegularExpressions.Regex.Match([Get](sProject & "/"), "csrf-token"" content=""([^""]+)""").Groups(1).Value
        Return Post("_engine/AjaxAction.aspx", "action", "login", "projectname", sProject, "username", sUser, "password", sPassword)
    End Function
End Class
