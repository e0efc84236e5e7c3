Imports System.IO
Imports System.Web

Public Class PageProperties
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles every request to this page: it reads the action and project name and sends the
    ''' request to the show, save or icon-delete routine. Each value is read from the posted form
    ''' first and from the query string only when the form value is empty, so a POST overrides a URL
    ''' parameter of the same name.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sAction As String
        Dim sProjectName As String

        ' The action is lower-cased here, so "SavePageProperties" and "savepageproperties" pick
        ' the same branch below.
        sAction = LCase(Request.Form("action"))
        If sAction = "" Then sAction = LCase(Request.QueryString("action"))

        sProjectName = Request.Form("projectname")
        If sProjectName = "" Then sProjectName = Request.QueryString("projectname")

        ' If either value is missing, the no-view message is written and nothing else runs. An
        ' action that matches no case below also falls through and does nothing.
        If sProjectName = "" Or sAction = "" Then
            ShowNoViewMsg(Response)
            Exit Sub
        End If

        Select Case sAction
            Case "showpageproperties" : ShowPageProperties()
            Case "savepageproperties" : SavePageProperties()
            Case "deletepageicon" : DeletePageIcon()
        End Select

    End Sub


    ''' <summary>
    ''' Fills the shared property controls from the posted values, builds the icon dropdown, then
    ''' lets one type-specific routine show its rows and load its values from the database. That
    ''' routine runs after the shared fields are set, so it may overwrite them, as the floor and
    ''' list routines do.
    ''' </summary>
    Public Sub ShowPageProperties()

        Dim sProjectName As String
        Dim sPageID As String
        Dim sType As String
        Dim sPageName As String
        Dim sPageIcon As String

        Dim sRootPath As String
        Dim cn As Object

        sRootPath = GetRoot_FromEngine(Request)
        ' Only the posted form is read here, so the project name and page fields must arrive by
        ' POST even though Page_Load also accepts the query string.
        sProjectName = Request.Form("projectname")

        sPageID = Request.Form("pageid")
        sType = Request.Form("type")
        sPageName = Request.Form("pagename")
        sPageIcon = Request.Form("pageicon")

        'open the db
        opendb(cn, sRootPath, sProjectName)

        txtProp_PageName.Value = sPageName
        tdProp_PageID.InnerHtml = sPageID
        tdProp_PageType.InnerHtml = sType

        'get list of page icons, including built-in icons, and uploaded icons to the project
        GetPageIconList(sPageIcon)

        ' The type is compared in lower case. An unlisted type leaves only the shared name, ID,
        ' type and icon fields on the form.
        Select Case LCase(sType)
            Case "floor" : ShowProperties_Floor(sPageID, cn, sRootPath)
            Case "branch" : ShowProperties_Branch(sPageID)
            Case "map" : ShowProperties_Map(sPageID, cn)
            Case "report" : ShowProperties_Report(sPageID, cn)
            Case "list" : ShowProperties_List(sPageID, cn)
            Case "tool" : ShowProperties_Tool()
        End Select

        cn.Close()

    End Sub

    ''' <summary>
    ''' Shows the floor rows and loads the name, URL, panel theme, upload handler and scale for one
    ''' floor from [_Floors]. The database name replaces the posted name set earlier.
    ''' </summary>
    Public Sub ShowProperties_Floor(sPageID As String, cn As Object, sRootPath As String)

        'this proc will populate the Floor Page Properties Modal with, well, Floor properties

        Dim sFloorScale As String = 1
        Dim r As Object
        Dim cmd As Object
        Dim sql As String

        ' The rows below are shown by clearing their display style, so they must start out hidden
        ' in the page markup.
        spanMenuPropertiesHeader.InnerHtml = "Floor Properties"

        'set viewability
        trProp_FloorScale.Style("display") = ""
        trProp_FloorURL.Style("display") = ""
        trProp_FloorPanelTheme.Style("display") = ""

        sql = "Select * from [_Floors] where [floor_id] = @pageid"
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        r = cmd.ExecuteReader

        ' When no row matches the ID, the fields keep their earlier values and the scale stays at
        ' its default of 1.
        If r.Read = True Then
            txtProp_PageName.Value = "" & r.Item("floorname")
            txtProp_FloorURL.Value = "" & r.Item("floorurl")

            ' The original method for adding themes was to simply add the css style file to the project's css folder
            ' that didn't work, so a new method was created where a list of the themes stored in [_engine/Themes] is accessible to all projects
            tdProp_FloorPanelTheme.InnerHtml = GetPanelThemeList(cn, "" & r.Item("PanelTheme"), sRootPath)

            ' The page ID is JavaScript-string-encoded because it is placed inside single quotes
            ' in an inline onclick handler.
            divProp_UploadFloor.Attributes("onclick") = "UploadFile('replacefloor','" & HttpUtility.JavaScriptStringEncode(sPageID) & "')"

            ' A NULL scale keeps the default "1". Without this check, assigning DBNull to a String
            ' would throw.
            If Not IsDBNull(r.item("floorscale")) Then
                sFloorScale = r.item("floorscale")
            End If
        End If

        r.Close()
        cmd.Dispose()

        ' The stored scale is formatted with the server culture's decimal separator, but an HTML
        ' range input value needs ".". For example, under a "," culture "1,5" becomes "1.5".
        ' SavePageProperties_floor applies the reverse replacement before CDbl.
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
            sFloorScale = sFloorScale.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
        End If

        rngProp_FloorScale.Attributes("type") = "range"
        rngProp_FloorScale.Value = sFloorScale
        divrangevalue.InnerHtml = sFloorScale

    End Sub

    ''' <summary>
    ''' Builds the HTML select of panel themes from the CSS files in the engine's themes folder and
    ''' marks the floor's current theme as selected. sRootPath is joined without a separator, so it
    ''' must already end with a backslash.
    ''' </summary>
    Public Function GetPanelThemeList(cn As Object, sPanelTheme As String, sRootPath As String) As String

        Dim fi As FileInfo
        Dim di As DirectoryInfo
        Dim s As String
        Dim fname As String

        s = ""

        ' The onchange handler reports the change under the key "paneltheme", which is the same
        ' form field name SavePageProperties_floor reads.
        s = s & "<select id=""lstFloorPanelTheme"" class=""nodrag"" onchange=""PagePropertyChange('paneltheme')"">"

        'blank
        s = s & "<option></option>"

        di = New IO.DirectoryInfo(sRootPath & "_engine\themes\")
        For Each fi In di.GetFiles("*.css")

            ' The file name is lower-cased before matching, so the prefix test and the displayed
            ' names are case-insensitive. For example, "PanelTheme_Dark.css" gives
            ' "paneltheme_dark".
            fname = LCase(Path.GetFileNameWithoutExtension(fi.Name))

            If Left(fname, 11) = "paneltheme_" Then

                ' Mid from position 12 drops the 11-character "paneltheme_" prefix, so
                ' "paneltheme_dark" is listed as "dark". CSS files without the prefix are skipped.
                fname = Mid(fname, 12)

                If LCase(sPanelTheme) = LCase(fname) Then
                    s = s & "<option selected>" & fname & "</option>"
                Else
                    s = s & "<option>" & fname & "</option>"
                End If

            End If

        Next

        s = s & "</select>"
        Return s

    End Function

    ''' <summary>
    ''' Branch pages only get a header. sPageID is accepted to match the other Show routines but is
    ''' not read.
    ''' </summary>
    Public Sub ShowProperties_Branch(sPageID As String)

        spanMenuPropertiesHeader.InnerHtml = "Branch Properties"

    End Sub

    ''' <summary>
    ''' Shows the map rows and loads the map type, zoom and centre for one page. Map pages share the
    ''' [_Floors] table and floor_id key with floors.
    ''' </summary>
    Public Sub ShowProperties_Map(sPageID As String, cn As Object)

        'set viewability
        spanMenuPropertiesHeader.InnerHtml = "Map Properties"
        trProp_MapType.Style("display") = ""
        trProp_MapZoom.Style("display") = ""
        trProp_MapLatLng.Style("display") = ""

        'fill values
        Dim r As Object
        Dim sql As String
        Dim cmd As Object

        Dim sType As String

        sql = "Select * from [_Floors] where [floor_id] = @pageid"
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        r = cmd.ExecuteReader

        If r.Read = True Then

            sType = LCase("" & r.Item("MapType"))
            ' Only the four listed values are written to the select. Any other stored value,
            ' including empty, leaves the list at its default choice.
            If sType = "roadmap" Or sType = "satellite" Or sType = "hybrid" Or sType = "terrain" Then lstProp_MapType.Value = sType

            txtProp_MapZoom.Value = "" & r.Item("MapZoom")
            txtProp_MapLatLng.Value = "" & r.Item("MapLatLng")

        End If

        r.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Shows the SQL and styles rows for a report page and loads both from [_Reports] by ID.
    ''' </summary>
    Public Sub ShowProperties_Report(sPageID As String, cn As Object)

        'show properties for a report

        'set viewability
        Me.spanMenuPropertiesHeader.InnerHtml = "Report Properties"
        Me.trProp_ReportSQL.Style("display") = ""
        trProp_ReportStyles.Style("display") = ""

        'fill values
        Dim r As Object
        Dim sql As String
        Dim cmd As Object

        sql = "Select * from [_Reports] where [id] = @pageid"
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        r = cmd.ExecuteReader

        If r.Read = True Then

            txtProp_ReportSQL.Value = "" & r.Item("sql")
            txtProp_ReportStyles.Value = "" & r.Item("styles")

        End If

        r.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the SQL row for a list page and loads its query. Lists share [_Reports] with reports
    ''' but do not show the styles row.
    ''' </summary>
    Public Sub ShowProperties_List(sPageID As String, cn As Object)

        'show properties for a list

        'set viewability
        Me.spanMenuPropertiesHeader.InnerHtml = "List Properties"
        Me.trProp_ReportSQL.Style("display") = ""

        'fill values
        Dim r As Object
        Dim sql As String
        Dim cmd As Object

        sql = "Select * from [_Reports] where [id] = @pageid"
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        r = cmd.ExecuteReader

        If r.Read = True Then
            txtProp_ReportSQL.Value = "" & r.Item("sql")
            ' The stored type replaces the posted type shown earlier, so the dialog shows the
            ' list's own type value.
            tdProp_PageType.InnerHtml = "" & r.Item("type")
        End If

        r.Close()
        cmd.Dispose()

    End Sub


    ''' <summary>
    ''' Tool pages are read-only in this dialog: the icon row and save button are hidden and the
    ''' name box is disabled, so the user cannot edit or submit them.
    ''' </summary>
    Public Sub ShowProperties_Tool()

        Me.trProp_PageIcon.Style("display") = "none"
        Me.txtProp_PageName.Attributes("disabled") = "disabled"
        Me.btnSavePageProperties.Style("display") = "none"
    End Sub
    ''' <summary>
    ''' Builds the icon dropdown into tdProp_PageIcon. The button shows the current icon, and the
    ''' list holds a blank "no icon" entry, then the project's pageicon_ files, then the engine's.
    ''' This routine gets the root and project name itself instead of receiving them from
    ''' ShowPageProperties.
    ''' </summary>
    Public Sub GetPageIconList(sPageIcon As String)

        Dim s As String
        Dim sRootPath As String
        Dim sProjectName As String
        Dim sPath As String
        Dim sName As String
        Dim sFile As IO.FileInfo
        Dim s1 As String

        sRootPath = GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")

        s1 = sPageIcon
        ' The longer engine prefix must be removed first because it contains "images/pageicon_".
        ' In the other order, "../_engine/images/pageicon_home.png" would leave
        ' "../_engine/home.png" rather than "home.png". Both replacements ignore case.
        s1 = Replace(s1, "../_engine/images/pageicon_", "", , , CompareMethod.Text)
        s1 = Replace(s1, "images/pageicon_", "", , , CompareMethod.Text)

        s = ""

        s = s & "<div Class=""dropdown"" style=""width:100%;"">"
        s = s & "<Button Class=""prop_list dropdown-toggle"" type=""button"" data-toggle=""dropdown"" style=""width:100%; text-align:left;border:none;background-color:transparent;padding-left:5px;"">"
        ' The current icon path is attribute-encoded both as the image source and in the propicon
        ' attribute, which keeps the selected value on the element.
        s = s & "<img id=""imgPagePropIcon"" class=""pageprop_listicon"" propicon=""" & HttpUtility.HtmlAttributeEncode(sPageIcon) & """ src=""" & HttpUtility.HtmlAttributeEncode(sPageIcon) & """/>"
        s = s & "<span id=""spanPagePropIconValue"">" & s1 & "</span>"
        s = s & "<span Class=""caret"" style=""float:right; margin-top:7px;""></span>"
        s = s & "</button>"

        s = s & "<ul Class=""dropdown-menu"" style=""width:100%"">"

        'the first item in the drop down will be "no icon"
        s = s & GetPageIconItem("", "")

        'list the images in the project's image folder first
        sPath = sRootPath & sProjectName & "\images\"
        sName = "pageicon_*"
        Dim d = New IO.DirectoryInfo(sPath)
        ' Mid from position 10 drops the 9-character "pageicon_" prefix for display. For example,
        ' "pageicon_home.png" is shown as "home.png" and linked as "images/pageicon_home.png".
        For Each sFile In d.GetFiles(sName, SearchOption.TopDirectoryOnly)
            s1 = Mid(sFile.Name, 10)
            s = s & GetPageIconItem(s1, "images/" & sFile.Name)
        Next

        'list the images in the engine's image folder
        sPath = sRootPath & "_engine\images\"
        sName = "pageicon_*"
        Dim d1 = New IO.DirectoryInfo(sPath)
        For Each sFile In d1.GetFiles(sName, SearchOption.TopDirectoryOnly)
            s1 = Mid(sFile.Name, 10)
            ' Engine icons are linked one folder up as "../_engine/images/", which keeps them
            ' apart from project icons by prefix. GetPageIconItem relies on that prefix when
            ' deciding which entries get a delete link.
            s = s & GetPageIconItem(s1, "../_engine/images/" & sFile.Name)
        Next

        s = s & "</ul>"
        s = s & "</div>"

        Me.tdProp_PageIcon.InnerHtml = s

    End Sub
    ''' <summary>
    ''' Returns one list item for the icon dropdown. The item's click passes the display name and
    ''' path to SelectPagePropIcon. An empty path produces the blank "no icon" entry with no image.
    ''' </summary>
    Public Function GetPageIconItem(sIconName As String, sIconfile As String) As String
        Dim s As String

        s = ""
        If sIconfile = "" Then
            s = s & "<li><a onclick=""SelectPagePropIcon('" & sIconName & "', '" & sIconfile & "')"" class=""pageprop_iconlistlink"">&nbsp;</a></li>"
        Else
            s = s & "<li>"
            s = s & "<a onclick=""SelectPagePropIcon('" & sIconName & "', '" & sIconfile & "')"" class=""pageprop_iconlistlink"">"
            s = s & "<img src=""" & sIconfile & """ class=""pageprop_listicon""/>"
            s = s & sIconName
            s = s & "</a>"

            'if the icon is in the images folder put a delete link on it
            'icons in the _engine/images folder cannot be deleted by the system
            If UCase(Left(sIconfile, 7)) = "IMAGES/" Then
                s = s & "<span onclick=""DeletePageIcon('" & sIconfile & "')"" style=""cursor:pointer;color:red;display:none"">&times;</span>"
            End If


            s = s & "</li>"

        End If

        GetPageIconItem = s

    End Function

    ''' <summary>
    ''' Saves the dialog's values. It refuses when the project is locked, checks the page name, then
    ''' hands off to the save routine for the page type. The response body is the lock message or
    ''' the error text, and an empty body means the save went through.
    ''' </summary>
    Public Sub SavePageProperties()

        Dim cn As Object
        Dim sRootPath As String
        Dim sProjectName As String
        Dim sPageID As String
        Dim sType As String
        Dim sPageName As String
        Dim sError As String

        sError = ""

        sRootPath = GetRoot_FromEngine(Request)


        sProjectName = Request.Form("projectname")

        'check for lock
        Dim sLockMsg As String = GetLockMsg(sRootPath, sProjectName)
        ' A non-empty lock message is sent as the whole response. Response.End stops the request
        ' here, so the database is never opened for a locked project.
        If sLockMsg <> "" Then
            Response.Clear()
            Response.Write(sLockMsg)
            Response.End()
            Exit Sub
        End If

        sPageID = Request.Form("pageid")
        sType = Request.Form("pagetype")
        sPageName = Request.Form("pagename")

        'open db
        opendb(cn, sRootPath, sProjectName)
        ' The Finally block closes the connection even when validation or a save routine throws.
        Try

        'check pagename
        sError = sError & ValidPageName(sPageName)

        If sError = "" Then
            ' These comparisons are case-sensitive, unlike the lower-cased match in
            ' ShowPageProperties, so the client must send lower-case type names. Any type whose
            ' first four characters are "list" goes to the list saver.
            If sType = "floor" Then
                SavePageProperties_floor(sRootPath, sProjectName, sPageID, sPageName, cn)

            ElseIf sType = "map" Then
                SavePageProperties_map(sRootPath, sProjectName, sPageID, cn)

            ElseIf sType = "report" Then
                SavePageProperties_report(sRootPath, sProjectName, sPageID, cn)

            ElseIf sType.Substring(0, 4) = "list" Then
                SavePageProperties_List(sRootPath, sProjectName, sPageID, cn)

            End If
        End If

        Finally
            cn.Close()
        End Try

        Response.Clear()
        Response.Write(sError)
        Response.End()

    End Sub

    ''' <summary>
    ''' Updates a floor's name, URL, size, scale and panel theme. Width and height are kept from the
    ''' database when the URL is unchanged and both are set. Otherwise they are reset to 0 and
    ''' GetFloorDimensions is asked for them.
    ''' </summary>
    Public Sub SavePageProperties_floor(sRootPath As String, sProjectName As String, sPageID As String, sPageName As String, cn As Object)

        Dim r1 As Object
        Dim w As Integer = 0
        Dim h As Integer = 0
        Dim sql As String
        Dim cmd As Object

        Dim sFloorURLOld As String = ""
        Dim sMsg As String = ""

        Dim sFloorURL As String
        Dim sFloorURLNew As String
        Dim sFloorURLFile As String
        Dim sFloorScale As String
        Dim sPanelTheme As String

        sPanelTheme = ""
        sFloorURL = Request.Form("floorurl")
        sFloorScale = Request.Form("floorscale")
        sPanelTheme = Request.Form("paneltheme")

        'the website actually uses the decimal character indicated by the user's regional setting of their machine,
        'not the internally-programmed decimal character
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
            ' This is the reverse of the conversion in ShowProperties_Floor. The client sends "."
            ' and CDbl parses with the current culture, so under a "," culture "1.5" becomes "1,5"
            ' and is stored as 1.5.
            sFloorScale = sFloorScale.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End If

        ' The URL is cut to 255 characters before it is stored or compared with the old one.
        If sFloorURL.Length > 255 Then
            sFloorURL = Left(sFloorURL, 255)
        End If

        'if this is an image in the images folder, set appropriate floor properties for it
        If Left(sFloorURL, 1) = "*" Then

            sFloorURLNew = Mid(sFloorURL, 9)
            sFloorURLFile = sRootPath & sProjectName & "\images\" & sFloorURLNew

            sFloorURL = "images/" & sFloorURLNew

        Else

            'floor is an url; will check for dimensions stored in db to see if dimensions can be updated
            sFloorURLFile = sRootPath & sProjectName & "\" & Replace(sFloorURL, "/", "\")

            'get the existing floor url
            sql = "Select * from [_floors] where floor_id = @pageid"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@pageid", sPageID)
            r1 = cmd.ExecuteReader

            If r1.Read = True Then

                If Not IsDBNull(r1.Item("width")) Then
                    w = CInt(r1.Item("width"))
                End If

                If Not IsDBNull(r1.Item("height")) Then
                    h = CInt(r1.Item("height"))
                End If

                sFloorURLOld = "" & r1.Item("floorurl")

            End If
            r1.Close()
            cmd.Dispose()

            'if the old floor url dimensions are different from the current
            'clear them
            If LCase(sFloorURLOld) <> LCase(sFloorURL) Then
                w = 0
                h = 0
            End If

        End If


        'if either the width or height are not set yet, try to set them
        If w = 0 Or h = 0 Then
            GetFloorDimensions(sFloorURL, sFloorURLFile, w, h, sMsg)
        End If

        sql = "UPDATE [_Floors] SET [Floorname] = @floorname, [Floorurl] = @floorurl, [width] = @width, [height] = @height, [floorscale] = @floorscale, [paneltheme] = @paneltheme WHERE [floor_id]=@pageid"

        'execute update query with values entered in dialog box
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@floorname", sPageName)
        cmd.Parameters.AddWithValue("@floorurl", sFloorURL)
        cmd.Parameters.AddWithValue("@width", w)
        cmd.Parameters.AddWithValue("@height", h)
        ' CDbl throws on a scale string that cannot be parsed in the current culture, and the
        ' Try/Finally in SavePageProperties then still closes the connection.
        cmd.Parameters.AddWithValue("@floorscale", CDbl(sFloorScale))
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        cmd.Parameters.AddWithValue("@paneltheme", sPanelTheme)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        'track action
        RecordAction(sProjectName, cn, "Edit Floorplan", "Edited Floorplan:             '" & sPageName & "'", Request, Session)

    End Sub

    ''' <summary>
    ''' Updates a map page's name, type, zoom and centre in [_Floors] using parameters, and records
    ''' the edit. Zoom and centre are stored exactly as sent.
    ''' </summary>
    Public Sub SavePageProperties_map(sRootPath As String, sProjectName As String, sPageID As String, cn As Object)

        Dim sql As String
        Dim cmd As Object
        Dim sPageName As String = Request.Form("pagename")

        Dim sMapType As String = Request.Form("maptype")
        Dim sMapZoom As String = Request.Form("mapzoom")
        Dim sMapLatLng As String = Request.Form("maplatlng")

        ' floorurl will now be a flag that property dialog has processed this object
        sql = "UPDATE [_Floors] SET "
        sql &= "[Floorname] = @pagename, "
        sql &= "[Floorurl] = 'map', "
        sql &= "[MapType] = @maptype, "
        sql &= "[MapZoom] = @mapzoom, "
        sql &= "[MapLatLng] = @maplatlng"
        sql &= " WHERE [floor_id]=@pageid"

        'execute update query with values entered in dialog box
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pagename", sPageName)
        cmd.Parameters.AddWithValue("@pageid", sPageID)
        cmd.Parameters.AddWithValue("@maptype", sMapType)
        cmd.Parameters.AddWithValue("@mapzoom", sMapZoom)
        cmd.Parameters.AddWithValue("@maplatlng", sMapLatLng)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        'track action
        RecordAction(sProjectName, cn, "Edit Map", "Edited Map: '" & sPageName & "'", Request, Session)


    End Sub

    ''' <summary>
    ''' Updates a list page's name and query in [_Reports] and records the edit. The values are
    ''' embedded as SQL string literals with single quotes doubled, so O'Brien is written as
    ''' O''Brien. Only the ID is a parameter.
    ''' </summary>
    Public Sub SavePageProperties_List(sRootPath As String, sProjectName As String, sPageID As String, cn As Object)

        Dim sPageName As String = Request.Form("pagename")

        sPageName = Replace(sPageName, "'", "''")

        'reading the validated form causes a "bad request" exception when the SQL query contains certain HTML tags (e.g., "<", ">", "style=", etc ..)
        Dim sql As String
        Dim cmd As Object

        ' The client URL-encodes the query before posting, so it is decoded here before its quotes
        ' are doubled.
        Dim sReportSQL As String = HttpUtility.UrlDecode(Request.Unvalidated.Form("reportsql"))
        sReportSQL = Replace(sReportSQL, "'", "''")

        sql = "UPDATE [_Reports] SET "
        sql &= "[name] = '" & sPageName & "', "
        sql &= "[sql] = '" & sReportSQL & "' "
        sql &= " WHERE [id]=@pageid"

        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)

        cmd.ExecuteNonQuery()
        cmd.Dispose()

        'track action
        RecordAction(sProjectName, cn, "Edit List", "Edited List: '" & sPageName & "'", Request, Session)


    End Sub


    ''' <summary>
    ''' Updates a report's name, query and styles in [_Reports] and sets its type to 'report'. It
    ''' uses the same quote doubling as the list saver, and the styles are read unvalidated like the
    ''' query.
    ''' </summary>
    Public Sub SavePageProperties_report(sRootPath As String, sProjectName As String, sPageID As String, cn As Object)

        'reading the validated form causes a "bad request" exception when the SQL query contains certain HTML tags (e.g., "<", ">", "style=", etc ..)

        Dim sql As String
        Dim cmd As Object

        Dim sReportSQL As String = HttpUtility.UrlDecode(Request.Unvalidated.Form("reportsql"))
        Dim sReportStyles As String = Request.Unvalidated.Form("reportstyles")
        Dim sPageName As String = Request.Form("pagename")

        sPageName = Replace(sPageName, "'", "''")
        sReportSQL = Replace(sReportSQL, "'", "''")
        sReportStyles = Replace(sReportStyles, "'", "''")


        sql = "UPDATE [_Reports] SET "
        sql &= "[name] = '" & sPageName & "', "
        sql &= "[sql] = '" & sReportSQL & "', "
        sql &= "[styles] = '" & sReportStyles & "', "
        sql &= "[type] = 'report'"
        sql &= " WHERE [id]=@pageid"

        cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@pageid", sPageID)

        cmd.ExecuteNonQuery()
        cmd.Dispose()

        'track action
        RecordAction(sProjectName, cn, "Edit Report", "Edited Report: '" & sPageName & "'", Request, Session)

    End Sub

    ''' <summary>
    ''' Deletes one uploaded icon from the project's images folder, using the "images/..." path sent
    ''' from the dropdown's delete link. Nothing is written to the response, whether or not a file
    ''' was deleted.
    ''' </summary>
    Public Sub DeletePageIcon()

        Dim sRootPath As String
        Dim sProjectName As String
        Dim sIconFile As Object

        sRootPath = GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")

        sIconFile = Request.Form("iconfile")

        ' The "images/" prefix, matched in any case, is removed so that the name can be joined to
        ' the project's images folder path.
        If UCase(Left(sIconFile, 7)) = "IMAGES/" Then
            sIconFile = Mid(sIconFile, 8)
        End If

        ' AndAlso makes the existence check and the delete run only when IsInImagesFolder accepts
        ' the full path. A missing file is skipped instead of raising an error.
        If IsInImagesFolder(sRootPath, sProjectName, sRootPath & sProjectName & "\images\" & sIconFile) AndAlso System.IO.File.Exists(sRootPath & sProjectName & "\images\" & sIconFile) Then
            System.IO.File.Delete(sRootPath & sProjectName & "\images\" & sIconFile)
        End If

    End Sub

End Class
