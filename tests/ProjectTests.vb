' Opening a project (/<project>/ -> _engine/default_project.aspx) and the jobs of
' _engine/AjaxAction.aspx, posted as the project page's scripts post them.
Imports System.IO
Imports System.Net

''' <summary>
''' Each test makes its own project and sessions and touches no site-wide setting, so these tests
''' need no collection.
''' </summary>
Public Class ProjectTests

    ''' <summary>
    ''' Every project job is posted here, with the action and the project name as the first fields.
    ''' </summary>
    Private Const Ajax As String = "_engine/AjaxAction.aspx"
    ''' <summary>
    ''' Image bytes in base64, used wherever the tests need a PNG file: uploads, record pictures and
    ''' savefloorimage.
    ''' </summary>
    Private Const PngBase64 As String = "iVBORw0KGgoAAAANSUhEUgAAACgAAAAeCAIAAADRv8uKAAAAKklEQVR4nO3NsQ0AAAgDoJ7u5/qCWxcSdrKTis4qFovFYrFYLBaLxeKXAx/uA7qKDGN/AAAAAElFTkSuQmCC"

    ''' <summary>
    ''' Given to NewProject as the admin password and used to sign in. It meets the 8-character
    ''' rule.
    ''' </summary>
    Private Const Password As String = "Admin-pass-1"

    Private Shared Function Sql(sProject As String, sCommand As String) As Object
        Return Site.Sql(sProject, sCommand)
    End Function

    ' A project added on the manage screen (Site.NewProject), opened (which gives the CSRF token)
    ' and signed in to as admin.
    Private Shared Function SignedIn(ByRef sProject As String) As Site
        ' ByRef hands the new project's name back to the caller along with the signed-in session.
        Dim s As New Site()
        sProject = s.NewProject(Password)
        ' A signed-in reply carries the Logout() call, which the other tests also use as the sign
        ' of a session.
        Assert.Contains("Logout()", s.SignIn(sProject, "admin", Password))
        Return s
    End Function

    Private Shared Function Act(s As Site, sProject As String, sAction As String, ParamArray fields() As String) As String
        ' fields are alternating names and values, appended after action and projectname, as
        ' Site.Post expects.
        Return s.Post(Ajax, {"action", sAction, "projectname", sProject}.Concat(fields).ToArray())
    End Function

    Private Shared Function Upload(s As Site, sProject As String, sType As String, sFileName As String, bytes As Byte()) As String
        ' The body holds the file, so action, project and upload type travel in the query string.
        Dim req As New HttpRequestMessage(HttpMethod.Post, Ajax & "?action=uploadtoserver&projectname=" & sProject & "&uploadtype=" & sType)
        Dim content As New MultipartFormDataContent()
        content.Add(New ByteArrayContent(bytes), "file", sFileName)
        req.Content = content
        ' This request bypasses Site.Post, so the CSRF token header is added by hand.
        req.Headers.Add("X-CSRF-Token", s.CsrfToken)
        Return s.Client.SendAsync(req).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Json(s As String) As Dictionary(Of String, Object)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(s)
    End Function

    <Fact>
    Public Sub ProjectPageStartsByTheProjectsState()
        Dim sProject = New Site().NewProject()
        ' A fresh session, so nothing from the session that made the project carries over.
        Dim sPage = New Site().Get(sProject & "/")
        Assert.Contains("ProjectStartup();", sPage)
        Assert.Contains("Please Enter Your Activation Key", sPage)   ' no edition yet
        Assert.Contains("edition="""";", sPage)
        ' The page's csrf-token meta tag holds a value of at least 40 characters.
        Assert.Matches("csrf-token"" content=""[^""]{40,}", sPage)
        Sql(sProject, "UPDATE [_Properties] SET [value] = 'true' WHERE [property] = 'restricted'")
        ' With the 'restricted' property true, a new session is sent to the login.
        Assert.Contains("ShowLogin();", New Site().Get(sProject & "/"))
        File.Delete(Path.Combine(Site.Root, sProject, "data", "Obbelia5.txt"))
        ' Without the marker file, the page opens the upgrade dialog instead.
        Assert.Contains("ShowUpgradeProjectDialog()", New Site().Get(sProject & "/"))
    End Sub

    <Fact>
    Public Sub ProjectSsoStartGoesToEntraOnlyWhenConfigured()
        Dim sProject = New Site().NewProject()
        ' With no Azure settings in the project, sso=init answers with the not-configured message
        ' rather than a redirect.
        Assert.Contains("SSO is not fully configured", New Site().Get(sProject & "/?sso=init"))
        ' The client secret is stored in the form Crypto.Encrypt gives.
        Sql(sProject, "INSERT INTO [_Properties] VALUES ('AzureClientID', 'client-1'), ('AzureTenant', 'contoso'), ('AzureClientSecret', '" & ObbeLia._Misc.Crypto.Encrypt("s3cret") & "')")
        Dim r = New Site().Client.GetAsync(sProject & "/?sso=init").Result
        Assert.Equal(HttpStatusCode.Redirect, r.StatusCode)
        ' Location goes to the authorize endpoint of the saved tenant, with client_id first.
        Assert.StartsWith("https://login.microsoftonline.com/contoso/oauth2/v2.0/authorize?client_id=client-1", r.Headers.Location.ToString())
    End Sub

    ' Entra ID is not here: each return reaches the token exchange and answers with the code's own error.
    <Fact>
    Public Sub EntraReturnsReachTheTokenExchange()
        Dim sProject = New Site().NewProject()
        Sql(sProject, "INSERT INTO [_Properties] VALUES ('AzureClientID', 'client-1'), ('AzureTenant', 'contoso'), ('AzureClientSecret', '" & ObbeLia._Misc.Crypto.Encrypt("s3cret") & "')")
        ' UseCookies False means cookies go only as the header set by hand below.
        ' AllowAutoRedirect False leaves the redirect readable. The long timeout allows for the
        ' token-exchange calls.
        Dim http As New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Site.BaseUrl), .Timeout = TimeSpan.FromSeconds(180)}
        Dim init = http.GetAsync(sProject & "/?sso=init").Result
        Dim sLocation = init.Headers.Location.OriginalString
        ' The redirect_uri is the project's own address, escaped, and sits between two query
        ' fields.
        Assert.Contains("&redirect_uri=" & Uri.EscapeDataString(Site.BaseUrl & sProject & "/") & "&", sLocation)
        ' The state value is cut from the redirect's query and unescaped before it is sent back.
        Dim sState = Uri.UnescapeDataString(Text.RegularExpressions.Regex.Match(sLocation, "&state=([^&]+)").Groups(1).Value)
        ' The state cookie is named after the project. Only its name=value part, before the first
        ' ';', is resent.
        Dim sCookie = init.Headers.GetValues("Set-Cookie").First(Function(c) c.StartsWith(sProject & "_obbelia_ssostate=")).Split(";"c)(0)
        ' Posts the state, plus either "code" or "error" set to "access_denied", to the project
        ' address with the state cookie. It returns the status code and the body joined by a
        ' space.
        Dim sendBack = Function(sReturnState As String, sField As String) As String
                           Dim req As New HttpRequestMessage(HttpMethod.Post, sProject & "/") With {.Content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"state", sReturnState}, {sField, "access_denied"}})}
                           req.Headers.Add("Cookie", sCookie)
                           Dim r = http.SendAsync(req).Result
                           Return CInt(r.StatusCode) & " " & r.Content.ReadAsStringAsync().Result
                       End Function
        ' A matching state with a code goes on to the token exchange, which fails without Entra
        ' ID.
        Assert.Contains("Token exchange failed: ", sendBack(sState, "code"))
        ' A matching state with an error field is reported as an authentication failure naming the
        ' error.
        Assert.Contains("Authentication failed: access_denied", sendBack(sState, "error"))
        ' With "AzureAuthCode" as the state, the reply is status 200 with an error.
        Assert.StartsWith("200 Error: ", sendBack("AzureAuthCode", "code"))
        Assert.StartsWith("200 Token exchange failed: ", sendBack("testazure", "code"))
    End Sub

    <Fact>
    Public Sub SignInAndOut()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' An empty status means the admin has a password. Clearing it in the database makes the
        ' status "Admin".
        Assert.Equal("", Act(s, sProject, "getadminpasswordstatus"))
        Sql(sProject, "UPDATE [_Employees] SET [password] = '' WHERE [username] = 'admin'")
        Assert.Equal("Admin", Act(s, sProject, "getadminpasswordstatus"))          ' no admin password
        ' The 8-character rule applies here too. After a valid change, the status is empty again.
        Assert.Equal("Error: Password must be at least 8 characters.", Act(s, sProject, "changeadminpassword", "newpassword", "short"))
        Assert.Equal("", Act(s, sProject, "changeadminpassword", "newpassword", "Secret123"))
        Assert.Equal("", Act(s, sProject, "getadminpasswordstatus"))
        ' The logout reply carries the login button markup, and the wrong password is then
        ' refused.
        Assert.Contains("divLoginButton", Act(s, sProject, "logout"))
        Assert.Equal("Error: username or password not valid.", Act(s, sProject, "login", "username", "admin", "password", "wrong"))
        Assert.Contains("Logout()", Act(s, sProject, "login", "username", "admin", "password", "Secret123"))
        ' A new session (endsession) is signed in again from the token cookie by projectstartup.
        Act(s, sProject, "endsession")
        Assert.Contains("Logout()", Json(Act(s, sProject, "projectstartup"))("profile"))
    End Sub

    <Fact>
    Public Sub BackupCodesSignInOnceEach()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' Substring strips the "codes:" prefix; eight codes come back.
        Dim codes = Act(s, sProject, "generatebackupcodes").Substring("codes:".Length).Split(","c)
        Assert.Equal(8, codes.Length)
        ' checkbackupcodes answers the number of unused codes as text.
        Assert.Equal("8", Act(s, sProject, "checkbackupcodes"))
        Act(s, sProject, "logout")
        ' Once signed out, the session may no longer generate codes.
        Assert.Equal("Error: Not authorised.", Act(s, sProject, "generatebackupcodes"))
        Assert.Equal("Error: Invalid backup code.", Act(s, sProject, "backupcodelogin", "code", "AAAA-BBBB-CCCC"))
        ' A lower-case code signs in. The count then drops to 7, and the same code is refused a
        ' second time.
        Assert.Contains("Logout()", Act(s, sProject, "backupcodelogin", "code", codes(0).ToLower()))
        Assert.Equal("7", Act(s, sProject, "checkbackupcodes"))
        Assert.Equal("Error: Invalid backup code.", Act(s, sProject, "backupcodelogin", "code", codes(0)))
    End Sub

    <Fact>
    Public Sub ActionsWithoutTheCsrfTokenOrPermissionAreRefused()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        Dim sToken = s.CsrfToken
        ' Blanking the token makes Site send an empty one. The refusal starts with the token
        ' message, and the token is restored afterwards.
        s.CsrfToken = ""
        Assert.StartsWith("Error: Invalid security token", Act(s, sProject, "addmap", "mapname", "North"))
        s.CsrfToken = sToken
        Act(s, sProject, "logout")
        ' Signed out but with a valid token, both actions are refused as Unauthorized.
        Assert.Equal("Error: Unauthorized", Act(s, sProject, "addmap", "mapname", "North"))
        Assert.Equal("Error: Unauthorized", Act(s, sProject, "saveprojectproperties", "browsertitle", "x"))
        ' No floor was made by any of the refused requests.
        Assert.Equal(0L, Sql(sProject, "SELECT COUNT(*) FROM [_Floors]"))
    End Sub

    <Fact>
    Public Sub ProjectStartupGivesTheStartFloorAndChecksTheUrlHash()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' Two floors, with one desk on each.
        Sql(sProject, "INSERT INTO [_Floors] ([floor_id],[floorname],[floorurl]) VALUES ('f1','Ground','images/g.png'), ('f2','First','images/f.png');" &
            "INSERT INTO [_Desks] ([desk_id],[deskname],[floor_id]) VALUES ('d1','Desk 1','f1'), ('d2','Desk 2','f2')")
        Dim start = Json(Act(s, sProject, "projectstartup"))
        ' No floor is in the contents tree yet, so there is no start floor.
        Assert.Equal("", start("startfloorid"))                                       ' no floor in the menu yet
        Assert.Contains("Logout()", start("profile"))
        ' The menu tree's keys are "floor_" followed by the floor id. It is escaped because it is
        ' sent as a form value.
        Dim sContents = "{""children"":[{""key"":""floor_f1"",""title"":""Ground""},{""key"":""floor_f2"",""title"":""First""}]}"
        Assert.Equal("", Act(s, sProject, "savecontents", "contentsjson", Uri.EscapeDataString(sContents)))
        ' A hash naming floor f2, which is in the tree, makes f2 the start floor, with its image
        ' URL.
        start = Json(Act(s, sProject, "projectstartup", "hashpagetype", "floor", "hashpageid", "f2"))
        Assert.Equal("f2", start("startfloorid"))
        Assert.Equal("images/f.png", start("startfloorurl"))
        ' An unknown floor in the hash gives an error and falls back to f1, the first floor in the
        ' tree.
        start = Json(Act(s, sProject, "projectstartup", "hashpagetype", "floor", "hashpageid", "f9"))
        Assert.Equal("floor error.", start("hasherror"))
        Assert.Equal("f1", start("startfloorid"))
        ' The username lookup ignores case.
        Assert.Equal("admin", Act(s, sProject, "getidfromusername", "username", "ADMIN"))
        Assert.Equal("d2", Act(s, sProject, "getidfromdeskname", "deskname", "Desk 2"))
        ' An unknown desk name answers empty.
        Assert.Equal("", Act(s, sProject, "getidfromdeskname", "deskname", "Desk 9"))
    End Sub

    <Fact>
    Public Sub ProjectMenuValuesAreSavedAndRead()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' The header markup is escaped for posting; it comes back unescaped.
        Assert.Equal("", Act(s, sProject, "saveprojectproperties", "customheader", Uri.EscapeDataString("<b>Acme</b>"), "browsertitle", "Acme Floors"))
        Dim values = Json(Act(s, sProject, "getprojectmenuvalues"))
        Assert.Equal("<b>Acme</b>", values("customheader"))
        Assert.Equal("Acme Floors", values("browsertitle"))
        ' The admin may edit the project.
        Assert.True(values("canedit"))
    End Sub

    <Fact>
    Public Sub FloorsAreUploadedAddedAndDeleted()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        Dim png = Convert.FromBase64String(PngBase64)
        ' The same bytes under a .exe name are refused, so the check goes by file name.
        Assert.StartsWith("Error: Invalid file type", Upload(s, sProject, "floor", "plan.exe", png))
        ' A good upload answers the stored file name.
        Assert.Equal("plan.png", Upload(s, sProject, "floor", "plan.png", png))
        ' addfloor answers a JSON array: the new floor's id, then an empty second element.
        Dim added = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object())(Act(s, sProject, "addfloor", "floorname", "Ground", "floorfile", "plan.png"))
        Dim sFloor As String = added(0)
        Assert.Equal("", added(1))
        ' The floor row records a width of 40 for this image.
        Assert.Equal(40L, Sql(sProject, "SELECT [width] FROM [_Floors] WHERE [floor_id] = '" & sFloor & "'"))
        Assert.Contains("floorname=""Ground""", Act(s, sProject, "getfloorwindows"))
        Act(s, sProject, "savefloorimage", "floorname", sFloor, "ImageStream", "data:image/png;base64," & PngBase64)
        ' savefloorimage writes a small jpg named after the floor id into images.
        Assert.True(File.Exists(Path.Combine(Site.Root, sProject, "images", "ObbeLia_Small_" & sFloor & ".jpg")))
        ' A floor name carrying path parts is refused.
        Assert.Equal("Error: Invalid project or floor name.", Act(s, sProject, "savefloorimage", "floorname", "../../../x", "ImageStream", "data:image/png;base64," & PngBase64))
        ' A PDF floor plan becomes a PNG (PdfiumViewer stand-in).
        Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj 2 0 obj<</Type/Pages/Kids[3 0 R]/Count 1>>endobj 3 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 72 36]>>endobj" & vbLf & "trailer<</Root 1 0 R>>" & vbLf & "%%EOF")
        ' A PDF uploaded as a floor replacement comes back as a PNG with the same base name,
        ' written into images.
        Assert.Equal("scan.png", Upload(s, sProject, "replacefloor", "scan.pdf", pdf))
        Assert.True(File.Exists(Path.Combine(Site.Root, sProject, "images", "scan.png")))
        ' Deleting the floor removes its row and puts one floor entry into the recycle bin.
        Act(s, sProject, "deletefloor", "floorid", sFloor, "type", "floor")
        Assert.Equal(0L, Sql(sProject, "SELECT COUNT(*) FROM [_Floors]"))
        Assert.Equal(1L, Sql(sProject, "SELECT COUNT(*) FROM [_RecycleBin] WHERE [entity_type] = 'floor'"))
    End Sub

    <Fact>
    Public Sub PanelsAreSavedMovedAssignedAndDeleted()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        Sql(sProject, "INSERT INTO [_Floors] ([floor_id],[floorname],[floorurl]) VALUES ('f1','Ground','images/g.png')")
        ' Wraps panel markup, URL-escaped, as a JSON string.
        Dim panel = Function(sHtml As String) """" & Uri.EscapeDataString(sHtml) & """"
        ' panelhtml and the x, y, w and h arrays run in parallel by index. There are four new
        ' panels: employee e1, desks d1 and d2, and asset a1. The last position is given without
        ' "px".
        Dim sJson = "{""panelhtml"":[" & panel("<div id=""e1"" class=""pnl employeepanel"" newpanel=""true""><span f=""firstname"" class=""canedit"">Ann</span><span f=""lastname"" class=""canedit"">Lee</span></div>") & "," &
            panel("<div id=""d1"" class=""pnl deskpanel"" newpanel=""true""><span f=""deskname"" class=""canedit"">Desk 1</span></div>") & "," &
            panel("<div id=""d2"" class=""pnl deskpanel"" newpanel=""true""><span f=""deskname"" class=""canedit"">Desk 2</span></div>") & "," &
            panel("<div id=""a1"" class=""pnl assetpanel"" newpanel=""true""><span f=""name"" class=""canedit"">Printer</span></div>") &
            "],""x"":[""10px"",""50px"",""90px"",""20""],""y"":[""10px"",""10px"",""10px"",""60""],""w"":[""auto"",""auto"",""auto"",""auto""],""h"":[""auto"",""auto"",""auto"",""auto""]}"
        Assert.Equal("", Act(s, sProject, "savefloorpanels", "floorid", "f1", "jsonpanels", sJson))
        Dim sPanels = Act(s, sProject, "getpanels", "floorid", "f1")
        ' getpanels writes attributes with a space before "=", so the assertions match that form.
        Assert.Contains("name ='Desk 2'", sPanels)
        Assert.Contains("<div id =""e1""", sPanels)
        ' A request for desk d12 is counted for d12 only, not for d1.
        Sql(sProject, "INSERT INTO [_Desks] ([desk_id],[deskname],[floor_id]) VALUES ('d12','Desk 12','f1'); INSERT INTO [_ServiceRequests] ([request_id],[requestrec],[status]) VALUES ('q1','desk_d12','Pending')")
        sPanels = Act(s, sProject, "getpanels", "floorid", "f1")
        ' The request count attribute appears on d12 only, while d1 has none.
        Assert.Contains("<div id ='d12' req='1' name", sPanels)
        Assert.Contains("<div id ='d1' name", sPanels)
        Assert.StartsWith("1|", Act(s, sProject, "getfloorhash", "floorid", "f1"))
        ' A newly made employee is given the 'staff' security group.
        Assert.Equal("staff", Sql(sProject, "SELECT [SecurityGroup_id] FROM [_Employees] WHERE [id] = 'e1'"))
        ' A new desk, then the employee moved onto desk d1: the existing panel is not inserted again.
        sJson = "{""panelhtml"":[" & panel("<div id=""d3"" class=""pnl deskpanel"" newpanel=""true""><span f=""deskname"" class=""canedit"">Desk 3</span></div>") & "," &
            panel("<div id=""e1"" class=""pnl employeepanel"" deskid=""d1""><span f=""firstname"" class=""canedit"">Ann</span><span f=""lastname"" class=""canedit"">Lee</span></div>") & "],""x"":[""130px"",""30px""],""y"":[""5px"",""5px""],""w"":[""auto"",""auto""],""h"":[""auto"",""auto""]}"
        Assert.Equal("", Act(s, sProject, "savefloorpanels", "floorid", "f1", "jsonpanels", sJson))
        ' "30px" is stored so that it casts to 30. Concatenating with '' returns it as text, which
        ' is why it is compared with "30".
        Assert.Equal("30", Sql(sProject, "SELECT CAST([left] AS INTEGER) || '' FROM [_Employees] WHERE [id] = 'e1'"))
        ' The new desk from the second save is also stored.
        Assert.Equal("Desk 3", Sql(sProject, "SELECT [deskname] FROM [_Desks] WHERE [desk_id] = 'd3'"))
        Act(s, sProject, "assigndesk", "deskid", "d2", "empid", "e1")
        ' assigndesk moves e1 from d1 to d2.
        Assert.Equal("d2", Sql(sProject, "SELECT [desk_id] FROM [_Employees] WHERE [id] = 'e1'"))
        ' No conflict is reported for d1 until a future booking on it exists. The message then
        ' counts that booking.
        Assert.Equal("", Act(s, sProject, "checkemptodeskconflit", "deskid", "d1"))
        Sql(sProject, "INSERT INTO [_Bookings] ([booking_id],[desk_id],[employee_id],[StartTime],[EndTime],[BookingType]) VALUES ('b1','d1','e1','2099-01-01 09:00:00','2099-01-01 17:00:00','')")
        Assert.Contains("1 future booking(s)", Act(s, sProject, "checkemptodeskconflit", "deskid", "d1"))
        Act(s, sProject, "deletepanel", "paneltype", "assetpanel", "panelid", "a1", "deletefromdb", "true")
        ' With deletefromdb true, the asset's row goes, not only its panel.
        Assert.Equal(0L, Sql(sProject, "SELECT COUNT(*) FROM [_Assets]"))
        ' New names, naming rules, stamps.
        Assert.Equal("Desk 4", Act(s, sProject, "getnewdeskname", "floorid", "f1"))
        ' No asset is left, so the first asset name is suggested.
        Assert.Equal("Asset 1", Act(s, sProject, "getnewassetname", "floorid", "f1"))
        Dim sRules = "{""desk"":{""prefix"":""G-"",""basename"":""Hot"",""separator"":""-"",""startat"":5}}"
        ' An unknown floor is refused, with "ERROR" in capitals, unlike the other replies.
        Assert.Equal("ERROR: Unknown floor.", Act(s, sProject, "savefloornamingrules", "floorid", "nosuch", "namingrules", sRules))
        Assert.Equal("OK", Act(s, sProject, "savefloornamingrules", "floorid", "f1", "namingrules", sRules))
        Assert.Contains("""prefix"":""G-""", Act(s, sProject, "getfloornamingrules", "floorid", "f1"))
        ' The rule builds prefix + base name + separator + start number: "G-" + "Hot" + "-" + 5
        ' gives "G-Hot-5".
        Assert.Equal("G-Hot-5", Act(s, sProject, "getnewdeskname", "floorid", "f1"))
        Assert.Equal("Arrow.png", Upload(s, sProject, "stamp", "Arrow.png", Convert.FromBase64String(PngBase64)))
        ' The stamp list is a JSON array of file names, empty again after the delete.
        Assert.Equal("[""Arrow.png""]", Act(s, sProject, "getcustomstamps"))
        Act(s, sProject, "deletecustomstamp", "filename", "Arrow.png")
        Assert.Equal("[]", Act(s, sProject, "getcustomstamps"))
    End Sub

    <Fact>
    Public Sub MapsMarkersAndBranches()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' addmap answers the new map's id.
        Dim sMap = Act(s, sProject, "addmap", "mapname", "Region")
        ' The settings come back comma-separated, starting with the map type and ending with the
        ' map name.
        Assert.Equal("roadmap,4,48.459845,-123.353611,Region", Act(s, sProject, "getmapsettings", "mapid", sMap))
        ' An unknown map id is refused with "Map not found".
        Assert.Equal("Error: Map not found.", Act(s, sProject, "getmapsettings", "mapid", "nosuch"))
        ' Parallel arrays by index: employee e1 (seated at desk d1), desk d1 and asset a1, all
        ' new.
        Dim sMarkers = "{""recid"":[""e1"",""d1"",""a1""],""markertype"":[""employee"",""desk"",""asset""],""lat"":[""48.5"",""48.6"",""48.7""],""lng"":[""-123.1"",""-123.2"",""-123.3""]," &
            """status"":[""new"",""new"",""new""],""firstname"":[""Bob"",""Desk M"",""Van""],""lastname"":[""Ray"","""",""""],""empdeskid"":[""d1"","""",""""]}"
        Assert.Equal("", Act(s, sProject, "savemapmarkers", "mapid", sMap, "jsonMarkers", sMarkers))
        ' The booking runs from 9:00 to 17:00 local time today, so it counts as today's.
        Sql(sProject, "INSERT INTO [_Bookings] ([booking_id],[desk_id],[employee_id],[StartTime],[EndTime],[BookingType],[title]) VALUES ('b1','d1','e1'," &
            "datetime('now','localtime','start of day','+9 hours'), datetime('now','localtime','start of day','+17 hours'),'','Visit')")
        Dim markers = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(Act(s, sProject, "getmapmarkers", "mapid", sMap))
        ' The order is employee, the employee's booking, desk, asset. The booking carries the
        ' employee's name.
        Assert.Equal({"employee:e1:Bob", "booking:b1:Bob", "desk:d1:Desk M", "asset:a1:Van"}, markers.Select(Function(m) m("markertype") & ":" & m("recid") & ":" & m("firstname")).ToArray())
        ' The booking marker takes desk d1's latitude, 48.6.
        Assert.Equal(48.6, CDbl(markers(1)("lat")))
        ' Staff have no manage permission: their markers are refused and nothing moves.
        Sql(sProject, "INSERT INTO [_Employees] ([id],[firstname],[username],[password],[SecurityGroup_id]) VALUES ('e2','Sam','sam','','staff')")
        Dim oStaff As New Site()
        ' The staff user has an empty password and signs in with one.
        oStaff.SignIn(sProject, "sam", "")
        Assert.Equal("Error: Unauthorized", Act(oStaff, sProject, "savemapmarkers", "mapid", sMap, "jsonMarkers", sMarkers.Replace("48.6", "10.1")))
        ' d1's latitude is still 48.6, read as text.
        Assert.Equal("48.6", "" & Sql(sProject, "SELECT [latitude] FROM [_Desks] WHERE [desk_id] = 'd1'"))
        Act(s, sProject, "deletemarker", "markertype", "asset", "markerid", "a1", "deletefromdb", "true")
        Act(s, sProject, "addbranch", "branchid", "br1", "branchname", "Downtown", "floorid", sMap)
        Act(s, sProject, "checkbranchrecord", "branchid", "br2", "branchname", "Uptown")
        Act(s, sProject, "checkbranchrecord", "branchid", "br2", "branchname", "Uptown")
        ' checkbranchrecord run twice for br2 makes one row. Branches are _Assets rows with
        ' category 'branch'.
        Assert.Equal("br1,br2", Sql(sProject, "SELECT group_concat([asset_id]) FROM [_Assets] WHERE [category] = 'branch'"))
        Act(s, sProject, "deletebranch", "branchid", "br2")
        ' Only br1 remains in _Assets, since asset a1 was deleted above.
        Assert.Equal("br1", Sql(sProject, "SELECT group_concat([asset_id]) FROM [_Assets]"))
    End Sub

    <Fact>
    Public Sub ReportsAreAddedAndDeleted()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        Assert.Contains("id=""deskname""", Act(s, sProject, "getreporttablefields", "table", "_Desks"))
        Dim sReport = Act(s, sProject, "addreport", "reportname", "Desks", "sql", "SELECT * FROM _Desks")
        Assert.Equal("SELECT * FROM _Desks", Sql(sProject, "SELECT [sql] FROM [_Reports] WHERE [id] = '" & sReport & "'"))
        Act(s, sProject, "deletereport", "id", sReport, "name", "Desks", "type", "report")
        Assert.Equal(0L, Sql(sProject, "SELECT COUNT(*) FROM [_Reports] WHERE [id] = '" & sReport & "'"))
    End Sub

    <Fact>
    Public Sub SearchCalendarNotificationsBackupAndImageCleanup()
        Dim sProject As String = Nothing
        Dim s = SignedIn(sProject)
        ' e1 has iCal enabled and e2 does not. d1 carries one booking by e1, and there is one
        ' unread notification.
        Sql(sProject, "INSERT INTO [_Employees] ([id],[firstname],[lastname],[floor_id],[Enable My iCal]) VALUES ('e1','Ann','Lee','-1','true'), ('e2','Bob','Ray','-1','');" &
            "INSERT INTO [_Desks] ([desk_id],[deskname],[floor_id]) VALUES ('d1','Desk 1','-1');" &
            "INSERT INTO [_Bookings] ([booking_id],[desk_id],[employee_id],[StartTime],[EndTime],[BookingType],[title]) VALUES ('b1','d1','e1','2099-01-01 09:00:00','2099-01-01 17:00:00','','Visit');" &
            "INSERT INTO [_Notifications] VALUES ('n1','admin','desk_changed','Desk','You moved','employee','admin','0','2026-01-01 00:00:00')")
        Dim sFound = Act(s, sProject, "getsuggestlist", "searchtext", "Ann", "search_emps", "true", "search_desks", "false", "search_assets", "false", "search_bookings", "false",
                         "selectedstart", "2026-01-01", "selectedend", "2026-01-02")
        ' The employee search finds e1 by first name and leaves e2 out.
        Assert.Contains("Ann Lee", sFound)
        Assert.DoesNotContain("Bob", sFound)
        ' The booking search by full name gives the click handler for b1.
        Assert.Contains("QuickSearch_Booking_Clicked('b1'", Act(s, sProject, "getsuggestlist", "searchtext", "Ann Lee", "search_emps", "false", "search_desks", "false", "search_assets", "false",
                                                              "search_bookings", "true", "selectedstart", "2026-01-01", "selectedend", "2026-01-02"))
        Assert.Contains("e1.ics", Act(s, sProject, "createicalendar", "empid", "e1"))
        ' The calendar file is written at the project root. Its summary joins the employee's name,
        ' the booking title and the desk name.
        Assert.Contains("SUMMARY:Ann Lee Visit Desk 1", File.ReadAllText(Path.Combine(Site.Root, sProject, "e1.ics")))
        ' The unread count goes from 1 to 0 after marking. Clearing empties the list.
        Assert.StartsWith("{""unread"":1,", Act(s, sProject, "getnotifications"))
        Assert.Equal("ok", Act(s, sProject, "marknotificationsread"))
        Assert.StartsWith("{""unread"":0,""notifications"":[{", Act(s, sProject, "getnotifications"))
        Act(s, sProject, "clearallnotifications")
        Assert.Equal("{""unread"":0,""notifications"":[]}", Act(s, sProject, "getnotifications"))
        ' The backup is the zipped project.
        Dim r = s.Send(Ajax & "?action=downloadbackup&projectname=" & sProject)
        Assert.Equal("application/zip", r.Content.Headers.ContentType.MediaType)
        ' Zip entry names are stored as plain text, so the raw bytes contain the path of the
        ' project database.
        Assert.Contains("data/project.db", Text.Encoding.ASCII.GetString(r.Content.ReadAsByteArrayAsync().Result))
        ' Pictures of records that are gone, and plans no floor uses, are deleted.
        Dim sImages = Path.Combine(Site.Root, sProject, "images")
        ' Pictures for existing records e1 and d1, pictures for missing records e9 and d9, a plan
        ' no floor uses, and a page icon.
        For Each f In {"e1.jpg", "e9.jpg", "deskd1.png", "deskd9.png", "old-plan.png", "pageicon_x.png"}
            File.WriteAllBytes(Path.Combine(sImages, f), Convert.FromBase64String(PngBase64))
        Next
        ' Three files are deleted (e9.jpg, deskd9.png, old-plan.png). The "*.*g" pattern lists the
        ' .png and .jpg files left.
        Assert.Equal("3", Act(s, sProject, "deleteunusedimages"))
        Assert.Equal({"deskd1.png", "e1.jpg", "pageicon_x.png"}, Directory.GetFiles(sImages, "*.*g").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

End Class
