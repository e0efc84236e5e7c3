' The tools and settings pages (side menu, settings, about, panels toolbar, export, recycle
' bin, reports, space analytics, security groups, themes, page properties, custom fields, import
' options, SQL Server settings, test pages), driven over HTTP as the browser's scripts drive them.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Each test runs on a fresh instance of this class, so every test gets its own session, its own
''' project and its own admin sign-in. Field initializers run in declaration order before the
''' constructor body, which is why S must stay above P.
''' </summary>
Public Class ToolsTests

    ' A project added from the template on the manage screen under an Enterprise evaluation (the
    ' activity log records only there), with its admin signed in.
    Private Const Pwd As String = "Tools-pass-1"
    ''' <summary>
    ''' S keeps the admin's cookies and CSRF token. The edition evaluated by NewProject lives in
    ''' this session, so every admin call in these tests goes through S.
    ''' </summary>
    Private ReadOnly S As New Site()
    ''' <summary>
    ''' NewProject runs S.NewProject with Pwd and the prefix "tools", which gives names like "tools"
    ''' plus eight hex characters. It uses S, so moving this line above S's declaration would make S
    ''' Nothing here.
    ''' </summary>
    Private ReadOnly P As String = S.NewProject(Pwd, "tools")

    ''' <summary>
    ''' Signing in here, after both fields are set, means every test starts with an admin session on
    ''' P.
    ''' </summary>
    Public Sub New()
        SignIn(S, "admin", Pwd)
    End Sub

    ''' <summary>
    ''' Works for any Site, so a second Site can sign a different user into the same project P.
    ''' oSite.SignIn first reads the CSRF token from the project page, then posts the login. A reply
    ''' that contains "Error" fails the test at once, rather than leaving later calls failing
    ''' unsigned.
    ''' </summary>
    Private Sub SignIn(oSite As Site, sUser As String, sPassword As String)
        Assert.DoesNotContain("Error", oSite.SignIn(P, sUser, sPassword))
    End Sub

    ''' <summary>
    ''' Prefixes the fields with projectname=P and posts them to _engine/sPage on the admin session.
    ''' For example, Tool("Tools.aspx", "isEditMode", "false") sends
    ''' projectname=P&amp;isEditMode=false. Fields must come in name/value pairs, because Site.Send
    ''' steps by two and drops a trailing odd field.
    ''' </summary>
    Private Function Tool(sPage As String, ParamArray fields() As String) As String
        Return S.Post("_engine/" & sPage, {"projectname", P}.Concat(fields).ToArray())
    End Function

    ''' <summary>
    ''' Turns the scalar into text so that results compare as strings; a COUNT(*) of 1 becomes "1".
    ''' Statements that return no row, such as UPDATE or INSERT, give Nothing, and "" &amp; Nothing
    ''' is "".
    ''' </summary>
    Private Function Db(sSql As String) As String
        Return "" & Site.Sql(P, sSql)
    End Function

    ' A floor (AjaxAction addfloor) placed in the side menu.
    Private Function AddFloor() As String
        ' The regex takes the word characters right after the first [" in the addfloor reply; a
        ' reply starting ["12", gives "12". If the reply has no such start, the id is "" and later
        ' asserts on the floor fail.
        Dim sFloor = Regex.Match(S.Post("_engine/AjaxAction.aspx", "action", "addfloor", "projectname", P, "floorname", "Level 1", "floorfile", "level1.png"), "\[""(\w+)""").Groups(1).Value
        ' Adding a floor does not put it in the side menu, so this edits the stored menu JSON to
        ' insert a floor_<id> node at the front of the top-level children array. REPLACE only acts
        ' when the exact text {"children":[ is present; otherwise the menu stays unchanged.
        Db("UPDATE [_Contents] SET [value] = REPLACE([value], '{""children"":[', '{""children"":[{""key"":""floor_" & sFloor & """,""title"":""Level 1""},') WHERE [name] = 'contents'")
        Return sFloor
    End Function

    Private Function AddGroup(sName As String) As String
        ' An empty securitygroupid asks for a new group. The only permission given is can_book,
        ' and no pages are hidden.
        Dim sID = Tool("Tools_SecurityGroupDetail.aspx", "action", "savegroup", "securitygroupid", "", "securitygroupname", sName, "permissions", "can_book", "hidepages", "")
        ' On success the reply is just the new group's numeric id. An error message, such as a
        ' duplicate name, fails this match, so callers can rely on a real id.
        Assert.Matches("^\d+$", sID)
        Return sID
    End Function

    Private Sub DeleteGroup(sID As String, sName As String)
        ' Both the id and the name are sent. The reply is not checked, and the recycle bin tests
        ' rely on each deleted group landing in the bin.
        Tool("Tools_SecurityGroupDetail.aspx", "action", "deletegroup", "securitygroupid", sID, "securitygroupname", sName)
    End Sub

    <Fact>
    Public Sub SideMenuShowsItsButtonsByModeAndResets()
        ' In view mode the menu carries its data source and the edit button, but not the edit
        ' toolbar.
        Dim sView = Tool("Tools.aspx", "isEditMode", "false")
        Assert.Contains("var Contents_SOURCE = {", sView)
        Assert.Contains("id=""btnEditContents""", sView)
        Assert.DoesNotContain("id=""EditMenuButtons""", sView)
        ' Edit mode swaps them: the toolbar appears and the edit button goes.
        Dim sEdit = Tool("Tools.aspx", "isEditMode", "true")
        Assert.Contains("id=""EditMenuButtons""", sEdit)
        Assert.DoesNotContain("id=""btnEditContents""", sEdit)
        ' A stock tool taken out of the menu is put back by the reset.
        Db("UPDATE [_Contents] SET [value] = REPLACE([value], '""tool_exporttopdf""', '""tool_gone""')")
        Assert.DoesNotContain("""tool_exporttopdf""", Tool("Tools.aspx", "isEditMode", "false"))
        ' The reset replies with an empty string on success. The next menu load shows the stock
        ' tool again, read from the stored menu.
        Assert.Equal("", Tool("Tools_Settings.aspx", "action", "resetsidemenu"))
        Assert.Contains("""tool_exporttopdf""", Tool("Tools.aspx", "isEditMode", "false"))
    End Sub

    <Fact>
    Public Sub StaffGetNeitherMenuButtonsNorTheAdminTools()
        ' The staff employee is written straight into the database, in the group with id staff and
        ' with an empty password. SignIn then passes "" as the password.
        Db("INSERT INTO [_Employees] ([id],[firstname],[username],[password],[SecurityGroup_id]) VALUES ('e2','Sam','sam','','staff')")
        ' A separate Site has its own cookie jar and CSRF token, so the admin session in S stays
        ' signed in and untouched.
        Dim oStaff As New Site()
        SignIn(oStaff, "sam", "")
        ' The post goes through oStaff directly because Tool always posts on the admin session S.
        ' Even with isEditMode true, staff get neither menu button nor the tools folder.
        Dim sMenu = oStaff.Post("_engine/Tools.aspx", "projectname", P, "isEditMode", "true")
        Assert.DoesNotContain("EditMenuButtons", sMenu)
        Assert.DoesNotContain("btnEditContents", sMenu)
        Assert.DoesNotContain("folder_tools", sMenu)
        ' Each admin page refuses staff, and so do the write actions below. A page that only hid
        ' its buttons would fail here.
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_Settings.aspx", "projectname", P))
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_SecurityGroupDetail.aspx", "projectname", P, "action", "add"))
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_RecycleBin.aspx", "projectname", P))
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "savesettings", "mapkey", "STAFF"))
        Assert.Contains("Access Denied", oStaff.Post("_engine/Tools_Settings.aspx", "projectname", P, "action", "savelogevents", "events", "Login:staff@example.test"))
        ' Proves that the two refused saves wrote nothing: neither value they carried appears in
        ' any property row.
        Assert.Equal("0", Db("SELECT COUNT(*) FROM [_Properties] WHERE [value] IN ('STAFF', 'Login:staff@example.test')"))
    End Sub

    <Fact>
    Public Sub SettingsAreLoadedAndSaved()
        Assert.Contains("id=""selSettings_Timezone""", Tool("Tools_Settings.aspx"))
        ' The save covers key, numeric, unit-suffixed, boolean and format settings in one call,
        ' and the form is reloaded below to check each one round-trips.
        Dim sSaved = Tool("Tools_Settings.aspx", "action", "savesettings", "theme", "Standard", "mapkey", "KEY-123", "maxsearchrows", "77",
                          "bookingretention", "18m", "showsidemenu", "true", "restricted", "false", "autorefresh", "true", "dateformat", "ISO24")
        ' The save replies with a JSON array: the theme name, then its stylesheet path under
        ' _engine/themes, then null.
        Assert.Equal("[{""value"":""Standard""},{""value"":""../_engine/themes/Standard.css""},null]", sSaved)
        Dim sForm = Tool("Tools_Settings.aspx")
        Assert.Contains("value=""KEY-123""", sForm)
        Assert.Contains("value=""77""", sForm)
        Assert.Contains("<option value=""ISO24"" selected>", sForm)
        ' The retention value "18m" is stored as one setting but shown as two controls: the unit
        ' "m" is selected in a list, and the number 18 sits in a field capped at 99.
        Assert.Contains("<option value=""m"" selected>", sForm)
        Assert.Contains("max=""99"" value=""18""", sForm)
    End Sub

    <Fact>
    Public Sub ActivityLogRecordsTheChosenEventsAndIsCleared()
        ' The events value is a |-separated list of Event:recipients entries; an empty recipient
        ' part still selects the event.
        Tool("Tools_Settings.aspx", "action", "savelogevents", "events", "Add Security Group:ops@example.test|Clear Activity Log:")
        Tool("Tools_Settings.aspx", "action", "savelogevents", "events", "Add Security Group:|Clear Activity Log:""Ops"" <ops@example.test>")
        Assert.Equal("1", Db("SELECT COUNT(*) FROM [_Properties] WHERE LOWER([property]) = 'activitylogevents'"))
        Dim sLogSettings = Tool("Tools_Settings.aspx", "action", "showlogsettings")
        ' The second save's recipients, with their quotes and angle brackets, come back
        ' HTML-encoded inside the value attribute, so the text survives the form.
        Assert.Contains("value=""&quot;Ops&quot; &lt;ops@example.test>""", sLogSettings)
        ' Only the events chosen in the last save are ticked. Delete Security Group was never
        ' chosen, so it is left unticked.
        Assert.Contains("<td>Add Security Group</td><td><input type=""checkbox"" checked/>", sLogSettings)
        Assert.Contains("<td>Delete Security Group</td><td><input type=""checkbox"" />", sLogSettings)
        ' Adding a group is one of the chosen events, so it must appear in the activity log report
        ' below.
        AddGroup("Logged")
        ' Report ids are written as folder~file.rpt. The report shows the group name HTML-encoded
        ' in quotes and carries the clear button.
        Dim sLog = Tool("_report.aspx", "reportid", "admin reports~Activity Log.rpt")
        Assert.Contains("<td>Security Group Added: &#39;Logged&#39;</td>", sLog)
        Assert.Contains("ClearActivityLog(this)", sLog)
        ' Clearing answers "". Old entries are gone afterwards, but Clear Activity Log is itself a
        ' chosen event, so the clear is logged.
        Assert.Equal("", Tool("Tools_Settings.aspx", "action", "clearactivitylog"))
        sLog = Tool("_report.aspx", "reportid", "admin reports~Activity Log.rpt")
        Assert.DoesNotContain("Add Security Group", sLog)
        Assert.Contains("Clear Activity Log", sLog)
    End Sub

    ' A one-message SMTP server on this machine.
    Private Shared Function ReceiveOneMail(oListener As TcpListener) As Task(Of String)
        ' The accept runs on a pool thread so that the sender can be called on the test thread
        ' while the server waits. The listener must already be started when this task begins.
        Return Task.Run(Function()
                            ' Accepts exactly one connection. SMTP lines end in CRLF, hence the
                            ' NewLine setting, and AutoFlush sends each reply as soon as it is
                            ' written.
                            Using c = oListener.AcceptTcpClient(), st = c.GetStream(), r As New StreamReader(st), w As New StreamWriter(st) With {.AutoFlush = True, .NewLine = vbCrLf}
                                Dim sb As New Text.StringBuilder()
                                ' SMTP expects the server to speak first, so the greeting goes out
                                ' before anything is read.
                                w.WriteLine("220 localhost")
                                Do
                                    Dim sLine = r.ReadLine()
                                    ' The session ends at QUIT, or when the client closes the
                                    ' stream and ReadLine returns Nothing.
                                    If sLine Is Nothing OrElse sLine.StartsWith("QUIT") Then Exit Do
                                    ' After DATA the client sends the raw message, headers
                                    ' included, up to a line holding only a dot. Those lines are
                                    ' the collected mail, which is why callers can look for a
                                    ' Subject header.
                                    If sLine.StartsWith("DATA") Then
                                        w.WriteLine("354 go on")
                                        sLine = r.ReadLine()
                                        Do Until sLine Is Nothing OrElse sLine = "."
                                            sb.AppendLine(sLine)
                                            sLine = r.ReadLine()
                                        Loop
                                    End If
                                    ' Every other command, and the end of the message body, gets a
                                    ' plain 250, which is enough for a client to carry on.
                                    w.WriteLine("250 ok")
                                Loop
                                w.WriteLine("221 bye")
                                Return sb.ToString()
                            End Using
                        End Function)
    End Function

    ' Runs the sender with the port of a one-message SMTP server on this machine; returns the mail.
    Private Shared Function MailSentBy(send As Action(Of String)) As String
        Dim oListener As New TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Try
            Dim tMail = ReceiveOneMail(oListener)
            send(CType(oListener.LocalEndpoint, Net.IPEndPoint).Port.ToString())
            ' Waits up to 30 seconds for the mail, so a sender that never connects fails the test
            ' instead of hanging it.
            Assert.True(tMail.Wait(30000))
            Return tMail.Result
        Finally
            ' Stopping the listener in Finally frees the port even when the sender or the wait
            ' fails.
            oListener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub TestEmailGoesToTheSmtpServer()
        ' With the SMTP provider pointed at the local one-message server, a successful test mail
        ' answers "". The mail's recipient must show up in what the server received.
        Dim sMail = MailSentBy(Sub(sPort) Assert.Equal("", Tool("Tools_Settings.aspx", "action", "sendtestemail", "emailprovider", "smtp", "smtpserver", "127.0.0.1", "smtpport", sPort,
                                                              "smtpfromemail", "admin@example.test", "smtptoemail", "ops@example.test", "smtpenablessl", "false")))
        Assert.Contains("Subject: Obbelia Test Email", sMail)
        Assert.Contains("ops@example.test", sMail)
        ' An empty server name is refused before any connection is tried.
        Assert.Equal("SMTP Server field cannot be blank", Tool("Tools_Settings.aspx", "action", "sendtestemail", "smtpserver", "", "smtptoemail", "ops@example.test"))
        ' Choosing the other provider with only an API key fails on its missing domain; no SMTP
        ' fields are needed.
        Assert.Equal("Error: Mailgun domain is required", Tool("Tools_Settings.aspx", "action", "sendtestemail", "emailprovider", "mailgun", "emailapikey", "k"))
    End Sub

    <Fact>
    Public Sub ActivityLogEventsAreMailedThroughTheTemplate()
        Dim sMail = MailSentBy(Sub(sPort)
                                   ' Saving the SMTP settings, choosing the event with a
                                   ' recipient, and adding a group all run inside the sender. That
                                   ' way the mail produced by the group add reaches the local
                                   ' server.
                                   Tool("Tools_Settings.aspx", "action", "savesettings", "emailprovider", "smtp", "smtpserver", "127.0.0.1", "smtpport", sPort,
                                        "smtpfromemail", "admin@example.test", "smtpenablessl", "false")
                                   Tool("Tools_Settings.aspx", "action", "savelogevents", "events", "Add Security Group:ops@example.test")
                                   AddGroup("Mailed")
                               End Sub)
        ' The subject and body both follow from the event: the subject carries the event name, and
        ' the body carries the same text the activity log shows, unencoded.
        Assert.Contains("Subject: Obbelia Add Security Group", sMail)
        Assert.Contains("Security Group Added: 'Mailed'", sMail)
    End Sub

    <Fact>
    Public Sub ApiKeyAndSsoSettings()
        ' A new key is 24 characters from letters, digits, underscore and dash. The settings page
        ' must show it inside its div.
        Dim sKey = Tool("Tools_Settings.aspx", "action", "createapikey")
        Assert.Matches("^[A-Za-z0-9_-]{24}$", sKey)
        Assert.Contains("id=""divSettings_APIKey"">" & sKey & "<", Tool("Tools_Settings.aspx"))
        ' Deleting answers "" and leaves the key's div empty.
        Assert.Equal("", Tool("Tools_Settings.aspx", "action", "deleteapikey"))
        Assert.Contains("id=""divSettings_APIKey""><", Tool("Tools_Settings.aspx"))
        ' SSO settings are saved in one call that answers with a JSON ok flag.
        Assert.Equal("{""ok"":true}", Tool("Tools_Settings.aspx", "action", "savessosettings", "azureclientid", "client-1", "azuretenant", "contoso", "azurecloud", "USGov",
                                             "azureclientsecret", "s3cret", "ssoenabled", "true"))
        Dim sForm = Tool("Tools_Settings.aspx")
        Assert.Contains("value=""client-1""", sForm)
        ' The cloud is sent as "USGov" but its option value is lower case, so the selected option
        ' matches "usgov".
        Assert.Contains("<option selected=""selected"" value=""usgov"">", sForm)
        ' The form only flags that a secret exists; the secret's text itself must not appear
        ' anywhere in the page.
        Assert.Contains("data-hassecret=""true""", sForm)
        Assert.DoesNotContain("s3cret", sForm)
    End Sub

    <Fact>
    Public Sub AboutToolbarAndFloorExport()
        ' The version shown must have three dot-separated numbers.
        Assert.Matches("spanAbout_Version"">\d+\.\d+\.\d+", Tool("Tools_About.aspx"))
        ' Which toolbar the panels editor returns depends on the floorid: "m1" gives the marker
        ' button and "1" gives the desk panel button.
        Assert.Contains("AddNewMarker(&#39;desk&#39;)", Tool("Tools_EditPanelsToolbar.aspx", "floorid", "m1"))
        Assert.Contains("AddDeskPanel(0,0)", Tool("Tools_EditPanelsToolbar.aspx", "floorid", "1"))
        ' The export pages list floors from the side menu, so the floor must be added there first.
        ' Its id must then appear in the PDF export form.
        Dim sFloor = AddFloor()
        Dim sPdf = Tool("Tools_ExportFloor.aspx", "action", "pdf")
        Assert.Contains("Export to PDF</span>", sPdf)
        Assert.Contains("floorid=""" & sFloor & """", sPdf)
        Assert.Contains("id=""divPDFSettings""", sPdf)
        ' The JPG export has its own button and none of the PDF settings; print has a separate
        ' button of its own.
        Dim sJpg = Tool("Tools_ExportFloor.aspx", "action", "jpg")
        Assert.Contains("id=""btnExportJPG""", sJpg)
        Assert.DoesNotContain("id=""divPDFSettings""", sJpg)
        Assert.Contains("id=""btnExporttoPrint""", Tool("Tools_ExportFloor.aspx", "action", "print"))
    End Sub

    <Fact>
    Public Sub RecycleBinRestoresPurgesAndEmpties()
        For Each sName In {"Alpha", "Beta", "Gamma"}
            ' Adding and deleting three groups puts three items in the recycle bin.
            DeleteGroup(AddGroup(sName), sName)
        Next
        Dim sBin = Tool("Tools_RecycleBin.aspx")
        ' Builds a map from each entry's second argument to its recycle id, taken from the Restore
        ' calls in the bin page. ToDictionary throws on a repeated name, so the three names must
        ' differ.
        Dim ids = Regex.Matches(sBin, "RestoreRecycleBinItem\('([^']+)', '(\w+)'\)").Cast(Of Match)().ToDictionary(Function(m) m.Groups(2).Value, Function(m) m.Groups(1).Value)
        Assert.Equal(3, ids.Count)
        Assert.Contains("PurgeRecycleBinItem(", sBin)
        ' A restore takes the item out of the bin, so restoring the same id again reports it not
        ' found.
        Assert.Equal("OK", Tool("Tools_RecycleBin.aspx", "action", "restore", "recycleid", ids("Alpha")))
        Assert.Equal("ERROR: Item not found in Recycle Bin.", Tool("Tools_RecycleBin.aspx", "action", "restore", "recycleid", ids("Alpha")))
        ' Purging Beta removes it for good. The restoreall that follows brings back only Gamma,
        ' which is why the list shows Alpha and Gamma but not Beta.
        Assert.Equal("OK", Tool("Tools_RecycleBin.aspx", "action", "purge", "recycleid", ids("Beta")))
        Assert.Equal("OK", Tool("Tools_RecycleBin.aspx", "action", "restoreall"))
        Dim sGroups = Tool("Tools_SecurityGroupList.aspx")
        Assert.Contains(">Alpha<", sGroups)
        Assert.DoesNotContain(">Beta<", sGroups)
        Assert.Contains(">Gamma<", sGroups)
        ' Gamma's id is read back from the database to delete it again, so that purgeall has
        ' something to remove. The empty-bin note is then shown.
        DeleteGroup(Db("SELECT [SecurityGroup_id] FROM [_SecurityGroups] WHERE [Security Group] = 'Gamma'"), "Gamma")
        Assert.Equal("OK", Tool("Tools_RecycleBin.aspx", "action", "purgeall"))
        Assert.Contains("id=""divRecycleBinEmpty"" style=""display:block;""", Tool("Tools_RecycleBin.aspx"))
        ' A restore that fails keeps the item in the bin.
        DeleteGroup(AddGroup("Delta"), "Delta")
        Db("UPDATE [_RecycleBin] SET [snapshot_json] = REPLACE([snapshot_json], '""permissions""', '""nosuchcol""')")
        Assert.StartsWith("ERROR: ", Tool("Tools_RecycleBin.aspx", "action", "restore", "recycleid", Db("SELECT [recycle_id] FROM [_RecycleBin]")))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM [_RecycleBin]"))
    End Sub

    <Fact>
    Public Sub RecycleBinDropsItemsAfterThirtyDays()
        DeleteGroup(AddGroup("Old"), "Old")
        DeleteGroup(AddGroup("Recent"), "Recent")
        ' Sets Old to 31 days ago and Recent to 29 days ago, in UTC, written in the same text form
        ' the bin stores. The bin page must drop the first and keep the second, which puts the
        ' cut-off at 30 days.
        Db("UPDATE [_RecycleBin] SET [deleted_date] = '" & DateTime.UtcNow.AddDays(-31).ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE [entity_name] = 'Old'")
        Db("UPDATE [_RecycleBin] SET [deleted_date] = '" & DateTime.UtcNow.AddDays(-29).ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE [entity_name] = 'Recent'")
        Dim sBin = Tool("Tools_RecycleBin.aspx")
        Assert.DoesNotContain(">Old<", sBin)
        Assert.Contains(">Recent<", sBin)
    End Sub

    <Fact>
    Public Sub ReportListsAndReportsRun()
        ' The admin and user report lists each link their reports through sethash with a report_
        ' prefix and the folder~file id.
        Assert.Contains("sethash('report_admin reports~Activity Log.rpt')", Tool("Tools_Reports.aspx", "action", "admin"))
        Dim sUser = Tool("Tools_Reports.aspx", "action", "user")
        Assert.Contains(">Reports</h4>", sUser)
        Assert.Contains("sethash('report_user reports~Employee List.rpt')", sUser)
        ' The employee list report runs on the template's data, with First Name as its first
        ' header and the Admin employee among its rows.
        Dim sEmployees = Tool("_report.aspx", "reportid", "user reports~Employee List.rpt")
        Assert.Contains("<th class=""col1"">First Name</th>", sEmployees)
        Assert.Contains("<td>Admin</td>", sEmployees)
        Assert.Contains("EnableReport(false,", sEmployees)
        ' A _Reports row whose SQL and styles are set in its page properties.
        Db("INSERT INTO [_Reports] ([id],[name],[type],[sql]) VALUES ('r1','Groups','report','SELECT 1')")
        Assert.Equal("", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", "r1", "pagetype", "report", "pagename", "Group Names",
                              "reportsql", "SELECT [Security Group] AS [Group] FROM _SecurityGroups WHERE [Security Group] <> 'Public'", "reportstyles", "th{color:red}"))
        ' The new name, the styles block and the query's rows all appear. The Public group is left
        ' out by the WHERE clause.
        Dim sReport = Tool("_report.aspx", "reportid", "r1")
        Assert.Contains(">Group Names</span>", sReport)
        Assert.Contains("<style id=""reportStyles"">th{color:red}</style>", sReport)
        Assert.Contains("<td>Staff</td>", sReport)
        Assert.DoesNotContain("<td>Public</td>", sReport)
        ' A literal ending in N keeps it, and an id column gets no header.
        Db("UPDATE [_Reports] SET [sql] = 'SELECT [SecurityGroup_id] AS [id], [Security Group] AS [Group] FROM _SecurityGroups WHERE UPPER([Security Group]) <> ''ADMIN''' WHERE [id] = 'r1'")
        sReport = Tool("_report.aspx", "reportid", "r1")
        Assert.DoesNotContain(">id</th>", sReport)
        Assert.DoesNotContain("<td>Admin</td>", sReport)
        ' A subquery keeps its own TOP.
        Db("UPDATE [_Reports] SET [sql] = 'SELECT [Security Group] AS [Group] FROM _SecurityGroups WHERE [Security Group] IN (SELECT TOP 1 [Security Group] FROM _SecurityGroups ORDER BY [Security Group] DESC);' WHERE [id] = 'r1'")
        sReport = Tool("_report.aspx", "reportid", "r1")
        Assert.Contains("<td>Staff</td>", sReport)
        Assert.DoesNotContain("<td>Public</td>", sReport)
        ' An unknown column makes the report show an error message instead of rows.
        Db("UPDATE [_Reports] SET [sql] = 'SELECT nosuchcolumn FROM _Desks' WHERE [id] = 'r1'")
        Assert.Contains("Error: ", Tool("_report.aspx", "reportid", "r1"))
    End Sub

    <Fact>
    Public Sub SpaceAnalyticsForDaysAndDates()
        Dim sFloor = AddFloor()
        ' Two desks on the new floor with different categories, so the category filter below has
        ' something to narrow.
        Db("INSERT INTO [_Desks] ([desk_id],[deskname],[floor_id],[Category]) VALUES ('d1','Desk 1','" & sFloor & "','Hot'), ('d2','Desk 2','" & sFloor & "','Quiet')")
        ' A number as the action means the last N days, and its range button is marked active. For
        ' 7 days the range starts at today minus 6, because today counts as one of the seven.
        Dim sDays = Tool("SpaceAnalytics.aspx", "action", "7")
        Assert.Contains("sa-range-btn sa-active' onclick='LoadAnalytics(7, this)'", sDays)
        Assert.Contains("id='saDataJson'", sDays)
        Assert.DoesNotContain("Error loading analytics", sDays)
        Assert.Contains("""from"":""" & Date.Today.AddDays(-6).ToString("yyyy-MM-dd") & """", System.Net.WebUtility.HtmlDecode(sDays))
        ' A date range is written as two dates with a colon between them, then | and a category.
        ' Here the later date comes first, and the reply still gives from as the earlier date. The
        ' page embeds its data HTML-encoded, hence the decode before matching.
        Dim sDates = System.Net.WebUtility.HtmlDecode(Tool("SpaceAnalytics.aspx", "action", "2024-02-10:2024-02-01|Hot"))
        Assert.Contains("""from"":""2024-02-01"",""to"":""2024-02-10""", sDates)
        Assert.Contains("""category"":""Hot""", sDates)
        Assert.DoesNotContain("Error loading analytics", sDates)
    End Sub

    <Fact>
    Public Sub SecurityGroupsAreAddedEditedAndDeleted()
        ' The group list opens each group's detail through a call that carries the group's id,
        ' such as staff.
        Assert.Contains("Tools_SecurityGroupDetail.aspx', 'securitygroup', 'staff'", Tool("Tools_SecurityGroupList.aspx"))
        Dim sNew = Tool("Tools_SecurityGroupDetail.aspx", "action", "add")
        Assert.Contains(">New Group</span>", sNew)
        Assert.Contains("perm=""Can_Book""", sNew)
        Dim sID = Tool("Tools_SecurityGroupDetail.aspx", "action", "savegroup", "securitygroupid", "", "securitygroupname", "Facilities", "permissions", "manage_desks,can_book",
                       "hidepages", "folder_tools", "bookingalloweddays", "Mo,Tu", "bookingmaxadvancedays", "14", "bookingmaxactive", "3", "protectfromsync", "true")
        Dim sEdit = Tool("Tools_SecurityGroupDetail.aspx", "action", sID)
        Assert.Contains("value=""Facilities""", sEdit)
        ' Permission names are stored lower case but shown with capitals in the perm attribute.
        ' Only the chosen permissions are ticked.
        Assert.Contains("checked perm=""Manage_Desks""", sEdit)
        Assert.DoesNotContain("checked perm=""Manage_Employees""", sEdit)
        Assert.Contains("id=""txtBookingMaxAdvanceDays"" type=""text"" inputmode=""numeric"" value=""14""", sEdit)
        Assert.Contains("[bookingrule=""day""][value=""Tu""]", sEdit)
        Assert.Contains("id=""chkProtectFromSync"" type=""checkbox"" checked=""checked""", sEdit)
        ' Saving a new group under a name already taken is refused with a message that names the
        ' group.
        Assert.Equal("Error: The security group 'Facilities' already exists.", Tool("Tools_SecurityGroupDetail.aspx", "action", "savegroup", "securitygroupid", "", "securitygroupname", "Facilities"))
        ' Saving with the existing id renames the group rather than adding another one.
        Tool("Tools_SecurityGroupDetail.aspx", "action", "savegroup", "securitygroupid", sID, "securitygroupname", "Facilities Team", "permissions", "can_book")
        Assert.Contains(">Facilities Team<", Tool("Tools_SecurityGroupList.aspx"))
        DeleteGroup(sID, "Facilities Team")
        Assert.DoesNotContain("Facilities", Tool("Tools_SecurityGroupList.aspx"))
        ' The administrators' group can be neither saved nor deleted.
        Dim sAdmin = Tool("Tools_SecurityGroupDetail.aspx", "action", "admin")
        Assert.DoesNotContain("id=""btnSecGroupSave""", sAdmin)
        Assert.Contains("id=""divAdminGroupNote"" style=""display:;""", sAdmin)
    End Sub

    <Fact>
    Public Sub ThemesAreSavedEditedListedAndDeleted()
        ' The CSS is escaped with EscapeDataString before being form-encoded, so it travels
        ' encoded twice. The saved theme becomes a .css file in the project folder.
        Tool("Tools_Theme.aspx", "action", "savetheme", "oldthemename", "", "newthemename", "Ocean", "fields_employeepanel", "firstname,lastname,+email",
             "fields_assetpanel", "name", "fields_deskpanel", "deskname", "styles", Uri.EscapeDataString(".employeepanel{color:blue}"))
        Assert.True(File.Exists(Path.Combine(Site.Root, P, "Ocean.css")))
        ' The theme list holds both the project's own theme and the engine's Standard one.
        Dim sList = Tool("Tools_Theme.aspx", "action", "loadsettingsthemelist")
        Assert.Contains("EditTheme('Ocean')", sList)
        Assert.Contains("EditTheme('Standard')", sList)
        ' parm3 names the theme to edit. The editor shows back the saved panel fields and styles,
        ' and offers a delete button for the project's theme.
        Dim sEdit = Tool("Tools_Theme.aspx", "action", "edittheme", "parm3", "Ocean")
        Assert.Contains("origthemename=""Ocean""", sEdit)
        Assert.Contains("panelfields=""firstname,lastname,+email""", sEdit)
        Assert.Contains(".employeepanel{color:blue}</textarea>", sEdit)
        Assert.Contains("id=""imgDeleteTheme""", sEdit)
        ' Choosing the theme in settings answers with its stylesheet file name.
        Assert.Contains("{""value"":""Ocean.css""}", Tool("Tools_Settings.aspx", "action", "savesettings", "theme", "Ocean"))
        ' The engine's own theme cannot be deleted from the editor.
        Dim sStandard = Tool("Tools_Theme.aspx", "action", "edittheme", "parm3", "Standard")
        ' Standard's employee panel fields come from the engine, and its editor offers no delete.
        Assert.Contains("panelfields=""picture,firstname,lastname""", sStandard)
        Assert.DoesNotContain("id=""imgDeleteTheme""", sStandard)
        ' Deleting the theme removes its .css file from the project folder.
        Tool("Tools_Theme.aspx", "action", "deletetheme", "themename", "Ocean")
        Assert.False(File.Exists(Path.Combine(Site.Root, P, "Ocean.css")))
    End Sub

    <Fact>
    Public Sub PagePropertiesAreShownAndSavedForEachPageType()
        Dim sFloor = AddFloor()
        ' The floor's properties form carries a range control for its scale.
        Dim sShow = Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", sFloor, "type", "floor", "pagename", "", "pageicon", "")
        Assert.Contains(">Floor Properties</span>", sShow)
        Assert.Contains("id=""rngProp_FloorScale"" type=""range""", sShow)
        ' A successful save answers "", and the saved scale shows back in the form.
        Assert.Equal("", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", sFloor, "pagetype", "floor", "pagename", "Ground Floor",
                              "floorurl", "images/level1.png", "floorscale", "0.75", "paneltheme", ""))
        Assert.Contains("value=""0.75""", Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", sFloor, "type", "floor", "pagename", "", "pageicon", ""))
        ' An empty page name is refused with a message and nothing else is done.
        Assert.Equal("Please enter a page name.", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", sFloor, "pagetype", "floor", "pagename", ""))
        ' A map keeps its name as typed.
        Db("INSERT INTO [_Floors] ([floor_id],[FloorName],[FloorURL]) VALUES ('m1','Map','map')")
        Assert.Equal("", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", "m1", "pagetype", "map", "pagename", "O'Brien Campus",
                              "maptype", "satellite", "mapzoom", "12", "maplatlng", "51.5,-0.12"))
        Assert.Equal("O'Brien Campus", Db("SELECT [FloorName] FROM [_Floors] WHERE [floor_id] = 'm1'"))
        Dim sMap = Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", "m1", "type", "map", "pagename", "", "pageicon", "")
        Assert.Contains("<option selected=""selected"" value=""satellite"">", sMap)
        Assert.Contains("value=""51.5,-0.12""", sMap)
        ' List pages take their SQL from the properties form. When shown again, the SQL's
        ' comparison and quotes come back HTML-encoded.
        Assert.Equal("", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", "employees", "pagetype", "list", "pagename", "People",
                              "reportsql", "SELECT * FROM _Employees WHERE lastname <> 'x'"))
        Assert.Contains("WHERE lastname &lt;&gt; &#39;x&#39;", Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", "employees", "type", "list", "pagename", "People", "pageicon", ""))
        ' A branch can be saved and then shows its own properties title.
        Assert.Equal("", Tool("PageProperties.aspx", "action", "savepageproperties", "pageid", "b1", "pagetype", "branch", "pagename", "Branch"))
        Assert.Contains(">Branch Properties</span>", Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", "b1", "type", "branch", "pagename", "Branch", "pageicon", ""))
        ' For a tool page the icon row is present but hidden.
        Assert.Contains("id=""trProp_PageIcon"" style=""display:none;""", Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", "tool_about", "type", "tool", "pagename", "About", "pageicon", ""))
        ' An uploaded page icon is listed and deleted.
        Dim sIcon = Path.Combine(Site.Root, P, "images", "pageicon_mine.png")
        ' A one-byte file is enough for the icon list, which lists image files named pageicon_* in
        ' the project's images folder.
        File.WriteAllBytes(sIcon, {0})
        Assert.Contains("DeletePageIcon('images/pageicon_mine.png')", Tool("PageProperties.aspx", "action", "showpageproperties", "pageid", "b1", "type", "branch", "pagename", "B", "pageicon", ""))
        ' Deleting by its relative path removes the file from disk.
        Tool("PageProperties.aspx", "action", "deletepageicon", "iconfile", "images/pageicon_mine.png")
        Assert.False(File.Exists(sIcon))
    End Sub

    ''' <summary>
    ''' Builds the JSON for a single field row, in which each property is a one-element array.
    ''' "-new-" as the original name adds a field, "-delete-" as the new name drops it, and any
    ''' other pair renames. The result is escaped once more because the server reads the json field
    ''' encoded.
    ''' </summary>
    Private Function FieldJson(sOrig As String, sNew As String) As String
        Return Uri.EscapeDataString("{""origfieldname"":[""" & sOrig & """],""newfieldname"":[""" & sNew & """],""fieldtype"":[""text""],""listitems"":[""""],""alias"":[""""],""required"":[false]," &
                                    """defaultvalue"":[""""],""hidecategories"":[""""],""panelclass"":[false],""editprofile"":[false],""adminonly"":[false],""locked"":[false]}")
    End Function

    <Fact>
    Public Sub CustomFieldsAreAddedRenamedAndDropped()
        ' Lists the _Moves columns in table order, comma-separated. A new column lands last, so
        ' EndsWith checks that it was added.
        Dim sColumns = Function() Db("SELECT GROUP_CONCAT(name) FROM pragma_table_info('_Moves')")
        Assert.Contains("fieldproprow", Tool("FieldList.aspx", "action", "loadfieldlist", "parm3", "move"))
        Assert.Equal("", Tool("FieldList.aspx", "action", "savefieldprops", "formtype", "move", "json", FieldJson("-new-", "Reason")))
        Assert.EndsWith(",Reason", sColumns())
        Assert.Contains("fieldname=""Reason""", Tool("FieldList.aspx", "action", "loadfieldlist", "parm3", "move"))
        Assert.Equal("", Tool("FieldList.aspx", "action", "savefieldprops", "formtype", "move", "json", FieldJson("Reason", "Move Reason")))
        Assert.EndsWith(",Move Reason", sColumns())
        Assert.Equal("", Tool("FieldList.aspx", "action", "savefieldprops", "formtype", "move", "json", FieldJson("Move Reason", "-delete-")))
        Assert.DoesNotContain("Reason", sColumns())
        ' A name with "[" is refused with a message that names the character, and no column is
        ' added.
        Assert.Equal("Fieldnames cannot contain the character: [", Tool("FieldList.aspx", "action", "savefieldprops", "formtype", "move", "json", FieldJson("-new-", "Bad[Name")))
        ' A form type that maps to no table is refused.
        Assert.Equal("Table not defined", Tool("FieldList.aspx", "action", "savefieldprops", "formtype", "nosuchform", "json", FieldJson("-new-", "X")))
    End Sub

    <Fact>
    Public Sub ImportOptionsShowTheSyncSchedule()
        ' The sync type and schedule are written straight into the properties. The form must pick
        ' them up in its startup script and leave the sync button unset.
        Db("INSERT INTO [_Properties] ([property],[value]) VALUES ('SyncType','syncad'), ('SyncSchedule','off')")
        Dim sForm = Tool("ImportOptions.aspx")
        Assert.Contains("id=""selSyncSchedule""", sForm)
        Assert.Contains("$('#selSyncType').val('syncad');", sForm)
        Assert.Contains("$('#selSyncSchedule').val('off');", sForm)
        Assert.Contains("$('#spnSyncTimeZone').text(", sForm)
        Assert.DoesNotContain("SetSyncButtonState(true)", sForm)
    End Sub

    <Fact>
    Public Sub SqlServerSettingsReportTheConnectionFailureAndKeepOneSettingsFile()
        Dim sData = Path.Combine(Site.Root, P, "data")
        ' For a project still on SQLite, the form proposes the project's name as the database.
        Assert.Contains("sqldatabase=""" & P & """", Tool("Tools_SQLServerSettings.aspx", "action", "loadform"))
        ' Port 1 on the loopback address gives a connection that fails, so both actions below must
        ' report an error.
        Dim fields = {"sqlserver", "127.0.0.1,1", "sqldatabase", P, "windowsauth", "false", "username", "sa", "password", "pw"}
        Assert.StartsWith("<br/><span style='color:red'>ERROR: ", Tool("Tools_SQLServerSettings.aspx", {"action", "testsqlserverconnection"}.Concat(fields).ToArray()))
        ' A failed save writes no settings file and leaves the SQLite database in place.
        Assert.StartsWith("ERROR: ", Tool("Tools_SQLServerSettings.aspx", {"action", "savesqlserversettings"}.Concat(fields).ToArray()))
        Assert.False(File.Exists(Path.Combine(sData, "sqlserver.txt")))
        Assert.True(File.Exists(Path.Combine(sData, "project.db")))
        ' A project already on SQL Server: its settings are shown and saved under the one name.
        File.WriteAllLines(Path.Combine(sData, "sqlserver.txt"), {"127.0.0.1,1", "obbelia", "False", "sa", ""})
        ' Try/Finally removes the file even when an assert fails.
        Try
            Assert.Contains("value=""127.0.0.1,1""", Tool("Tools_SQLServerSettings.aspx", "action", "loadform"))
            ' Saving new settings answers "" and rewrites the same file: exactly one .txt file
            ' starting with "sql" remains, named sqlserver.txt.
            Assert.Equal("", Tool("Tools_SQLServerSettings.aspx", "action", "savesqlserversettings", "sqlserver", "127.0.0.1,2", "sqldatabase", "obbelia", "windowsauth", "false", "username", "sa", "password", "pw"))
            Assert.Equal({"sqlserver.txt"}, Directory.GetFiles(sData, "*.txt").Select(Function(f) Path.GetFileName(f).ToLower()).Where(Function(f) f.StartsWith("sql")).ToArray())
            Dim sForm = Tool("Tools_SQLServerSettings.aspx", "action", "loadform")
            Assert.Contains("value=""127.0.0.1,2""", sForm)
            Assert.Contains("id=""txtSQLUsername"" type=""text"" autocomplete=""off"" value=""sa""", sForm)
        Finally
            File.Delete(Path.Combine(sData, "sqlserver.txt")) ' the scheduler's tick would wait on it for every other project
        End Try
    End Sub

    <Fact>
    Public Sub TestPagesOpen()
        ' A new Site with no sign-in, because these pages are opened without a project session.
        Dim oSite As New Site()
        For Each sPage In {"Test_AzureAuth", "Test_PanZoom", "Test_PanZoom3"}
            ' Goes to the client directly to check the status code. Redirects are not followed, so
            ' a page that redirects fails the OK check.
            Dim r = oSite.Client.GetAsync("_engine/" & sPage & ".aspx").Result
            Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
            Assert.Contains("<title>", r.Content.ReadAsStringAsync().Result)
        Next
    End Sub

End Class
