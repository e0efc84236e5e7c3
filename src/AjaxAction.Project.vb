Imports System.IO
Imports System.Web.Script.Serialization

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Called by the project page's ProjectStartup() once the project is open. Replies with JSON:
    ''' profile (the login link or the signed-in profile, restored from the token cookie),
    ''' showlogin (a restricted project seen by the public), hasherror (ValidateURLHash of the URL
    ''' hash in hashpagetype/hashpageid), startfloorid and startfloorurl (the first floor or map the
    ''' user's group may see, or the hash's floor).
    ''' </summary>
    Sub ProjectStartup()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sHashPageType As String = "" & Request.Form("hashpagetype")
        Dim sHashPageID As String = "" & Request.Form("hashpageid")
        Dim cn As Object = Nothing
        Dim result As New Dictionary(Of String, Object)

        ' A lost session is rebuilt here; the reply below does not depend on the result.
        If Not _Misc.SessionOK(sRoot, sProjectName, Page) AndAlso Session(sProjectName & "_Settings") Is Nothing Then Exit Sub

        _Misc.opendb(cn, sRoot, sProjectName)
        result("profile") = GetLoginProfileHTML(sRoot, sProjectName, cn)
        _Misc.GetUserPermissions(sProjectName, cn, Session)

        Dim sGroupID As String = "" & Session(sProjectName & "_securitygroupid")
        result("showlogin") = (LCase("" & Session(sProjectName & "_Settings").restricted) = "true" AndAlso LCase("" & Session(sProjectName & "_username")) = "public")
        result("hasherror") = ValidateURLHash(sRoot, sProjectName, sHashPageType, sHashPageID, cn, sGroupID)

        Dim sStartFloorID As String = ""
        If Not result("showlogin") Then
            sStartFloorID = _Contents.GetStartFloorID(cn, If(LCase(sHashPageType) = "floor" AndAlso result("hasherror") = "", sHashPageID, ""), sGroupID)
        End If
        result("startfloorid") = sStartFloorID
        result("startfloorurl") = If(sStartFloorID = "", "", "" & _Employee.GetStartupFloorURL(cn, sStartFloorID))
        cn.Close()

        Response.Clear()
        Response.ContentType = "application/json"
        Response.Write(New JavaScriptSerializer().Serialize(result))
        Response.End()
    End Sub

    ''' <summary>
    ''' The values the project page's menu shows: the custom header and browser title kept in
    ''' _Properties, and whether this user may change them (edit_side_menu).
    ''' </summary>
    Sub GetProjectMenuValues()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing
        Dim result As New Dictionary(Of String, Object)

        If Not _Misc.SessionOK(sRoot, sProjectName, Page) Then Exit Sub

        result("customheader") = ""
        result("browsertitle") = ""
        _Misc.opendb(cn, sRoot, sProjectName)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [property], [value] FROM [_Properties] WHERE LOWER([property]) IN ('customheader', 'browsertitle')"
        Dim rs = cmd.ExecuteReader
        Do While rs.Read
            result(LCase("" & rs("property"))) = "" & rs("value")
        Loop
        rs.Close()
        cmd.Dispose()
        cn.Close()
        result("canedit") = Session(sProjectName & "_Permissions").Edit_Side_Menu

        Response.Clear()
        Response.ContentType = "application/json"
        Response.Write(New JavaScriptSerializer().Serialize(result))
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves the project properties shown in the menu (customheader, URL-encoded HTML, and
    ''' browsertitle) the way the settings page stores them. An empty reply means saved.
    ''' </summary>
    Sub SaveProjectProperties()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing

        If Not RequirePermission(sProjectName, "edit_side_menu") Then Exit Sub
        If _Misc.GetLockMsg(sRoot, sProjectName) <> "" Then Exit Sub

        Dim values As New Dictionary(Of String, String) From {
            {"customheader", HttpUtility.UrlDecode(Request.Unvalidated.Form("customheader") & "")},
            {"browsertitle", Request.Form("browsertitle") & ""}}

        _Misc.opendb(cn, sRoot, sProjectName)
        For Each kv In values
            SyncScheduler.SaveProperty(cn, kv.Key, Trim(kv.Value))
        Next
        _Misc.RecordAction(sProjectName, cn, "Edit Project Settings", "Edited Project Properties", Request, Session)
        cn.Close()

        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

    ''' <summary>The employee id of a username (URL hash "username"), or "".</summary>
    Sub GetIDFromUsername()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing

        If Not _Misc.SessionOK(sRoot, sProjectName, Page) Then Exit Sub

        _Misc.opendb(cn, sRoot, sProjectName)
        Dim sID As String = "" & _Employee.GetEmpIDFromUsername(Request.Form("username") & "", cn)
        cn.Close()

        Response.Clear()
        Response.Write(sID)
        Response.End()
    End Sub

    ''' <summary>The desk id of a desk name (URL hash "deskname"), or "".</summary>
    Sub GetIDFromDeskname()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing

        If Not _Misc.SessionOK(sRoot, sProjectName, Page) Then Exit Sub

        _Misc.opendb(cn, sRoot, sProjectName)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [desk_id] FROM [_Desks] WHERE [deskname] = @deskname"
        cmd.Parameters.AddWithValue("@deskname", Request.Form("deskname") & "")
        Dim sID As String = "" & cmd.ExecuteScalar
        cmd.Dispose()
        cn.Close()

        Response.Clear()
        Response.Write(sID)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes the pictures in the project's images folder that nothing uses any more: floor plans
    ''' no floor points to, and employee, desk and asset pictures whose record is gone. Page icons,
    ''' layer images, floor exports (ObbeLia_*), staged uploads (-new-), recycled files and the
    ''' stamps folder are kept. Replies with the number of files deleted.
    ''' </summary>
    Sub DeleteUnusedImages()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim iDeleted As Integer = 0

        If Not RequireManagePermission(sProjectName) Then Exit Sub
        If _Misc.GetLockMsg(sRoot, sProjectName) <> "" Then Exit Sub

        _Misc.opendb(cn, sRoot, sProjectName)
        For Each sSQL In {"SELECT [floorurl] FROM [_Floors]", "SELECT [id] || '.jpg' FROM [_Employees]",
                          "SELECT 'desk' || [desk_id] || '.png' FROM [_Desks]", "SELECT 'asset' || [asset_id] || '.png' FROM [_Assets]"}
            If Not TypeOf cn Is System.Data.SQLite.SQLiteConnection Then sSQL = sSQL.Replace("||", "+")
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            Dim rs = cmd.ExecuteReader
            Do While rs.Read
                used.Add(Path.GetFileName(("" & rs(0)).Replace("\", "/")))
            Loop
            rs.Close()
            cmd.Dispose()
        Next

        Dim sImages As String = sRoot & sProjectName & "\images\"
        If Directory.Exists(sImages) Then
            For Each sFile In Directory.GetFiles(sImages)
                Dim sName As String = Path.GetFileName(sFile)
                Dim sLower As String = LCase(sName)
                If {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".svg"}.Contains(Path.GetExtension(sLower)) AndAlso Not used.Contains(sName) AndAlso
                        Not sLower.StartsWith("pageicon_") AndAlso Not sLower.StartsWith("layer_") AndAlso Not sLower.StartsWith("obbelia_") AndAlso Not sLower.Contains("-new-") Then
                    File.Delete(sFile)
                    iDeleted += 1
                End If
            Next
        End If
        If iDeleted > 0 Then _Misc.RecordAction(sProjectName, cn, "Delete Unused Images", "Deleted " & iDeleted & " unused image(s)", Request, Session)
        cn.Close()

        Response.Clear()
        Response.Write(CStr(iDeleted))
        Response.End()
    End Sub

    ''' <summary>
    ''' The markers of one map, each a dictionary with the keys SaveMapMarkers reads back (recid,
    ''' markertype, lat, lng, status, firstname, lastname, empdeskid) and the picture. Records
    ''' without numeric coordinates cannot be placed and are left out.
    ''' </summary>
    Sub GetMapMarkers_Employees(items As List(Of Object), sMapID As String, cn As Object, sNoCache As String, sProjectName As String, sRoot As String)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM [_Employees] WHERE [floor_id] = @mapid"
        cmd.Parameters.AddWithValue("@mapid", sMapID)
        Dim rs = cmd.ExecuteReader
        Do While rs.Read
            Dim item = NewMapMarker("employee", "" & rs("id"), "" & rs("latitude"), "" & rs("longitude"), "" & rs("firstname"))
            If item Is Nothing Then Continue Do
            item("lastname") = "" & rs("lastname")
            item("empdeskid") = "" & rs("desk_id")
            item("picture") = MapMarkerPicture(sRoot, sProjectName, rs("id") & ".jpg", sNoCache)
            items.Add(item)
        Loop
        rs.Close()
        cmd.Dispose()
    End Sub

    Sub GetMapMarkers_Desks(items As List(Of Object), sMapID As String, cn As Object, sNoCache As String, sProjectName As String, sRoot As String)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM [_Desks] WHERE [floor_id] = @mapid"
        cmd.Parameters.AddWithValue("@mapid", sMapID)
        Dim rs = cmd.ExecuteReader
        Do While rs.Read
            Dim item = NewMapMarker("desk", "" & rs("desk_id"), "" & rs("latitude"), "" & rs("longitude"), "" & rs("deskname"))
            If item Is Nothing Then Continue Do
            item("picture") = MapMarkerPicture(sRoot, sProjectName, "desk" & rs("desk_id") & ".png", sNoCache)
            items.Add(item)
        Loop
        rs.Close()
        cmd.Dispose()
    End Sub

    Sub GetMapMarkers_Assets(items As List(Of Object), sMapID As String, cn As Object, sNoCache As String, sProjectName As String, sRoot As String)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM [_Assets] WHERE [floor_id] = @mapid"
        cmd.Parameters.AddWithValue("@mapid", sMapID)
        Dim rs = cmd.ExecuteReader
        Do While rs.Read
            Dim item = NewMapMarker("asset", "" & rs("asset_id"), "" & rs("latitude"), "" & rs("longitude"), "" & rs("name"))
            If item Is Nothing Then Continue Do
            item("category") = "" & rs("category")
            item("picture") = MapMarkerPicture(sRoot, sProjectName, "asset" & rs("asset_id") & ".png", sNoCache)
            items.Add(item)
        Loop
        rs.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Bookings of the map's desks in the posted starttime/endtime window (today when either is
    ''' not a date, as on a floor), placed at their desk.
    ''' </summary>
    Sub GetMapMarkers_Bookings(items As List(Of Object), sMapID As String, cn As Object, sNoCache As String, sProjectName As String, sRoot As String)
        Dim dStart, dEnd As Date
        If Not IsDate(Request.Form("starttime")) Or Not IsDate(Request.Form("endtime")) Then
            dStart = Date.Now.Date
            dEnd = Date.Now.Date.AddHours(23).AddMinutes(59)
        Else
            dStart = Request.Form("starttime")
            dEnd = Request.Form("endtime")
        End If
        Dim sBookingID As New List(Of String), sDeskID As New List(Of String), sFirst As New List(Of String), sLast As New List(Of String)
        Dim sTitle As New List(Of String), sEmpID As New List(Of String)
        GetBookedDesks(cn, sMapID, dStart, dEnd, sBookingID, sDeskID, sFirst, sLast, sTitle, sEmpID)
        GetBookedRecurDesks(cn, sMapID, dStart, dEnd, sBookingID, sDeskID, sFirst, sLast, sTitle, sEmpID)
        If sBookingID.Count = 0 Then Exit Sub

        Dim deskLatLng As New Dictionary(Of String, String())
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [desk_id], [latitude], [longitude] FROM [_Desks] WHERE [floor_id] = @mapid"
        cmd.Parameters.AddWithValue("@mapid", sMapID)
        Dim rs = cmd.ExecuteReader
        Do While rs.Read
            deskLatLng("" & rs("desk_id")) = {"" & rs("latitude"), "" & rs("longitude")}
        Loop
        rs.Close()
        cmd.Dispose()

        For i = 0 To sBookingID.Count - 1
            If Not deskLatLng.ContainsKey(sDeskID(i)) Then Continue For
            Dim item = NewMapMarker("booking", sBookingID(i), deskLatLng(sDeskID(i))(0), deskLatLng(sDeskID(i))(1), sFirst(i))
            If item Is Nothing Then Continue For
            item("lastname") = sLast(i)
            item("title") = sTitle(i)
            item("deskid") = sDeskID(i)
            item("empid") = sEmpID(i)
            item("picture") = MapMarkerPicture(sRoot, sProjectName, sEmpID(i) & ".jpg", sNoCache)
            items.Add(item)
        Next
    End Sub

    Private Function NewMapMarker(sType As String, sRecID As String, sLat As String, sLng As String, sName As String) As Dictionary(Of String, Object)
        If Not IsNumeric(sLat) OrElse Not IsNumeric(sLng) Then Return Nothing
        Return New Dictionary(Of String, Object) From {{"recid", sRecID}, {"markertype", sType}, {"lat", CDbl(sLat)}, {"lng", CDbl(sLng)},
            {"status", ""}, {"firstname", sName}, {"lastname", ""}, {"empdeskid", ""}}
    End Function

    Private Function MapMarkerPicture(sRoot As String, sProjectName As String, sFile As String, sNoCache As String) As String
        If File.Exists(sRoot & sProjectName & "\images\" & sFile) Then Return "images/" & sFile & "?noCache=" & sNoCache
        Return ""
    End Function

End Class
