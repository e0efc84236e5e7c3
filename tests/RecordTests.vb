' The record forms (detailform.aspx), lists, layers, the add dialog and annotations, driven over
' HTTP as the browser's scripts drive them: form posts, the admin's session cookie and the CSRF token.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Each test gets its own copy of the template project in P, signed in as admin by the constructor,
''' so tests never see each other's records. Every helper that needs a session uses that admin
''' session S, except where a test signs in a second user. Form posts detailform actions, and Save
''' builds the JSON that savedetailform expects. Db reads the project database directly to check
''' what a post left behind. Tests that need desks call AddFloor first and pass its floor id to
''' AddDesks, then load, save and delete records and assert on reply text and on SQL.
''' </summary>
Public Class RecordTests

    ' A project copied from the template, signed in as admin (blank password in the template).
    Private ReadOnly P As String = Site.CopyTemplate("rec")
    ''' <summary>
    ''' The admin session, set once in the constructor; Form and the Save overload without a Site
    ''' always post through it.
    ''' </summary>
    Private ReadOnly S As Site
    ''' <summary>
    ''' A data URI; the picture test writes the bytes after its 22-character
    ''' "data:image/png;base64," prefix, while the annotation test posts the whole string as the
    ''' image field.
    ''' </summary>
    Private Const Png As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAYAAABytg0kAAAAEUlEQVR4nGP4z8DwH4QZYAwAR8oH+WdZbrcAAAAASUVORK5CYII="

    ''' <summary>
    ''' The field initializer for P runs before this body, so the project exists by the time SignIn
    ''' posts to it.
    ''' </summary>
    Public Sub New()
        S = SignIn("admin", "")
    End Sub

    ''' <summary>
    ''' Each call makes a new Site, so a second user's session stays apart from the admin's; a login
    ''' reply containing "Error" fails the test here rather than at a later post.
    ''' </summary>
    Private Function SignIn(sUser As String, sPassword As String) As Site
        Dim oSite As New Site()
        Assert.DoesNotContain("Error", oSite.SignIn(P, sUser, sPassword))
        Return oSite
    End Function

    ''' <summary>
    ''' The fields must come as name, value pairs after action and projectname; for example
    ''' Form("getempvalues", "id", "e1") posts action=getempvalues, projectname=P, id=e1.
    ''' </summary>
    Private Function Form(sAction As String, ParamArray fields() As String) As String
        Return S.Post("_engine/detailform.aspx", {"action", sAction, "projectname", P}.Concat(fields).ToArray())
    End Function

    ' savedetailform posts the form's fields as parallel arrays in URI-encoded JSON.
    Private Function Save(oSite As Site, sType As String, sMode As String, sID As String, ParamArray nv() As String) As String
        ' Three parallel lists: entry i of each describes the same field, matching the arrays
        ' savedetailform reads.
        Dim n As New List(Of String), v As New List(Of String), t As New List(Of String)
        ' Steps over name, value pairs; with an odd count the bound Length - 2 drops the last,
        ' unpaired name (5 items give i = 0 and 2 only).
        For i = 0 To nv.Length - 2 Step 2
            ' JavaScriptStringEncode escapes quotes and backslashes, and the added quotes turn
            ' each name and value into a JSON string.
            n.Add("""" & System.Web.HttpUtility.JavaScriptStringEncode(nv(i)) & """")
            v.Add("""" & System.Web.HttpUtility.JavaScriptStringEncode(nv(i + 1)) & """")
            ' Names ending in "time" (starttime, endtime) are typed "date"; everything else,
            ' including recurrence_start, goes as "text".
            t.Add(If(nv(i).EndsWith("time"), """date""", """text"""))
        Next
        ' For Save("employee", "new", "e1", "firstname", "Ann") this gives
        ' {"fieldname":["firstname"],"fieldvalue":["Ann"],"fieldtype":["text"]}.
        Dim sJson = "{""fieldname"":[" & String.Join(",", n) & "],""fieldvalue"":[" & String.Join(",", v) & "],""fieldtype"":[" & String.Join(",", t) & "]}"
        ' The JSON is escaped once more before posting; the tests treat an empty reply as success
        ' and read any error from the reply text.
        Return oSite.Post("_engine/detailform.aspx", "action", "savedetailform", "projectname", P, "formtype", sType, "mode", sMode, "recid", sID, "json", Uri.EscapeDataString(sJson))
    End Function

    Private Function Save(sType As String, sMode As String, sID As String, ParamArray nv() As String) As String
        Return Save(S, sType, sMode, sID, nv)
    End Function

    ''' <summary>
    ''' Concatenating with "" turns the query result into a string, so a missing value compares as
    ''' "" and counts compare as text such as "0".
    ''' </summary>
    Private Function Db(sSql As String) As String
        Return "" & Site.Sql(P, sSql)
    End Function

    Private Function AddFloor() As String
        ' Takes the first run of word characters after [" in the reply as the floor id; if nothing
        ' matches, Groups(1).Value is "". The name "Level 1" and the file level1.png are what
        ' later assertions look for.
        Return Regex.Match(S.Post("_engine/AjaxAction.aspx", "action", "addfloor", "projectname", P, "floorname", "Level 1", "floorfile", "level1.png"), "\[""(\w+)""").Groups(1).Value
    End Function

    ''' <summary>
    ''' Later tests rely on the ids d1 and d2 and on the names Desk One and Desk Two, both in
    ''' category Hot on the given floor.
    ''' </summary>
    Private Sub AddDesks(sFloor As String)
        Assert.Equal("", Save("desk", "new", "d1", "deskname", "Desk One", "category", "Hot", "floor_id", sFloor, "depts_can_book", "[all]"))
        Assert.Equal("", Save("desk", "new", "d2", "deskname", "Desk Two", "category", "Hot", "floor_id", sFloor, "depts_can_book", "[all]"))
    End Sub

    <Fact>
    Public Sub EmployeeFormLoadsSavesCommitsAPictureAndDeletesToTheRecycleBin()
        ' A new form renders firstname as an empty, required text input.
        Assert.Contains("fieldname=""firstname"" type=""text"" value="""" fieldrequired='true'", Form("loaddetailform", "id", "e1", "parm3", "new", "boxtype", "employee"))
        Assert.Equal("", Save("employee", "new", "e1", "firstname", "Ann", "lastname", "Lee", "username", "ann", "password", "pw1"))
        Assert.Equal("", Save("employee", "new", "e2", "firstname", "Bob", "lastname", "Ray", "username", "bob"))
        Assert.Equal("staff", Db("SELECT [SecurityGroup_id] FROM [_Employees] WHERE [id] = 'e2'"))
        ' A second employee reusing an existing username is refused.
        Assert.Contains("The username 'ann' already exists", Save("employee", "new", "e3", "firstname", "Cy", "username", "ann"))
        ' One record through the live, edit and editprofile modes and then the tab HTML, each
        ' checked by a marker in its reply.
        Assert.Contains("recname=""Ann Lee""", Form("loaddetailform", "id", "e1", "parm3", "live", "boxtype", "employee"))
        Assert.Contains("value=""Ann""", Form("loaddetailform", "id", "e1", "parm3", "edit", "boxtype", "employee"))
        Assert.Contains("fieldname=""email""", Form("loaddetailform", "id", "e1", "parm3", "editprofile", "boxtype", "employee"))
        Assert.Contains(">Ann Lee<", Form("getdetailtabhtml", "recid", "e1", "formtype", "employee"))
        ' The values reply is a JSON array of objects, each with a "value" key.
        Assert.StartsWith("[{""value"":""", Form("getempvalues", "id", "e1"))
        ' A picture is staged as <id>-new-.jpg by the upload; saving the form commits it as <id>.jpg.
        File.WriteAllBytes(Path.Combine(Site.Root, P, "images", "e1-new-.jpg"), Convert.FromBase64String(Png.Substring(22)))
        Assert.Equal("", Save("employee", "edit", "e1", "picture", "images/e1-new-.jpg", "firstname", "Ann"))
        Assert.True(File.Exists(Path.Combine(Site.Root, P, "images", "e1.jpg")))
        ' The ids carry a trailing comma, as the browser's list sends them.
        Assert.Equal("", Form("deleteemployees", "ids", "e2,"))
        Assert.Contains("Record not found.", Form("getempvalues", "id", "e2"))
        ' The recycle bin keeps the full name, first name then last name.
        Assert.Equal("Bob Ray", Db("SELECT entity_name FROM _RecycleBin WHERE entity_type = 'employee' AND entity_id = 'e2'"))
    End Sub

    <Fact>
    Public Sub StaffCanEditOnlyTheirOwnProfileFields()
        ' Created as staff with a password so the test can sign in as that employee.
        Assert.Equal("", Save("employee", "new", "e1", "firstname", "Ann", "username", "ann", "password", "pw1", "securitygroup_id", "staff"))
        Dim oStaff = SignIn("ann", "pw1")
        Assert.Equal("", Save(oStaff, "employee", "editprofile", "e1", "email", "ann@example.org", "username", "boss"))
        Assert.Equal("ann@example.org|ann", Db("SELECT email || '|' || username FROM _Employees WHERE id = 'e1'"))
        ' Editing another employee's profile is refused.
        Assert.Equal("Error: Access Denied", Save(oStaff, "employee", "editprofile", "admin", "email", "x@example.org"))
        ' The full edit mode is refused even for the user's own record.
        Assert.Equal("Error: Access Denied", Save(oStaff, "employee", "edit", "e1", "firstname", "X"))
        Assert.StartsWith("Error: Access Denied", oStaff.Post("_engine/List.aspx", "action", "addlist", "projectname", P, "listname", "Mine", "listtype", "list", "sql", "SELECT 1"))
        ' The refused list post left no row behind.
        Assert.Equal("0", Db("SELECT COUNT(*) FROM [_Reports] WHERE [name] = 'Mine'"))
    End Sub

    <Fact>
    Public Sub DeskAndAssetFormsLoadSaveAndDelete()
        Dim sFloor = AddFloor()
        AddDesks(sFloor)
        Assert.Equal("", Save("asset", "new", "a1", "name", "Laptop", "category", "IT", "floor_id", sFloor))
        ' floor_id -1 is saved for an asset that sits on no floor.
        Assert.Equal("", Save("asset", "new", "a2", "name", "Phone", "category", "IT", "floor_id", "-1"))
        Assert.Contains("recname=""Desk One""", Form("loaddetailform", "id", "d1", "parm3", "live", "boxtype", "desk"))
        Assert.Contains("value=""Desk One""", Form("loaddetailform", "id", "d1", "parm3", "edit", "boxtype", "desk"))
        Assert.Contains("recname=""Laptop""", Form("loaddetailform", "id", "a1", "parm3", "live", "boxtype", "asset"))
        Assert.Contains("value=""Laptop""", Form("loaddetailform", "id", "a1", "parm3", "edit", "boxtype", "asset"))
        ' A new form renders for an id that has no record yet.
        Assert.Contains("fieldname=""deskname""", Form("loaddetailform", "id", "d9", "parm3", "new", "boxtype", "desk"))
        Assert.Contains(">Desk One<", Form("getdetailtabhtml", "recid", "d1", "formtype", "desk"))
        Assert.Contains(">Laptop<", Form("getdetailtabhtml", "recid", "a1", "formtype", "asset"))
        ' The first value returned for a desk or asset is its floor id.
        Assert.StartsWith("[{""value"":""" & sFloor & """}", Form("getdeskvalues", "deskid", "d1"))
        Assert.StartsWith("[{""value"":""" & sFloor & """}", Form("getassetvalues", "assetid", "a1"))
        Assert.Equal("", Form("deletedesks", "ids", "d2,"))
        Assert.Equal("", Form("deleteassets", "ids", "a2,"))
        ' Both deletions land in the recycle bin under their entity types.
        Assert.Equal("desk,asset", Db("SELECT group_concat(entity_type) FROM _RecycleBin WHERE entity_id IN ('d2', 'a2')"))
        Assert.Equal("0", Db("SELECT count(*) FROM _Desks WHERE desk_id = 'd2'"))
    End Sub

    <Fact>
    Public Sub BookingsAreMadeShownRefusedOnOverlapAndDeleted()
        Dim sFloor = AddFloor()
        AddDesks(sFloor)
        ' parm4 to parm7 carry desk, start, end and floor, and the new form names the desk as
        ' floor - desk.
        Assert.Contains(">Level 1 - Desk One<", Form("loaddetailform", "id", "b1", "parm3", "new", "boxtype", "booking", "parm4", "d1", "parm5", "2030-01-07T09:00:00", "parm6", "2030-01-07T17:00:00", "parm7", sFloor))
        Assert.Equal("", Save("booking", "new", "b1", "employee_id", "admin", "desk_id", "d1", "starttime", "2030-01-07 09:00:00", "endtime", "2030-01-07 17:00:00", "bookingtype", "", "title", "Work"))
        ' 12:00-13:00 lies inside b1's 9:00-17:00 on the same desk, so the save is refused and
        ' names the holder.
        Assert.StartsWith("Error: This booking conflicts with 'Admin'", Save("booking", "new", "b2", "employee_id", "admin", "desk_id", "d1", "starttime", "2030-01-07 12:00:00", "endtime", "2030-01-07 13:00:00", "bookingtype", "", "title", "Clash"))
        ' The same hours on d2 are accepted, since overlap is refused on the same desk only.
        Assert.Equal("", Save("booking", "new", "b3", "employee_id", "admin", "desk_id", "d2", "starttime", "2030-01-07 12:00:00", "endtime", "2030-01-07 13:00:00", "bookingtype", "", "title", "Other"))
        ' A weekly series on Tuesdays meets a Monday evening to Tuesday morning booking on its last day.
        Assert.Equal("", Save("booking", "new", "b4", "employee_id", "admin", "desk_id", "d2", "starttime", "2030-01-14 18:00:00", "endtime", "2030-01-15 08:00:00", "bookingtype", ""))
        ' bookingtype "recurrence" switches to the series fields; days are two-letter codes and
        ' January 2030 starts on a Tuesday.
        Assert.Contains("Cannot save booking because it conflicts with booking: ", Save("booking", "new", "r1", "employee_id", "admin", "desk_id", "d2", "starttime", "2030-01-01 09:00:00", "endtime", "2030-01-01 10:00:00", "bookingtype", "recurrence", "recurrence", "Tu", "recurrence_type", "weekly", "recurrence_start", "2030-01-01", "recurrence_end", "2030-01-31"))
        ' The first value returned for a booking is its desk id.
        Assert.StartsWith("[{""value"":""d1""}", Form("getbookingvalues", "bookingid", "b1"))
        ' 09:00 to 17:00 is shown as 9:00 AM – 5:00 PM.
        Assert.Contains("""deskname"":""Desk One"",""timerange"":""9:00 AM – 5:00 PM""", Form("getbookingsummary", "bookingid", "b1"))
        ' The list for desk, floor and date range shows the employee's name and the booking title.
        Assert.Contains("Admin — Work", Form("getbookinglist", "parm3", "d1", "parm4", sFloor, "parm5", "2030-01-01", "parm6", "2030-01-31"))
        Assert.Contains("Level 1 - Desk One", Form("loaddetailform", "id", "b1", "parm3", "live", "boxtype", "booking"))
        Assert.Contains("fieldname=""title"" type=""text"" value=""Work""", Form("loaddetailform", "id", "b1", "parm3", "edit", "boxtype", "booking"))
        Assert.Contains(">Desk One<", Form("getdetailtabhtml", "recid", "b1", "formtype", "booking"))
        Assert.Equal("", Form("deletebookings", "ids", "b1,b3"))
        Assert.Equal("2", Db("SELECT count(*) FROM _RecycleBin WHERE entity_type = 'booking'"))
    End Sub

    <Fact>
    Public Sub RecurringSeriesLosesDaysAndRanges()
        AddDesks(AddFloor())
        ' An empty day list is refused.
        Assert.Contains("Please select at least one day", Save("booking", "new", "r0", "employee_id", "admin", "desk_id", "d2", "starttime", "2030-02-04 09:00:00", "endtime", "2030-02-04 17:00:00", "bookingtype", "recurrence", "recurrence", ""))
        ' 2030-02-04 is a Monday, so the series runs on Mondays and Wednesdays from then to the
        ' end of June.
        Assert.Equal("", Save("booking", "new", "r1", "employee_id", "admin", "desk_id", "d1", "starttime", "2030-02-04 09:00:00", "endtime", "2030-02-04 17:00:00", "bookingtype", "recurrence", "recurrence", "Mo,We", "recurrence_type", "weekly", "recurrence_start", "2030-02-04", "recurrence_end", "2030-06-30"))
        ' Removes Wednesday 6 February from the series.
        Assert.Equal("", Form("deleteoccurrence", "bookingid", "r1", "date", "2030-02-06"))
        ' The reply is the id of a new booking for Monday 11 February, stored with r1 as parent
        ' and a midnight StartTime.
        Dim sDetached = Form("detachoccurrence", "bookingid", "r1", "date", "2030-02-11")
        Assert.Equal("r1|2030-02-11 00:00:00", Db("SELECT recurrence_parent_id || '|' || StartTime FROM _Bookings WHERE booking_id = '" & sDetached & "'"))
        Assert.StartsWith("Error:", Form("detachoccurrence", "bookingid", "r1", "date", "2030-02-11"))
        Assert.Equal("1", Db("SELECT count(*) FROM _Bookings WHERE recurrence_parent_id = 'r1' AND StartTime LIKE '2030-02-11%'"))
        ' The removed Wednesdays move to a new series whose id comes back in the reply.
        Dim sSplit = Form("splitrecurrence", "bookingid", "r1", "removedays", "We")
        Assert.Equal("We", Db("SELECT recurrence FROM _Bookings WHERE booking_id = '" & sSplit & "'"))
        ' March is split off into a new series with its own recurrence start and end.
        Dim sRange = Form("splitrangefromseries", "bookingid", "r1", "startdate", "2030-03-01", "enddate", "2030-03-31")
        Assert.Equal("2030-03-01|2030-03-31", Db("SELECT recurrence_start || '|' || recurrence_end FROM _Bookings WHERE booking_id = '" & sRange & "'"))
        ' r1 keeps Mondays only, and its exceptions begin with the deleted, detached and split-off
        ' start dates: three 10-character dates and two commas make the 32 characters read.
        Assert.Equal("Mo|2030-02-06,2030-02-11,2030-03-01", Db("SELECT recurrence || '|' || substr(recurrence_exceptions, 1, 32) FROM _Bookings WHERE booking_id = 'r1'"))
        ' A date that will not parse is refused with a fixed message.
        Assert.Equal("Error: Invalid date format", Form("deleteoccurrence", "bookingid", "r1", "date", "March"))
    End Sub

    <Fact>
    Public Sub SecurityGroupBookingRuleRefusesOtherDays()
        AddDesks(AddFloor())
        Assert.Equal("", Save("employee", "new", "e1", "firstname", "Ann", "username", "ann", "securitygroup_id", "staff"))
        ' Limits group staff to Mondays; the reply is not checked, and the saves below show the
        ' rule took effect.
        S.Post("_engine/Tools_SecurityGroupDetail.aspx", "action", "savegroup", "projectname", P, "securitygroupid", "staff", "securitygroupname", "Staff",
               "permissions", "request_move,can_book,request_service", "hidepages", "folder_tools", "bookingalloweddays", "Mo")
        ' 2030-01-08 is a Tuesday, so e1's booking is refused.
        Assert.Equal("Error: Bookings are not allowed on Tuesdays. Allowed days: Mo", Save("booking", "new", "b1", "employee_id", "e1", "desk_id", "d1", "starttime", "2030-01-08 09:00:00", "endtime", "2030-01-08 10:00:00", "bookingtype", ""))
        ' 2030-01-07 is a Monday and is allowed.
        Assert.Equal("", Save("booking", "new", "b2", "employee_id", "e1", "desk_id", "d1", "starttime", "2030-01-07 09:00:00", "endtime", "2030-01-07 10:00:00", "bookingtype", ""))
        ' A booking from Monday evening to Tuesday morning also touches Tuesday.
        Assert.Equal("Error: Bookings are not allowed on Tuesdays. Allowed days: Mo", Save("booking", "new", "b3", "employee_id", "e1", "desk_id", "d2", "starttime", "2030-01-07 18:00:00", "endtime", "2030-01-08 08:00:00", "bookingtype", ""))
    End Sub

    <Fact>
    Public Sub MovesAreRequestedApprovedDeniedAndDeleted()
        AddDesks(AddFloor())
        ' The new move form carries the RequestMoveSubmit call.
        Assert.Contains("RequestMoveSubmit", Form("loaddetailform", "id", "m1", "parm3", "new", "boxtype", "move"))
        Assert.Equal("", Save("move", "new", "m1", "employee_id", "admin", "desk_id", "d1"))
        Assert.Equal("", Save("move", "new", "m2", "employee_id", "admin", "desk_id", "d2"))
        ' The live form offers approval for m1.
        Assert.Contains("ApproveMove('m1')", Form("loaddetailform", "id", "m1", "parm3", "live", "boxtype", "move"))
        Assert.Contains("Move Request", Form("loaddetailform", "id", "m1", "parm3", "edit", "boxtype", "move"))
        Assert.Equal("", Form("approvemove", "moveid", "m1"))
        Assert.Equal("d1", Db("SELECT desk_id FROM _Employees WHERE id = 'admin'"))
        ' A completed move cannot be approved again.
        Assert.Equal("Error: This move has already been completed.", Form("approvemove", "moveid", "m1"))
        Assert.Equal("", Form("denymove", "moveid", "m2"))
        ' Ordered by move id: m1 approved to complete, m2 denied.
        Assert.Equal("complete,denied", Db("SELECT group_concat(status) FROM (SELECT status FROM _Moves ORDER BY move_id)"))
        Assert.Equal("", Form("deletemoves", "ids", "m2,"))
        Assert.Equal("move", Db("SELECT entity_type FROM _RecycleBin WHERE entity_id = 'm2'"))
    End Sub

    <Fact>
    Public Sub ServiceRequestsAreSavedListedAndDeleted()
        AddDesks(AddFloor())
        Assert.Contains("fieldname=""requestrec""", Form("loaddetailform", "id", "q1", "parm3", "new", "boxtype", "request"))
        Assert.Equal("", Save("request", "new", "q1", "requestrec", "desk_d1", "employee_id", "admin", "assignedto", "admin", "description", "Broken chair", "status", "Pending"))
        Assert.Equal("", Save("request", "new", "q2", "requestrec", "desk_d2", "employee_id", "admin", "description", "Dim lamp", "status", "Pending"))
        Assert.Contains("Broken chair", Form("loaddetailform", "id", "q1", "parm3", "live", "boxtype", "request"))
        Assert.Contains("Broken chair", Form("loaddetailform", "id", "q1", "parm3", "edit", "boxtype", "request"))
        ' A desk's live form loads that desk's pending requests.
        Assert.Contains("LoadDetailRequestList('desk', 'Pending', 'd1'", Form("loaddetailform", "id", "d1", "parm3", "live", "boxtype", "desk"))
        Assert.Contains("{""value"":""d1""},{""value"":""desk""}", Form("getrequestvalues", "requestid", "q1"))
        ' The request list links each request by its description.
        Assert.Contains(">Broken chair</a>", Form("getdetailrequestlist", "formtype", "desk", "recid", "d1", "status", "Pending"))
        Assert.Equal("", Form("deleterequests", "ids", "q2,"))
        Assert.Equal("Dim lamp", Db("SELECT entity_name FROM _RecycleBin WHERE entity_id = 'q2'"))
    End Sub

    <Fact>
    Public Sub PickersListEmployeesDesksAndRecords()
        Dim sFloor = AddFloor()
        AddDesks(sFloor)
        Assert.Equal("", Save("booking", "new", "b1", "employee_id", "admin", "desk_id", "d1", "starttime", "2030-01-07 09:00:00", "endtime", "2030-01-07 17:00:00", "bookingtype", ""))
        ' The JSON pickers below read their action and options from the query string, so this
        ' prefix is posted with no form fields.
        Dim sQ = "_engine/detailform.aspx?projectname=" & P & "&action="
        Assert.Contains("EnablePopupEmpList('booking', 'b2')", Form("buildpopupemplist", "parm1", "booking", "parm2", "b2"))
        ' Each employee comes as an id, display name pair; here the name ends with a space.
        Assert.Contains("[""admin"",""Admin ""]", S.Post(sQ & "getpopupemplistjson&formtype=booking"))
        ' The asset employee list starts with a blank choice shown as &nbsp;.
        Assert.StartsWith("{""data"": [["""",""&nbsp;""]", S.Post(sQ & "getassetemplistjson&formtype=asset"))
        Assert.Contains("EnablePopupDeskList('booking','b2')", Form("buildpopupdesklist", "parm1", "booking", "parm2", "b2", "parm3", "desk_id"))
        ' Desk One is booked in that time, so only Desk Two is offered.
        Assert.Equal("{""data"": [[""d2"",""Desk Two""]]}", S.Post(sQ & "getpopupdesklistjson&formtype=booking&floorid=" & sFloor & "&starttime=2030-01-07T10:00:00&endtime=2030-01-07T11:00:00"))
        ' The popup builders return the script call naming form type and record id.
        Assert.Contains("EnablePopupRequestForList('request','q1')", Form("buildpopuprequestforlist", "parm1", "request", "parm2", "q1"))
        ' The request-for list gives both desks and then a blank id labelled -none- as the last
        ' choice.
        Assert.Equal("{""data"": [[""d1"",""Desk One""],[""d2"",""Desk Two""],["""",""-none-""]]}", S.Post(sQ & "getpopuprequestforlistjson&rectype=desk"))
    End Sub

    <Fact>
    Public Sub ListsShowTheirHeaderAndRows()
        AddDesks(AddFloor())
        ' addlist replies with the new list's numeric id, checked on the next line.
        Dim sList = S.Post("_engine/List.aspx", "action", "addlist", "projectname", P, "listname", "All Desks", "listtype", "list_desks", "sql", "SELECT deskname AS [Desk] FROM _Desks")
        Assert.Matches("^\d+$", sList)
        ' The list page shows the list name and one header cell per SQL column alias.
        Dim sHead = S.Post("_engine/List.aspx", "action", "list", "projectname", P, "id", sList)
        Assert.Contains(">All Desks</div>", sHead)
        Assert.Contains("<th>Desk</th>", sHead)
        ' Each body row starts with the record id, followed by a link span for the column.
        Dim sBody = S.Post("_engine/List.aspx?action=getlistbody&projectname=" & P & "&listid=" & sList)
        Assert.StartsWith("{""data"": [[""d1"",""<span class='ListTextLink'", sBody)
        Assert.Contains(">Desk Two</span>", sBody)
        ' Every employee booked in the chosen days gets the booking icon.
        Assert.Equal("", Save("employee", "new", "e1", "firstname", "Ann"))
        Assert.Equal("", Save("booking", "new", "b1", "employee_id", "admin", "desk_id", "d1", "starttime", "2030-01-07 09:00:00", "endtime", "2030-01-07 17:00:00", "bookingtype", ""))
        Assert.Equal("", Save("booking", "new", "b2", "employee_id", "e1", "desk_id", "d2", "starttime", "2030-01-07 09:00:00", "endtime", "2030-01-07 17:00:00", "bookingtype", ""))
        Dim sPeople = S.Post("_engine/List.aspx", "action", "addlist", "projectname", P, "listname", "People", "listtype", "list", "sql", "SELECT firstname AS [First] FROM _Employees")
        ' selstart and selend choose the days whose bookings mark a row.
        sBody = S.Post("_engine/List.aspx?action=getlistbody&projectname=" & P & "&listid=" & sPeople & "&selstart=2030-01-07&selend=2030-01-07")
        ' Admin and Ann each hold a booking on 7 January, giving two icons.
        Assert.Equal(2, Regex.Matches(sBody, "calendaricon").Count)
    End Sub

    <Fact>
    Public Sub LayersAreSavedShownAndDeleted()
        Dim sFloor = AddFloor()
        ' parm1 -1 with parm2 new opens the empty layer form with its opacity slider.
        Assert.Contains("id=""rngOpacity"" type=""range""", S.Post("_engine/layer.aspx", "action", "showlayerform", "projectname", P, "parm1", "-1", "parm2", "new"))
        Assert.Equal("", S.Post("_engine/layer.aspx", "action", "savelayer", "projectname", P, "mode", "new", "layername", "Hot", "layertype", "desk", "layersql", "SELECT desk_id FROM _Desks", "layerorder", "1", "applied", "true"))
        ' An annotation layer scoped to one floor, not applied, with opacity 0.5.
        Assert.Equal("", S.Post("_engine/layer.aspx", "action", "savelayer", "projectname", P, "mode", "new", "layername", "Notes", "layertype", "annotation", "layerorder", "2", "applied", "false", "opacity", "0.5", "layerscope", "floor", "currentfloorid", sFloor))
        ' A non-numeric layer order is refused with this exact message.
        Assert.Equal("Layer order must be a number", S.Post("_engine/layer.aspx", "action", "savelayer", "projectname", P, "mode", "new", "layername", "Bad", "layertype", "desk", "layersql", "x", "layerorder", "one", "applied", "true"))
        Dim sNotes = Db("SELECT layer_id FROM _Layers WHERE layername = 'Notes'")
        Dim sEdit = S.Post("_engine/layer.aspx", "action", "showlayerform", "projectname", P, "parm1", sNotes, "parm2", "edit")
        ' Opacity 0.5 is shown as 50 on the 0-100 slider.
        Assert.Contains("type=""range"" max=""100"" value=""50""", sEdit)
        ' The saved floor scope comes back as the checked radio.
        Assert.Contains("id=""radScopeFloor"" type=""radio"" name=""layerscope"" checked=""checked""", sEdit)
        Dim sVisible = S.Post("_engine/layer.aspx", "action", "showvisiblelayerslist", "projectname", P, "parm1", "hot", "parm2", sFloor)
        ' Hot was saved as applied, so it is listed checked.
        Assert.Matches("checked  layerid=""\d+"" layername=""Hot""", sVisible)
        ' The annotation layer offers its annotation window by layer id.
        Assert.Contains("LoadAnnotationWindow('" & sNotes & "')", sVisible)
        Dim sHot = Db("SELECT layer_id FROM _Layers WHERE layername = 'Hot'")
        S.Post("_engine/layer.aspx", "action", "deletelayer", "projectname", P, "layerid", sHot, "layername", "Hot", "layertype", "desk")
        Assert.Equal("layer", Db("SELECT entity_type FROM _RecycleBin WHERE entity_id = '" & sHot & "'"))
    End Sub

    <Fact>
    Public Sub AddDialogAndAnnotations()
        Dim sFloor = AddFloor()
        ' The add dialog offers tables, list types and floors as options.
        Dim sAdd = S.Post("_engine/add.aspx", "projectname", P)
        Assert.Contains("<option value=""_Employees"">_Employees</option>", sAdd)
        Assert.Contains("<option value=""list_requests"">Service Requests</option>", sAdd)
        Assert.Contains("<option value=""" & sFloor & """>Level 1</option>", sAdd)
        ' The window reply passes layer, floor, 800, 600 and the floor's image path to
        ' LoadAnnotationImage.
        Assert.Contains("LoadAnnotationImage('L1','" & sFloor & "','800','600','images/level1.png')", S.Post("_engine/Annotation.aspx", "action", "loadannotationwindow", "projectname", P, "layerid", "L1", "floorid", sFloor))
        ' Saving writes the image and the snapshot JSON as layer_<layer>_<floor> files, which the
        ' next two lines check.
        Assert.Equal("", S.Post("_engine/Annotation.aspx", "action", "saveannotationimage", "projectname", P, "layerid", "L1", "floorid", sFloor, "image", Png, "snapshotjson", "{""objects"":[]}"))
        Assert.True(File.Exists(Path.Combine(Site.Root, P, "images", "layer_L1_" & sFloor & ".png")))
        Assert.Equal("{""objects"":[]}", File.ReadAllText(Path.Combine(Site.Root, P, "images", "layer_L1_" & sFloor & ".json")))
    End Sub

End Class
