' The import page's server calls (records from a CSV or the directory, their settings),
' the scheduled sync form's save and the Entra ID test, called as the page's scripts call them. The
' directory is an own slapd on 127.0.0.1 (tests/Ldap: the AD attributes the import reads).
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class ImportTests

    Private Const Ajax As String = "_engine/AjaxAction.aspx"
    Private Const Password As String = "Import-pass-1"
    Private Const BaseDN As String = "dc=obbelia,dc=test"
    ''' <summary>
    ''' Field initialisers run in declaration order. S must come first because P is created through
    ''' it.
    ''' </summary>
    Private ReadOnly S As New Site()
    Private ReadOnly P As String = S.NewProject(Password, "imp")

    Public Sub New()
        ' Signs in as admin with the project's password. A page containing Logout() shows the
        ' sign-in worked.
        Assert.Contains("Logout()", S.SignIn(P, "admin", Password))
    End Sub

    Private Function Sql(sCommand As String) As String
        Return "" & Site.Sql(P, sCommand)
    End Function

    ' The AJAX page with its values in the query string, as the uploads pass them (a file when given).
    Private Function Query(sQuery As String, Optional sFile As String = Nothing) As String
        ' Without a file this is a GET. With one it is a POST carrying the file as a multipart
        ' part named file. The other values always go in the query string after projectname.
        Dim req As New HttpRequestMessage(If(sFile Is Nothing, HttpMethod.Get, HttpMethod.Post), Ajax & "?projectname=" & P & sQuery)
        If sFile IsNot Nothing Then req.Content = New MultipartFormDataContent From {{New StringContent(sFile), "file", "staff.csv"}}
        ' The session's CSRF token goes on every call, as the page's scripts send it.
        req.Headers.Add("X-CSRF-Token", S.CsrfToken)
        Return S.Client.SendAsync(req).Result.Content.ReadAsStringAsync().Result
    End Function

    ' Records posted to the project's Web API with a key made on the settings page.
    Private Function Api(sPath As String, ParamArray fields() As String) As String
        ' ToDictionary throws if a field name is given twice.
        Dim req As New HttpRequestMessage(HttpMethod.Post, P & "/api/" & sPath) With {.Content = New FormUrlEncodedContent(Enumerable.Range(0, fields.Length \ 2).ToDictionary(Function(i) fields(2 * i), Function(i) fields(2 * i + 1)))}
        ' Every call creates a fresh key through the settings page, whose answer body is the key
        ' itself.
        req.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", S.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "createapikey"))
        Return S.Client.SendAsync(req).Result.Content.ReadAsStringAsync().Result
    End Function

    ' Runs the job against an own slapd holding two users (tests/Ldap), on a free port, then stops it.
    Private Sub WithDirectory(job As Action(Of Integer))
        ' A uniquely named temporary folder holds the directory's configuration and database for
        ' this run only.
        Dim sDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Site.UniqueName("ldap"))).FullName
        ' tests/Ldap is found relative to the parent folder of Site.Root.
        Dim sData = Path.Combine(Site.Root, "..", "tests", "Ldap")
        File.Copy(Path.Combine(sData, "ad.schema"), Path.Combine(sDir, "ad.schema"))
        ' The {dir} placeholder in slapd.conf is replaced by the temporary folder, so the database
        ' lives there.
        File.WriteAllText(Path.Combine(sDir, "slapd.conf"), File.ReadAllText(Path.Combine(sData, "slapd.conf")).Replace("{dir}", sDir))
        ' Binding to port 0 lets the system choose a free port. The listener is stopped again so
        ' that slapd can take the port.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' slapadd loads the users into the database before the server starts, and the code waits
        ' for it to finish.
        Diagnostics.Process.Start("/usr/sbin/slapadd", "-f " & sDir & "/slapd.conf -l " & Path.Combine(sData, "users.ldif")).WaitForExit()
        ' -d 0 keeps slapd in the foreground, so the process handle can stop it later.
        Dim slapd = Diagnostics.Process.Start("/usr/sbin/slapd", "-d 0 -f " & sDir & "/slapd.conf -h ldap://127.0.0.1:" & iPort & "/")
        Try
            ' Tries to connect for up to about 10 seconds (50 × 200 ms). The job runs even if the
            ' server never answered.
            For i = 1 To 50
                Try
                    Using New Sockets.TcpClient("127.0.0.1", iPort)
                    End Using
                    Exit For
                Catch ex As Sockets.SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            job(iPort)
        Finally
            ' Runs even when the job's assertions fail: the server is stopped and its folder
            ' deleted.
            slapd.Kill()
            slapd.WaitForExit()
            Directory.Delete(sDir, True)
        End Try
    End Sub

    ''' <summary>
    ''' adserver is sent as host:port/base DN, and the bind is made as cn=admin under that base.
    ''' </summary>
    Private Function SaveDirectory(iPort As Integer, sPassword As String) As String
        Return S.Post(Ajax, "action", "saveadsettings", "projectname", P, "adserver", "127.0.0.1:" & iPort & "/" & BaseDN,
                      "adusername", "cn=admin," & BaseDN, "adpassword", sPassword, "adusessl", "false")
    End Function

    <Fact>
    Public Sub CsvEmployeesAreReadByTheFieldMapAndImported()
        ' The upload answers with the stored file name.
        Assert.Equal("staff.csv", Query("&action=uploadtoserver&uploadtype=importempcsv", "First,Last,User" & vbLf & "Ann,Lee,alee" & vbLf & "Bob,Roe,broe" & vbLf))
        ' The map's values are lower-case while the CSV headers are capitalised, and the headers
        ' are still matched.
        Dim sRecords = Query("&action=getimportjson&importtype=importempcsv&fieldmap=" & Uri.EscapeDataString("{""firstname"":""first"",""lastname"":""last"",""username"":""user""}"))
        ' The records follow the CSV's row order.
        Assert.Equal({"alee", "broe"}, JArray.Parse(sRecords).Select(Function(r) r("username").ToString()))
        ' The records read from the CSV are posted to the import API unchanged.
        Assert.Contains("Import Complete. 2 added.", Api("Import/employees", "jsonrecords", sRecords))
        Assert.Equal("Lee", Sql("SELECT lastname FROM _Employees WHERE username = 'alee'"))
    End Sub

    <Fact>
    Public Sub DirectoryUsersAreSyncedWithTheSavedConnectionMapAndSchedule()
        WithDirectory(
            Sub(iPort)
                ' The answer to saving the settings does not echo the password.
                Assert.DoesNotContain("adpassword", SaveDirectory(iPort, "Ldap-pass-1"))
                Dim sMap = "{""firstname"":""givenname"",""lastname"":""sn"",""username"":""samaccountname"",""department"":""department""}"
                ' Saving the map answers with the map as stored.
                Assert.Equal(sMap, S.Post(Ajax, "action", "saveimportmap", "projectname", P, "importtype", "syncad", "fieldmap", sMap))
                ' No fieldmap is sent, so the map saved for syncad is used. Both directory users
                ' come back.
                Assert.Equal(2, JArray.Parse(Query("&action=getimportjson&importtype=syncad")).Count)
                ' A mapped attribute that no user has leaves the field empty.
                Assert.Equal(2, JArray.Parse(Query("&action=getimportjson&importtype=importad&fieldmap=" & Uri.EscapeDataString("{""username"":""samaccountname"",""security group"":""title""}"))).Count)
                ' After the manual read, samaccountname is stored under
                ' LastManualUsernameAttr_syncad.
                Assert.Equal("samaccountname", Sql("SELECT value FROM _Properties WHERE property = 'LastManualUsernameAttr_syncad'"))
                ' The schedule is turned off. Sync/run below still starts a sync.
                S.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "savesyncschedule", "synctype", "syncad", "syncschedule", "off")
                Assert.Contains("started", Api("Sync/run"))
                For i = 1 To 60
                    If Sql("SELECT value FROM _Properties WHERE property = 'SyncLastResult'") <> "" Then Exit For
                    Threading.Thread.Sleep(1000)
                Next
                ' Both directory users are added by the run.
                Assert.StartsWith("Sync Complete. 2 added.", Sql("SELECT value FROM _Properties WHERE property = 'SyncLastResult'"))
                ' The department comes from the directory's department attribute, as mapped.
                Assert.Equal("HR", Sql("SELECT department FROM _Employees WHERE username = 'broe'"))
            End Sub)
    End Sub

    <Fact>
    Public Sub AWrongDirectoryPasswordOrAClosedPortAnswersTheImportsError()
        ' The map is saved before the server starts, so both reads below use it.
        S.Post(Ajax, "action", "saveimportmap", "projectname", P, "importtype", "importad", "fieldmap", "{""username"":""samaccountname""}")
        WithDirectory(
            Sub(iPort)
                SaveDirectory(iPort, "wrong")
                ' A wrong bind password is answered with the server string and "Invalid
                ' Credentials".
                Assert.StartsWith("Error: AD server '127.0.0.1:" & iPort & "/" & BaseDN & "' failed: Invalid Credentials", Query("&action=getimportjson&importtype=importad"))
            End Sub)
        ' By now slapd is stopped, and port 1 has no listener.
        SaveDirectory(1, "")
        Assert.StartsWith("Error: AD server '127.0.0.1:1/" & BaseDN & "' failed: Connect Error", Query("&action=getimportjson&importtype=importad"))
    End Sub

    <Fact>
    Public Sub TheScheduleFormSavesItsKeysForAdminsOnly()
        S.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "savesyncschedule", "synctype", "syncad", "syncschedule", "weekly",
               "synctime1", "06:00", "synctime2", "18:00", "syncday", "1")
        ' group_concat follows rowid order. The five properties must therefore have been stored in
        ' this order, giving "syncad|weekly|06:00|18:00|1".
        Assert.Equal("syncad|weekly|06:00|18:00|1", Sql("SELECT group_concat(value, '|') FROM (SELECT value FROM _Properties WHERE property IN ('SyncType','SyncSchedule','SyncTime1','SyncTime2','SyncDay') ORDER BY rowid)"))
        ' The options page writes a script that restores the saved schedule in its selector.
        Assert.Contains("$('#selSyncSchedule').val('weekly');", S.Post("_engine/ImportOptions.aspx", "projectname", P))
        ' The scheduler's next tick computes the next run: a Monday, 06:00 in the server's zone.
        For i = 1 To 130
            If Sql("SELECT value FROM _Properties WHERE property = 'SyncNextRun'") <> "" Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        ' SyncNextRun is stored in UTC and converted to the server's zone before it is checked.
        Dim dNext = TimeZoneInfo.ConvertTimeFromUtc(CDate(Sql("SELECT value FROM _Properties WHERE property = 'SyncNextRun'")), TimeZoneInfo.Local)
        ' syncday 1 and synctime1 06:00 give Monday 06:00.
        Assert.Equal("Monday 06:00", dNext.ToString("dddd HH:mm", Globalization.CultureInfo.InvariantCulture))
        ' The staff user is written straight into the table, with an empty password.
        Sql("INSERT INTO [_Employees] ([id],[firstname],[username],[password],[SecurityGroup_id]) VALUES ('e2','Sam','sam','','staff')")
        Dim oStaff As New Site()
        oStaff.SignIn(P, "sam", "")
        ' A user in the staff group is answered with Access Denied.
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "savesyncschedule", "syncschedule", "off"))
        ' The refused save leaves the weekly schedule as it was.
        Assert.Equal("weekly", Sql("SELECT value FROM _Properties WHERE property = 'SyncSchedule'"))
    End Sub

    <Fact>
    Public Sub EntraTestSettingsAreSavedAndItsStartGoesToTheAuthorizeUrl()
        ' Eight Azure fields are posted, each of them saved in a test variant.
        S.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "saveazuresettingstest", "azureclientid", "client-t", "azureclientsecret", "s3cret",
               "azuretenant", "tenant-t", "azureusername", "", "azurefilter", "", "azuregroup", "", "azurenested", "false", "azurecloud", "")
        ' ESCAPE '\' makes \_ match a literal underscore. The count is 8, one property ending in
        ' _test for each field posted.
        Assert.Equal("8", Sql("SELECT COUNT(*) FROM _Properties WHERE property LIKE 'Azure%\_test' ESCAPE '\'"))
        ' The start page's answer is checked for its redirect status and its Location.
        Dim r = S.Client.GetAsync("_engine/Test_AzureAuth.aspx?projectname=" & P).Result
        Assert.Equal(HttpStatusCode.Redirect, r.StatusCode)
        ' The saved test tenant and client id appear in the authorize address.
        Assert.Contains("/tenant-t/oauth2/v2.0/authorize?client_id=client-t&", r.Headers.Location.ToString())
        ' state=testazure marks the sign-in as the Entra ID test.
        Assert.Contains("&state=testazure", r.Headers.Location.ToString())
    End Sub

End Class
