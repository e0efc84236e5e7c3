' The project Web API ({project}/api/{controller}/{id}), imports, syncs, the sync
' scheduler and presence, called over HTTP with the project's API key.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class ApiTests

    Private Const KEY As String = "test-api-key"
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test works on its own copy of the
    ''' template. These field initialisers run before the constructor body, so Project already
    ''' exists when the constructor's SQL runs.
    ''' </summary>
    Private ReadOnly Project As String = Site.CopyTemplate("api")
    ''' <summary>
    ''' Each request may take up to 180 seconds, longer than HttpClient's default of 100.
    ''' </summary>
    Private ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(Site.BaseUrl), .Timeout = TimeSpan.FromSeconds(180)}

    ' A project copied from the template with the key stored as createapikey stores it.
    Public Sub New()
        Sql("INSERT INTO [_properties] ([property],[value]) SELECT 'apikey', '" & KEY & "'")
        Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", KEY)
    End Sub

    Private Function Sql(sSQL As String) As Object
        Return Site.Sql(Project, sSQL)
    End Function

    ' Sends a form (fields as name, value pairs) and returns the status and the parsed JSON.
    Private Function Api(sMethod As String, sPath As String, ParamArray fields() As String) As Tuple(Of HttpStatusCode, JToken)
        ' Sends through the test's own keyed client. Send is called directly only where another
        ' client is needed.
        Return Send(Client, sMethod, sPath, fields)
    End Function

    Private Function Send(http As HttpClient, sMethod As String, sPath As String, ParamArray fields() As String) As Tuple(Of HttpStatusCode, JToken)
        Dim req As New HttpRequestMessage(New HttpMethod(sMethod), Project & "/api/" & sPath)
        ' Fields are read as pairs. For example ("firstname","Ann","lastname","Lee") gives
        ' Range(0,2), which yields (fields(0),fields(1)) and (fields(2),fields(3)). Because of the
        ' integer division, an odd trailing field is ignored. A request with no fields has no
        ' body.
        If fields.Length > 0 Then req.Content = New FormUrlEncodedContent(Enumerable.Range(0, fields.Length \ 2).Select(Function(i) New KeyValuePair(Of String, String)(fields(2 * i), fields(2 * i + 1))))
        ' A request sent through another client gets the same bearer header copied onto it. The
        ' server then sees the key together with whatever that client sends of its own.
        If http IsNot Client Then req.Headers.Authorization = Client.DefaultRequestHeaders.Authorization
        ' .Result blocks until the answer arrives, so each test runs its calls strictly in order.
        Dim resp = http.SendAsync(req).Result
        ' The body is parsed whatever the status is. Every answer, errors included, must therefore
        ' be JSON, since JToken.Parse throws on anything else.
        Return Tuple.Create(resp.StatusCode, JToken.Parse(resp.Content.ReadAsStringAsync().Result))
    End Function

    <Fact>
    Public Sub EmployeesAreListedFilteredPagedReadAddedEditedAndDeleted()
        ' A POST answers with an array whose first element is the stored record. That is why the
        ' id is read from Item2(0).
        Dim ann = Api("POST", "Employee", "firstname", "Ann", "lastname", "Lee", "department", "IT")
        Api("POST", "Employee", "firstname", "Bob", "department", "IT")
        Dim sID = ann.Item2(0)("id").ToString()

        ' The department filter matches Ann and Bob. With limit=1 and offset=1 only one record
        ' comes back in data, while total still counts both matches.
        Dim page = Api("GET", "Employee?department=IT&limit=1&offset=1").Item2
        Assert.Equal(2, CInt(page("total")))
        Assert.Equal(1, page("data").Count())
        Assert.Equal("Lee", Api("GET", "Employee/" & sID).Item2(0)("lastname").ToString())
        Assert.Equal("HR", Api("PUT", "Employee/" & sID, "department", "HR").Item2(0)("department").ToString())
        Assert.Equal(HttpStatusCode.OK, Api("DELETE", "Employee/" & sID).Item1)
        Assert.Equal(HttpStatusCode.NotFound, Api("GET", "Employee/" & sID).Item1)
        ' A delete made through the key is recorded in _RecycleBin with 'API' as the deleter.
        Assert.Equal("API", Sql("SELECT deleted_by FROM _RecycleBin WHERE entity_id = '" & sID & "'"))
        ' The first endpoint listed by Help has a path ending in Employee.
        Assert.Equal("Employee", Api("GET", "Help").Item2("endpoints")(0)("path").ToString().Split("/"c).Last())
    End Sub

    <Fact>
    Public Sub DesksAndAssetsAreAddedListedEditedAndDeleted()
        ' The same sequence runs for desks and assets. Each tuple holds the endpoint, the name
        ' field and the id field.
        For Each t In {Tuple.Create("Desk", "deskname", "desk_id"), Tuple.Create("Asset", "name", "asset_id")}
            Dim sID = Api("POST", t.Item1, t.Item2, "One", "category", "c").Item2(0)(t.Item3).ToString()
            Api("POST", t.Item1, t.Item2, "Two", "category", "c")
            ' Both records share category c, so the filtered total is 2.
            Assert.Equal(2, CInt(Api("GET", t.Item1 & "?category=c").Item2("total")))
            Assert.Equal("Uno", Api("PUT", t.Item1 & "/" & sID, t.Item2, "Uno").Item2(0)(t.Item2).ToString())
            Api("DELETE", t.Item1 & "/" & sID)
            ' After one of the two is deleted, the unfiltered total drops to 1.
            Assert.Equal(1, CInt(Api("GET", t.Item1).Item2("total")))
        Next
    End Sub

    <Fact>
    Public Sub BookingsAreCheckedLikeTheBookingForm()
        Dim sDesk = Api("POST", "Desk", "deskname", "D1").Item2(0)("desk_id").ToString()
        Dim sEmp = Api("POST", "Employee", "firstname", "Ann", "lastname", "Lee").Item2(0)("id").ToString()
        ' The answer adds employee_name, built from the employee's first and last name.
        Dim booked = Api("POST", "Booking", "starttime", "2030-01-07 09:00", "endtime", "2030-01-07 12:00", "desk_id", sDesk, "employee_id", sEmp)
        Dim sID = booked.Item2(0)("booking_id").ToString()
        Assert.Equal("Ann Lee", booked.Item2(0)("employee_name").ToString())
        ' The same desk at an overlapping time is refused, also when a booking is moved onto it.
        Assert.Contains("conflicts", Api("POST", "Booking", "starttime", "2030-01-07 11:00", "endtime", "2030-01-07 13:00", "desk_id", sDesk, "employee_id", sEmp).Item2(0)("error").ToString())
        ' 14:00–15:00 does not overlap 09:00–12:00, so this booking is accepted.
        Dim sLater = Api("POST", "Booking", "starttime", "2030-01-07 14:00", "endtime", "2030-01-07 15:00", "desk_id", sDesk, "employee_id", sEmp).Item2(0)("booking_id").ToString()
        ' Only the start changes, so the booking becomes 10:00–15:00. That overlaps 09:00–12:00 on
        ' the same desk and is refused.
        Assert.Contains("conflicts", Api("PUT", "Booking/" & sLater, "starttime", "2030-01-07 10:00").Item2(0)("error").ToString())
        ' Moving both ends to 16:00–17:00 clears the conflict. The answer reports the start under
        ' StartTime, with seconds added.
        Assert.Equal("2030-01-07 16:00:00", Api("PUT", "Booking/" & sLater, "starttime", "2030-01-07 16:00", "endtime", "2030-01-07 17:00").Item2(0)("StartTime").ToString())
        Api("DELETE", "Booking/" & sID)
        ' The refused bookings were never stored. After the first booking is deleted, only the
        ' moved one remains.
        Assert.Equal(1, CInt(Api("GET", "Booking").Item2("total")))
    End Sub

    <Fact>
    Public Sub RequestsTheContractRefusesGetItsStatus()
        ' This client has no bearer header, so the key can only come from the apikey query
        ' parameter.
        Dim bare As New HttpClient With {.BaseAddress = New Uri(Site.BaseUrl)}
        Assert.Equal(HttpStatusCode.Unauthorized, bare.GetAsync(Project & "/api/Employee?apikey=wrong").Result.StatusCode)
        Assert.Equal(HttpStatusCode.OK, bare.GetAsync(Project & "/api/Employee?apikey=" & KEY).Result.StatusCode)
        ' The right key still gets 404 when the project does not exist.
        Assert.Equal(HttpStatusCode.NotFound, bare.GetAsync("nosuchproject/api/Employee?apikey=" & KEY).Result.StatusCode)
        ' Unlike Bob's record, this one has no first name, and it is refused with 400.
        Assert.Equal(HttpStatusCode.BadRequest, Api("POST", "Employee", "department", "IT").Item1)
        ' A booking without a desk or an employee is refused.
        Assert.Equal(HttpStatusCode.BadRequest, Api("POST", "Booking", "starttime", "2030-01-07 09:00", "endtime", "2030-01-07 12:00").Item1)
        ' A non-numeric limit is refused with 400 instead of being ignored.
        Assert.Equal(HttpStatusCode.BadRequest, Api("GET", "Desk?limit=many").Item1)
        ' A browser session of the public user (no manage_employees) may not add with the key.
        Dim browser As New Site()
        ' Posting to the About page with a project name opens a session on that project in the
        ' browser client.
        browser.Post("_engine/Tools_About.aspx", "projectname", Project)
        ' Send copies the key onto this client. The refusal therefore comes from the session's
        ' user, not from a missing key.
        Assert.Equal(HttpStatusCode.Forbidden, Send(browser.Client, "POST", "Employee", "firstname", "Eve").Item1)
        ' An empty data/locked.txt in the project makes the keyed write below answer 403. The file
        ' stays, which only affects this test's copy of the project.
        File.WriteAllText(Path.Combine(Site.Root, Project, "data", "locked.txt"), "")
        Assert.Equal(HttpStatusCode.Forbidden, Api("POST", "Desk", "deskname", "D").Item1)
    End Sub

    <Fact>
    Public Sub RecordsAndCsvFilesAreImported()
        ' jsonrecords carries a JSON array. Two new records give "2 added".
        Dim r = Api("POST", "Import/employees", "jsonrecords", "[{""firstname"":""Imp"",""username"":""imp1"",""id"":""i1""},{""firstname"":""Imp"",""username"":""imp2"",""id"":""i2""}]")
        Assert.Equal("Import Complete. 2 added.", r.Item2(0)("result").ToString())
        ' The CSV goes as a multipart part named file. Its header row names the desk fields
        ' deskname and key.
        Dim csv As New MultipartFormDataContent From {{New StringContent("deskname,key" & vbLf & "Desk A,da" & vbLf & "Desk B,db" & vbLf), "file", "desks.csv"}}
        Dim resp = Client.PostAsync(Project & "/api/Import/desks", csv).Result.Content.ReadAsStringAsync().Result
        Assert.Contains("Import Complete. 2 added.", resp)
        ' COUNT(*) comes back as a Long, hence 2L.
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM _Desks WHERE [key] IN ('da','db')"))
        ' An empty array is answered with an error that mentions no records.
        Assert.Contains("no records", Api("POST", "Import/assets", "jsonrecords", "[]").Item2(0)("error").ToString())
    End Sub

    <Fact>
    Public Sub PostedRecordsAreSyncedAndRunUsesTheConfiguredSource()
        Dim sRecords = "[{""deskname"":""A"",""key"":""a"",""desk_id"":""s1""},{""deskname"":""B"",""key"":""b"",""desk_id"":""s2""}]"
        Assert.StartsWith("Preview: 2 to add", Api("POST", "Sync/desks?preview=true", "jsonrecords", sRecords).Item2(0)("result").ToString())
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM _Desks"))
        Api("POST", "Sync/desks", "jsonrecords", sRecords)
        ' Only key a is sent. Desk a is updated (renamed A2, even though desk_id is now s3), desk
        ' b is missing from the source and is deleted, and nothing is added.
        Dim r = Api("POST", "Sync/desks", "jsonrecords", "[{""deskname"":""A2"",""key"":""a"",""desk_id"":""s3""}]")
        Assert.StartsWith("Sync Complete. 0 added. 1 updated. 1 deleted.", r.Item2(0)("result").ToString())
        ' The desk that was dropped, s2, lands in the recycle bin as a desk.
        Assert.Equal("desk", Sql("SELECT entity_type FROM _RecycleBin WHERE entity_id = 's2'"))
        ' An employee sync is refused when the records have no username field.
        Assert.Contains("username field", Api("POST", "Sync/employees", "jsonrecords", "[{""firstname"":""X""}]").Item2(0)("error").ToString())
        ' Employees the sync made are deleted once the source drops them; asset changes name the asset.
        Api("POST", "Sync/employees", "jsonrecords", "[{""firstname"":""Ann"",""username"":""ann"",""id"":""y1""},{""firstname"":""Bob"",""username"":""bob"",""id"":""y2""}]")
        Api("POST", "Sync/employees", "jsonrecords", "[{""firstname"":""Ann"",""username"":""ann"",""id"":""y1""}]")
        Assert.Equal("employee", Sql("SELECT entity_type FROM _RecycleBin WHERE entity_id = 'y2'"))
        Dim sAssets = "[{""name"":""Printer"",""key"":""p1"",""asset_id"":""x1""},{""name"":""Scanner"",""key"":""p2"",""asset_id"":""x2""}]"
        ' The fourth element of the answer holds the list of changes, and the first change names
        ' the asset that was added.
        Assert.Equal("Printer", Api("POST", "Sync/assets", "jsonrecords", sAssets).Item2(3)("changes")(0)("details").ToString())
        ' Scanner is missing from the second asset sync, and the change that follows names it.
        Assert.Equal("Scanner", Api("POST", "Sync/assets", "jsonrecords", "[{""name"":""Printer"",""key"":""p1"",""asset_id"":""x1""}]").Item2(3)("changes")(0)("details").ToString())

        ' The configured AD server does not answer: the sync's own error is recorded.
        Sql("INSERT INTO _Properties VALUES ('SyncType','syncad'),('adserver','127.0.0.1:1')")
        ' Sync/run answers at once with "started". Its outcome only appears later, in the
        ' SyncLastResult property.
        Assert.Contains("started", Api("POST", "Sync/run").Item2(0)("result").ToString())
        ' Polls for up to 60 seconds, because the run happens after the answer.
        Assert.StartsWith("Error: AD server", WaitForProperty("SyncLastResult", 60))
    End Sub

    <Fact>
    Public Sub TheSchedulerRunsADueSync()
        ' SyncNextRun lies in the past, so the sync is already due when the scheduler next looks.
        Sql("INSERT INTO _Properties VALUES ('SyncType','syncad'),('adserver','127.0.0.1:1'),('SyncSchedule','daily'),('SyncTime1','6'),('SyncNextRun','2020-01-01 00:00:00')")
        ' The wait is 130 seconds, longer than for Sync/run, because the scheduler has to pick the
        ' sync up first.
        Assert.StartsWith("Error: AD server", WaitForProperty("SyncLastResult", 130))
        ' The run moves SyncNextRun into the future. It is compared with UtcNow, so it is stored
        ' in UTC.
        Assert.True(CDate(Sql("SELECT value FROM _Properties WHERE property = 'SyncNextRun'")) > DateTime.UtcNow)
        Assert.Equal("Scheduled Sync", Sql("SELECT action FROM _ActivityLog WHERE action = 'Scheduled Sync'"))
    End Sub

    <Fact>
    Public Sub PresenceAnswersWithoutMicrosoftGraph()
        ' With no Graph settings, presence answers with an empty JSON object instead of an error.
        Assert.Equal("{}", Api("GET", "Presence").Item2.ToString(Newtonsoft.Json.Formatting.None))
        Assert.Contains("ClientID or Tenant is empty", Api("GET", "Presence?diag=1").Item2("error").ToString())
        ' The diagnosis gives the same error whether it is asked for by GET query or by POST path.
        Assert.Contains("ClientID or Tenant is empty", Api("POST", "Presence/diag").Item2("error").ToString())
        ' A refresh answers at once, before any refreshing is done.
        Assert.Equal("refresh started", Api("POST", "Presence/refresh").Item2("status").ToString())
    End Sub

    ''' <summary>
    ''' Polls once a second for up to iSeconds and returns the first stored value. On timeout it
    ''' returns "", so the callers' StartsWith assertions fail with a readable message.
    ''' </summary>
    Private Function WaitForProperty(sProperty As String, iSeconds As Integer) As String
        For i = 1 To iSeconds
            Dim v = Sql("SELECT value FROM _Properties WHERE property = '" & sProperty & "'")
            If v IsNot Nothing Then Return v.ToString()
            Threading.Thread.Sleep(1000)
        Next
        Return ""
    End Function

End Class
