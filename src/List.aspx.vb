Imports System.IO
Imports System.Runtime.CompilerServices

Partial Public Class List
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Dispatches on an action read from the posted form, or from the query string when the form
    ''' field is missing. VB's = operator treats a missing (Nothing) value as equal to "", so that
    ''' fallback applies to both the project name and the action. The session check must pass before
    ''' any action runs. "addlist" inserts a new list, "getlistbody" streams JSON rows, and "list"
    ''' fills this page's header and table controls. Any other action leaves the page to render
    ''' without list content.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sAction As String = ""

        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        If sProjectName = "" Then sProjectName = Request.QueryString("projectname")
        ' When the session check fails, the method returns before any database work or output for
        ' the requested action.
        If _Misc.SessionOK(sRootPath, sProjectName, Page) = False Then Exit Sub

        ' The action is lowercased, so "GetListBody" and "getlistbody" select the same branch.
        sAction = LCase(Request.Form("action"))
        If sAction = "" Then sAction = LCase(Request.QueryString("action"))

        If sAction = "addlist" Then
            ' AddList reads the root path and project name from the request again and does not use
            ' the values computed above.
            AddList()

        ElseIf sAction = "getlistbody" Then
            ' Writes the rows of the list as JSON and ends the response, so no page markup
            ' follows.
            GetListBody(sRootPath, sProjectName)

        ElseIf sAction = "list" Then
            ' Renders only the column headings and an empty table body. The rows come from a
            ' separate "getlistbody" request.
            GetListHeader(sRootPath, sProjectName)

        End If

    End Sub

    ''' <summary>
    ''' Configures the add, delete and search buttons from the list type and the user's permissions,
    ''' sets the header text, and builds an empty table. The table's heading row is taken from the
    ''' column names of the list's SQL result. Its layout (an id column, then each visible column,
    ''' then a map column) must stay in step with the row arrays that GetListBody writes, or the
    ''' cells will not line up with the headings. A client script call to EnableList is appended
    ''' after the table.
    ''' </summary>
    Sub GetListHeader(ByVal sRootPath As String, ByVal sProjectName As String)

        Dim sContent As String = ""
        Dim sErrorMsg As String

        ' PARAMS - PAGE
        Dim sListID As String = Request.Form("id")
        ' The list mode arrives in the "parm4" form field, not in a field named after the mode.
        Dim sListMode As String = Request.Form("parm4")   ' Example: editmap

        'CONN - CONN
        Dim cn As Object
        ' cn is opened here and closed at the end of the method in both the error and success
        ' branches.
        _Misc.opendb(cn, sRootPath, sProjectName)

        ' LISTROWS
        Dim sSQL As String = ""
        Dim sFieldList As New ArrayList
        Dim sListName As String = ""
        Dim sListType As String = ""
        Dim bEditEnabled As Boolean = True

        ' Besides returning the SQL text, GetListSQL sets sListName and sListType by reference. It
        ' may also clear sListMode when the user lacks the manage permission for that list type.
        ' It returns text starting "Error:" when no report row matches the id.
        sSQL = GetListSQL(sRootPath, sProjectName, cn, sListID, sListMode, sFieldList, sListName, sListType)
        If sListMode = "editfloor" Then bEditEnabled = False
        ' Permissions are read late-bound from a session object stored under the key
        ' "<project>_Permissions". Each check disables editing only for its own list type.
        If Session(sProjectName & "_Permissions").Request_Move = False And sListType = "move" Then
            bEditEnabled = False
        End If
        If Session(sProjectName & "_Permissions").Manage_Employees = False And sListType = "employee" Then
            bEditEnabled = False
        End If
        If Session(sProjectName & "_Permissions").Manage_Assets = False And sListType = "asset" Then
            bEditEnabled = False
        End If
        If Session(sProjectName & "_Permissions").Manage_Desks = False And sListType = "desk" Then
            bEditEnabled = False
        End If
        ' With editing disabled, the add and delete buttons are hidden by CSS but still rendered.
        ' The search toggle stays wired, so read-only users can still filter.
        If bEditEnabled = False Then
            imgListAddButton.Style("display") = "none"
            imgListDeleteButton.Style("display") = "none"
            imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")

        Else
            imgListAddButton.Style("display") = ""
            imgListDeleteButton.Style("display") = ""
            ' Each known type sets its own tooltips and add handler. Delete and search always
            ' target this list id.
            If sListType = "desk" Then
                imgListAddButton.Attributes.Add("title", "Add Desk")
                imgListDeleteButton.Attributes.Add("title", "Delete Selected Desk(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowDetailForm(GetUniqueID(), 'new', 'desk', true)")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            ElseIf sListType = "asset" Then
                imgListAddButton.Attributes.Add("title", "Add Asset")
                imgListDeleteButton.Attributes.Add("title", "Delete Selected Asset(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowDetailForm(GetUniqueID(), 'new', 'asset', true)")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            ElseIf sListType = "booking" Then
                imgListAddButton.Attributes.Add("title", "Add Booking")
                imgListDeleteButton.Attributes.Add("title", "Delete Selected Booking(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowDetailForm(GetUniqueID(), 'new','booking', true)")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            ElseIf sListType = "move" Then
                imgListAddButton.Attributes.Add("title", "Add a Move Request")
                imgListDeleteButton.Attributes.Add("title", "Delete Move Request(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowDetailForm(GetUniqueID(), 'new', 'move', true)")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                If LCase(sListID) = "completedmoves" Then
                    ' Visible = False stops the add button from being rendered at all, unlike the
                    ' display:none used for read-only lists. The completed-moves list therefore
                    ' never offers an add button.
                    imgListAddButton.Visible = False
                End If
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            ElseIf sListType = "request" Then
                imgListAddButton.Attributes.Add("title", "Add a Service Request")
                imgListDeleteButton.Attributes.Add("title", "Delete Service Request(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowDetailForm(GetUniqueID(), 'new', 'request', true)")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            Else
                ' This branch covers employee lists and also any list whose report type matched
                ' none of the known values, which leaves sListType as "".
                imgListAddButton.Attributes.Add("title", "Add Employee")
                imgListDeleteButton.Attributes.Add("title", "Delete Selected Employee(s)")
                imgListAddButton.Attributes.Add("onclick", "ShowNewEmployeeForm()")
                imgListDeleteButton.Attributes.Add("onclick", "DeleteFromList('" & sListID & "')")
                imgListSearchButton.Attributes.Add("onclick", "ToggleListSearch('" & sListID & "')")
            End If
        End If
        divListHeader.InnerHtml = sListName
        ' Longer names get a smaller font. For example, an 18-character name exceeds 13 and is
        ' shown at 16px.
        If sListName.Length > 13 Then divListHeader.Style("font-size") = "16px"

        'ERROR MSGS
        If LCase(Left("" & sSQL, 6)) = "error:" OrElse "" & sSQL = "" Then
            ' This branch runs when GetListSQL returned its "Error:" text, or returned nothing
            ' because the report's SQL field was empty. In the empty case the red box carries no
            ' message. Both buttons are removed from the output.
            sErrorMsg = sSQL
            sContent = "<div style='color:red;padding:10px;'>" & sErrorMsg & "</div>"
            imgListAddButton.Visible = False
            imgListDeleteButton.Visible = False

        Else

            'CMD 
            Dim cmd As Object = cn.CreateCommand()
            ' The query is executed only so the reader can report its column names. No rows are
            ' read here.
            cmd.CommandText = sSQL

            'READER
            Dim rdr As Object = cmd.ExecuteReader()
            Dim iCount As Integer

            ' The table id is "tblList_" plus the list id, and the listtype attribute lets client
            ' code know the kind of records shown.
            sContent &= "<table id=""tblList_" & sListID & """ class=""row-border compact ObbeliaList"" cellspacing=""0"" style=""width: 100%;"" listtype=""" & sListType & """>"
            sContent &= "<thead>"
            sContent &= "<tr>"

            Dim sCurFld As String
            ' The first heading is always "id". It matches the record id that GetListBody writes
            ' as the first cell of every row.
            sContent &= "<th>id</th>"
            For iCount = 0 To rdr.FieldCount - 1
                sCurFld = rdr.GetName(iCount)
                ' Columns prefixed "x_" and any column named id (in any case) are hidden, using
                ' the same test GetListBody applies. For example, columns x_id, Name, Dept and
                ' x_floor_id give the headings id, Name, Dept and then the map column.
                If Left(sCurFld, 2) <> "x_" And LCase(sCurFld) <> "id" Then
                    sContent &= "<th>" & sCurFld & "</th>"
                End If
            Next iCount
            ' The trailing column holds the icon cell that GetListBody appends after the field
            ' values of each row.
            sContent &= "<th id=""mapcolumn""> </th>"

            sContent &= "</tr>"
            sContent &= "</thead>"

            sContent &= "<tbody>"
            sContent &= "</tbody>"
            sContent &= "</table>"

            'Check if the SQL contains "Order By" clause
            Dim bOrderBy As Boolean = (sSQL.ToLower().IndexOf("order by") = -1)

            ' The third argument is the Boolean converted to "True" or "False". It is True when
            ' the SQL text contains no "order by". The list id and mode are
            ' JavaScript-string-encoded so quotes in them cannot break the script literal.
            sContent &= "<script>EnableList('" & System.Web.HttpUtility.JavaScriptStringEncode(sListID) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(sListMode) & "', '" & bOrderBy & "'); </script>"

            ' The reader is closed and the command disposed before the connection closes below.
            rdr.Close()
            cmd.Dispose()

        End If

        cn.Close()

        ' The body div carries the list id and type as attributes, alongside the generated table.
        divListBody.InnerHtml = sContent
        divListBody.Attributes.Add("listid", sListID)
        divListBody.Attributes.Add("listtype", sListType)


    End Sub

    ''' <summary>
    ''' Answers an AJAX request with a JSON object of the form {"data": [[...], ...]}. Each row
    ''' array holds the record id, then one string per visible column, then one icon cell, matching
    ''' the headings built by GetListHeader. Before the main query runs, the method loads floor
    ''' names, desk assignments (desk lists in a mode) and current bookings (employee lists). These
    ''' support the icon cell. Rows that ShowListRow rejects are left out entirely.
    ''' </summary>
    Sub GetListBody(ByVal sRootPath As String, ByVal sProjectName As String)

        Dim sContent As String = ""
        Dim sListID As String = Request.QueryString("listid")
        Dim sListMode As String = Request.QueryString("listmode")  'example: editmap
        ' A client that passes an unset JavaScript variable sends the text "undefined", which is
        ' treated here as no mode.
        If LCase(sListMode) = "undefined" Then sListMode = ""
        ' When floorid is absent it is Nothing. GetListMapIcons compares it with =, which treats
        ' Nothing as "", so records with an empty floor id count as being on the current floor.
        Dim sListFloorID As String = Request.QueryString("floorid") 'Sent from edit floor call, not sent from listing calls
        'Map must sent selection range in call
        Dim dSelStart As DateTime
        Dim dSelEnd As DateTime
        ' Unparseable or missing selection bounds keep DateTime's default value. They are still
        ' passed to GetEmpListBookings for employee lists.
        If IsDate(Request.QueryString("selstart")) Then dSelStart = Request.QueryString("selstart")
        If IsDate(Request.QueryString("selend")) Then dSelEnd = Request.QueryString("selend")

        Dim sSQL As String = ""
        Dim sFieldList As New ArrayList
        Dim sListName As String = ""
        Dim sListType As String = ""
        Dim sListValue As String = ""
        Dim sBookmark As String = ""
        Dim sEditAccess As String = "live"
        Dim sListFieldname As String = ""
        Dim sMoveTargetTitle As String = ""
        Dim sRecFloorID As String
        Dim dtListDate As Date

        Dim Array_DesksAssigned As New ArrayList
        Dim Array_BookingEmpID As New ArrayList
        Dim Array_BookingID As New ArrayList

        ' The project date pattern is applied to every date cell in the rows below.
        Dim sDateMask As String = _Misc.GetProjectDatePattern(sProjectName, Session, Request)

        ' CONN
        Dim cn As Object
        _Misc.opendb(cn, sRootPath, sProjectName)

        ' The keys are floor ids compared without regard to case. The map is passed only to
        ' GetListDragPanel, to label panels with floor names.
        Dim dicFloorTitles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sDictKey As String
        Dim sDictValue As String
        ' The value is appended to marker image URLs in GetListMapIcons.
        Dim bNoCache As String = _Employee.GetNoCacheValue(cn)
        Dim cmd As Object
        Dim rdr As Object

        '########
        '#CMD1
        '########
        Try
            ' Any failure while loading floor names is swallowed. Drag panels then fall back to
            ' the bare "On Floor" or "On Map" labels.
            cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT floor_id, floorname FROM _Floors"
            rdr = cmd.ExecuteReader()

            While rdr.Read()
                sDictKey = "" & rdr.Item("floor_id")
                sDictValue = "" & rdr.Item("floorname")
                ' Empty ids are skipped. For ids that differ only in case, the first name read is
                ' kept.
                If sDictKey <> "" Then
                    If dicFloorTitles.ContainsKey(sDictKey) = False Then
                        dicFloorTitles.Add(sDictKey, sDictValue)
                    End If
                End If
            End While
            rdr.Close()
            cmd.Dispose()

        Catch

        End Try

        '########
        '#CMD2
        '########
        sSQL = GetListSQL(sRootPath, sProjectName, cn, sListID, sListMode, sFieldList, sListName, sListType)
        ' Desk assignments are needed only by the editfloor and editmap desk branches below.
        ' sListMode may already have been cleared by GetListSQL for users without Manage_Desks.
        If LCase(sListType) = "desk" And sListMode <> "" Then
            Call GetDesksAssignedArray(cn, Array_DesksAssigned)
        End If

        If sListType = "employee" Then
            ' The booking lookup fills two parallel lists, employee ids and booking ids, that
            ' drive the calendar icon for employees with no floor.
            Call GetEmpListBookings(cn, Array_BookingEmpID, Array_BookingID, dSelStart, dSelEnd)
        End If

        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        ' Other commands (floor lookups, move targets, desk lookups) run on cn while this reader
        ' stays open.
        rdr = cmd.ExecuteReader()

        ' The JSON is assembled by hand. Each cell is written as a quoted string, and each row is
        ' followed by a comma that is trimmed after the loop.
        sContent &= "{"
        sContent &= """data"": ["

        Dim i As Integer
        Dim sListItemID As String

        While rdr.Read()
            ' Every row must expose an x_id column. GetListSQL adds one for each recognised list
            ' type.
            sListItemID = rdr.Item("x_id")
            If ShowListRow(sProjectName, sListType, sListItemID) = True Then
                sContent &= "["
                ' The id is written into the JSON without escaping.
                sContent &= """" & sListItemID & ""","

                ' ##############################################################################
                ' LOOP: GET GRID FIELD SETTINGS AND WRITE DATATABLE ROWS ON THE FLY
                ' ############################################################################## 
                Dim bIsBookingRecurrence As Boolean = (sListType = "booking" AndAlso LCase("" & rdr.Item("x_bookingtype")) = "recurrence")

                ' Columns are walked in result order with the same x_/id filter as the header, so
                ' each row has one cell per visible heading.
                For i = 0 To rdr.FieldCount - 1
                    sListFieldname = rdr.GetName(i)

                    'IGNORE BOOKINGMARKER FIELDS
                    If Left(sListFieldname, 2) <> "x_" And LCase(sListFieldname) <> "id" Then

                        sBookmark = sListType
                        If sListType = "moves" Then sEditAccess = "edit"

                        'FORMAT SPECIAL FIELDTYPES
                        'NULL DATE DURATION
                        If LCase(rdr.GetDataTypeName(i)) = "datetime" OrElse (LCase(rdr.GetDataTypeName(i)) = "text" AndAlso IsDate(rdr.Item(sListFieldname))) Then
                            ' A cell is treated as a date when the provider reports a datetime
                            ' column, or when a text column holds a parseable date. For a
                            ' recurring booking, the column whose value equals x_starttime is
                            ' replaced by the recurrence range. The range starts at
                            ' x_recurrence_start when that parses, otherwise at the cell value. It
                            ' reads "From <start>" when there is no parseable end, and "<start> –
                            ' <end>" when there is one.
                            If IsDate(rdr.Item(sListFieldname)) AndAlso bIsBookingRecurrence = True AndAlso "" & rdr.Item(sListFieldname) = "" & rdr.Item("x_starttime") Then
                                dtListDate = CDate(rdr.Item(sListFieldname))
                                If IsDate("" & rdr.Item("x_recurrence_start")) Then dtListDate = CDate(rdr.Item("x_recurrence_start"))
                                Dim sRecurRange As String = "From " & dtListDate.ToString(sDateMask)
                                If IsDate("" & rdr.Item("x_recurrence_end")) Then
                                    sRecurRange = dtListDate.ToString(sDateMask) & " – " & CDate(rdr.Item("x_recurrence_end")).ToString(sDateMask)
                                End If
                                ' The \" sequences become plain quotes once the JSON is parsed,
                                ' giving the onclick attribute its delimiters. The ShowDetailForm
                                ' arguments are the record id, the edit access value, the list
                                ' type, a false flag, an empty string and the list id.
                                sListValue = "<span class='ListTextLink' onclick=\""ShowDetailForm('" & sListItemID & "','" & sEditAccess & "','" & sBookmark & "',false,'','" & sListID & "')\"">" & sRecurRange & "</span>"
                            ElseIf IsDate(rdr.Item(sListFieldname)) Then
                                dtListDate = CDate(rdr.Item(sListFieldname))
                                sListValue = dtListDate.ToString(sDateMask)
                                'Ignore fields that don't have time
                                If dtListDate.ToString("H:mm") = "0:00" Then
                                    GoTo SkipToNextLoop
                                Else
                                    sListValue = "<span class='ListTextLink' onclick=\""ShowDetailForm('" & sListItemID & "','" & sEditAccess & "','" & sBookmark & "',false,'','" & sListID & "')\"">" & sListValue & "</span>"
                                End If
                            Else
                                ' A datetime-typed column whose value does not parse as a date,
                                ' such as a NULL, is shown as "?".
                                sListValue = "?"
                            End If

                        Else
                            sListValue = ""
                            ' VB's & operator turns a DBNull value into "", so NULL text columns
                            ' yield empty cells.
                            sListValue &= rdr.Item(sListFieldname)
                            If sListType = "booking" Then
                                ' Hide repeats detail if it's not a repeating booking
                                If LCase(sListFieldname) = "repeats" OrElse LCase(sListFieldname) = "recurrence" Then
                                    ' For non-recurring bookings, the repeats and recurrence
                                    ' columns are blanked. Recurring ones are rendered by
                                    ' _Asset.FormatRecurrenceText using x_recurrence_type.
                                    sListValue = If(bIsBookingRecurrence, _Asset.FormatRecurrenceText(sListValue, "" & rdr.Item("x_recurrence_type")), "")
                                End If
                            End If

                            'ADD EMPLOYEE LINK TO REQUEST ROW'
                            If sListType = "request" And LCase(sListFieldname) = "request for" Then sListValue = _Asset.GetNameFromRequestFor(sListValue, cn)

                            ' HTML encoding happens first and JSON escaping second. Backslashes
                            ' must be doubled before the other replacements, or the backslashes
                            ' those replacements add would be doubled too. For example, the text
                            ' a\b becomes a\\b, and a line break becomes \n.
                            sListValue = Server.HtmlEncode(sListValue)
                            'Escape special characters in data so it doesnt mess up the json
                            sListValue = Replace(sListValue, "\", "\\")
                            sListValue = Replace(sListValue, Chr(34), "\""")
                            sListValue = Replace(sListValue, Chr(13), "\r")
                            sListValue = Replace(sListValue, Chr(10), "\n")
                            sListValue = Replace(sListValue, Chr(9), "\t")
                            sListValue = Replace(sListValue, Chr(8), "\b")
                            sListValue = Replace(sListValue, Chr(12), "\f")

                            'ADD EDIT LINK TO LIST'
                            sListValue = "<span class='ListTextLink' onclick=\""ShowDetailForm('" & sListItemID & "','" & sEditAccess & "','" & sBookmark & "',false,'','" & sListID & "')\"">" & sListValue & "</span>"
                        End If

' Both the midnight-date jump and every normal path arrive here. Each visible column therefore
' always contributes exactly one quoted cell.
SkipToNextLoop:

                        'WRITE EACH FIELD
                        sContent &= """" & sListValue & ""","
                    End If
                Next
                ' ##############################################################################
                ' GET MAP/FLOOR/EDIT ICONS
                ' ##############################################################################
                ' Add floor icons
                sRecFloorID = GetListFloorID(cn, rdr, sListType)
                ' Check if users should be able to see this employee on a floor
                Dim bListFloorVisibility As Boolean = True
                ' Employee rows for the public, admin and user accounts never get a drag panel. In
                ' editfloor mode they fall through to the locate, calendar or blank icons further
                ' down the chain.
                If sListType = "employee" AndAlso (("" & rdr.Item("x_username") = "public" Or "" & rdr.Item("x_username") = "admin") Or ("" & rdr.Item("x_username") = "user")) Then
                    bListFloorVisibility = False
                End If
                ' Exactly one branch of this chain runs, and every branch appends a single quoted
                ' JSON string, so each row ends with one icon cell. Mode-specific branches are
                ' tested first. Next come type-specific pins, which require a floor id other than
                ' "" and "-1". Then a floor id starting with "m" gives the map icon. Any other
                ' placed record gets an employee locate pin. An unplaced employee with a booking
                ' gets a calendar icon. Everything else gets a blank image.
                If sListType = "employee" And sListMode = "editfloor" And bListFloorVisibility = True Then
                    sContent &= GetListDragPanel("employeepanel", sListItemID, sRecFloorID, sFieldList, rdr, sRootPath, sProjectName, dicFloorTitles)
                ElseIf sListType = "employee" And sListMode = "editmap" Then
                    sContent &= GetListMapIcons("employeemarker", sListItemID, sRecFloorID, sListFloorID, rdr, sRootPath, sProjectName, bNoCache)
                ElseIf sListType = "asset" And sListMode = "editfloor" Then
                    sContent &= GetListDragPanel("assetpanel", sListItemID, sRecFloorID, sFieldList, rdr, sRootPath, sProjectName, dicFloorTitles)
                ElseIf sListType = "asset" And sListMode = "editmap" Then
                    sContent &= GetListMapIcons("assetmarker", sListItemID, sRecFloorID, sListFloorID, rdr, sRootPath, sProjectName, bNoCache)
                ElseIf sListType = "desk" And sListMode = "editfloor" Then
                    ' IndexOf compares with Equals, so an assigned desk is recognised only when
                    ' the stored desk id equals this row's id string.
                    If Array_DesksAssigned.IndexOf(sListItemID) = -1 Then
                        sContent &= GetListDragPanel("deskpanel", sListItemID, sRecFloorID, sFieldList, rdr, sRootPath, sProjectName, dicFloorTitles)
                    Else
                        ' Desk assigned to an employee - show locked/assigned badge instead of drag panel
                        sContent &= GetAssignedDeskBadge()
                    End If
                ElseIf sListType = "desk" And sListMode = "editmap" Then
                    If Array_DesksAssigned.IndexOf(sListItemID) = -1 Then
                        sContent &= GetListMapIcons("deskmarker", sListItemID, sRecFloorID, sListFloorID, rdr, sRootPath, sProjectName, bNoCache)
                    Else
                        ' Desk assigned to an employee - show locked/assigned badge instead of map marker
                        sContent &= GetAssignedDeskBadge()
                    End If
                ElseIf sListType = "desk" And sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    sContent &= """<img src='../_engine/images/pinicon.png' onclick=ListLocate_Desk('" & sListItemID & "'); class='ListMapIcon'/>"""
                ElseIf sListType = "asset" And sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    sContent &= """<img src='../_engine/images/pinicon.png' onclick=ListLocate_Asset('" & sListItemID & "'); class='ListMapIcon'/>"""
                ElseIf sListType = "request" And sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    ' The locate handler depends on the record type and id encoded in the
                    ' request's x_requestrec value.
                    sContent &= """<img src='../_engine/images/pinicon.png' onclick=" & GetRequestLocateScript(rdr) & " class='ListMapIcon'/>"""
                ElseIf sListType = "booking" And sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    ' A booking whose start or end time does not parse still gets a cell, showing
                    ' a blank image.
                    If Not IsDate("" & rdr.Item("x_starttime")) OrElse Not IsDate("" & rdr.Item("x_endtime")) Then
                        sContent &= """<img src='../_engine/images/blank.png' class='ListMapIcon'/>"""
                    Else
                        Dim dtStartTime As Date = rdr.Item("x_starttime")
                        Dim dtEndTime As Date = rdr.Item("x_endtime")
                        '20230109 changed to booked type
                        sContent &= """<img src='../_engine/images/pinicon.png' onclick=ShowBookedDesks('" & dtStartTime.ToString("s") & "','" & dtEndTime.ToString("s") & "','" & sRecFloorID & "','" & rdr.Item("x_desk_id") & "','" & rdr.Item("x_bookingtype") & "','" & rdr.Item("x_recurrence") & "',false,true); class='ListMapIcon ListIconColumn'/>"""
                    End If

                ElseIf sListType = "move" And sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    ' A move row shows two icons in one cell: the employee's current desk and the
                    ' requested target desk.
                    Dim sMoveTargetOnClickAttribute = ""
                    Dim sCurrDeskSrc = "../_engine/images/blank.png"
                    Dim sTargetSrc As String
                    ' A pending move locates the employee's present desk by looking it up. Other
                    ' statuses use the old desk stored on the move. The first icon is blank when
                    ' no desk is found.
                    If LCase("" & rdr.Item("x_status")) = "pending" Then
                        Dim sCurDeskID = _Search.GetDeskIDFromEmpID("" & rdr.Item("x_employee_id"), cn)
                        If sCurDeskID <> "" Then
                            sMoveTargetOnClickAttribute = "onclick=ListLocate_Desk('" & sCurDeskID & "');"
                        End If
                        If sCurDeskID <> "" Then sCurrDeskSrc = "../_engine/images/pinicon.png"
                    Else
                        sMoveTargetOnClickAttribute = "onclick=ListLocate_Desk('" & rdr.Item("x_olddesk_id") & "');"
                        If ("" & rdr.Item("x_olddesk_id") <> "") Then
                            sCurrDeskSrc = "../_engine/images/pinicon.png"
                        End If
                    End If

                    Dim sTargetOnClickAttribute = "onclick=ListLocate_Desk('" & rdr.Item("x_desk_id") & "');"
                    ' GetMoveTargetSrc sets sMoveTargetTitle by reference on every call, so the
                    ' title never carries over from the previous row.
                    sTargetSrc = GetMoveTargetSrc(cn, rdr.Item("x_desk_id"), LCase("" & rdr.Item("x_status")), sMoveTargetTitle)

                    sContent &= """"
                    sContent &= "<img src='" & sCurrDeskSrc & "' " & sMoveTargetOnClickAttribute & " class='ListMapIcon ListIconColumn' title='Current Desk'/>"
                    sContent &= "<img src='" & sTargetSrc & "' " & sTargetOnClickAttribute & " class='ListMapIcon ListIconColumn' title='" & sMoveTargetTitle & "'/>"
                    sContent &= """"

                ElseIf LCase(Left(sRecFloorID, 1)) = "m" Then
                    ' Any row reaching this point whose floor id starts with "m" in either case,
                    ' such as a "map_" prefixed id, gets the map icon and an employee locate call.
                    sContent &= """<img src='../_engine/images/mapicon.png' onclick=ListLocate_Emp('" & sListItemID & "'); class='ListMapIcon ListIconColumn' title='Show Location'/>"""
                ElseIf sRecFloorID <> "" And sRecFloorID <> "-1" Then
                    sContent &= """<img src='../_engine/images/pinicon.png' onclick=ListLocate_Emp('" & sListItemID & "'); class='ListMapIcon ListIconColumn' title='Show Location'/>"""
                ElseIf sListType = "employee" And Array_BookingEmpID.IndexOf(sListItemID) > -1 Then
                    ' The booking id is taken from the same index as the employee id.
                    ' GetEmpListBookings always adds to both lists together, which keeps them
                    ' aligned.
                    sContent &= """<img src='../_engine/images/calendaricon.png' onclick=sethash('bookingpanel_" & Array_BookingID(Array_BookingEmpID.IndexOf(sListItemID)) & "'); class='ListMapIcon ListIconColumn' title='Show Location'/>"""
                Else
                    sContent &= """<img src='../_engine/images/blank.png' class='ListMapIcon'/>"""

                End If

                ' END THE RECORD ROW
                sContent &= "],"
            End If

        End While

        ' CLOSE THE DATA BLOCK
        rdr.Close()
        ' The reader is closed before the command is disposed and the connection closed.
        cmd.Dispose()
        cn.Close()

        ' Remove trailing comma from last record row and end the json statement
        If Microsoft.VisualBasic.Right(sContent, 1) = "," Then sContent = Microsoft.VisualBasic.Left(sContent, Len(sContent) - 1)
        ' After the trailing comma of the last row is removed, the array is closed. With no rows
        ' nothing is trimmed and the output is {"data": []}.
        sContent &= "]"
        sContent &= "}"

        ' SEND BACK LIST RESULT
        Response.Clear()
        Response.Write(sContent)
        ' Response.End stops the page here, so only the JSON reaches the client.
        Response.End()


    End Sub

    ''' <summary>
    ''' Parses x_requestrec as "&lt;type&gt;_&lt;id&gt;" around the first underscore. For "desk_42",
    ''' IndexOf gives 4, so Mid from position 6 yields "42" and Mid(1, 4) yields "desk". An empty
    ''' value or an unrecognised type leaves the return value unset. A value with no underscore
    ''' makes the type Mid call receive a length of -1, which raises an exception.
    ''' </summary>
    Function GetRequestLocateScript(MyReader)

        Dim sRequestFor As String = "" & MyReader.item("x_requestrec")

        If sRequestFor <> "" Then
            Dim RecID As String = Mid(sRequestFor, sRequestFor.IndexOf("_") + 2)
            Dim RecType As String = LCase(Mid(sRequestFor, 1, sRequestFor.IndexOf("_")))
            If LCase(RecType) = "employee" Then
                GetRequestLocateScript = "onclick=ListLocate_Emp('" & RecID & "');"
            ElseIf LCase(RecType) = "desk" Then
                GetRequestLocateScript = "onclick=ListLocate_Desk('" & RecID & "');"
            ElseIf LCase(RecType) = "asset" Then
                GetRequestLocateScript = "onclick=ListLocate_Asset('" & RecID & "');"
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the editmap icon cell with four images whose visibility depends on where the record
    ''' sits relative to the floor being edited. On the same floor, Locate and Remove are shown. On
    ''' another floor, Add is shown, and OnFloor is shown too unless the record's floor is "-1". For
    ''' example, a record on floor "F2" viewed from "F1" shows Add and OnFloor. Name fields and the
    ''' marker image depend on the marker type.
    ''' </summary>
    Function GetListMapIcons(ByVal sEditMapType As String, ByVal sRecid As String, ByVal sFloorid As String, ByVal sCurrentFloorID As String, MyReader As Object, ByVal sRootPath As String, ByVal sProjectName As String, ByVal sNoCache As String) As String

        Dim AddStyle As String = "display:none"
        Dim RemoveStyle As String = "display:none"
        Dim LocateStyle As String = "display:none"
        Dim OnFloorStyle As String = "display:none"
        Dim sMarkerImagePath As String = ""
        Dim sRecType As String = ""

        If sFloorid = sCurrentFloorID Then LocateStyle = ""
        If sFloorid <> sCurrentFloorID And sFloorid <> "-1" Then OnFloorStyle = ""
        If sFloorid = sCurrentFloorID Then RemoveStyle = ""
        If sFloorid <> sCurrentFloorID Then AddStyle = ""

        Dim sX As String
        Dim sY As String
        Dim sOnclick As String
        If sEditMapType = "employeemarker" Then
            sX = "" & MyReader.item("x_firstname")
            sY = "" & MyReader.item("x_lastname")
            sRecType = "employee"
            ' Chr(92) & Chr(34) writes \" into the JSON, which becomes the quote around the
            ' onclick attribute once the JSON is parsed.
            sOnclick = "onclick=" & Chr(92) & Chr(34) & "ListLocate_Emp('" & sRecid & "')" & Chr(92) & Chr(34)
            ' The default image URL carries the no-cache value and an ID suffix. It is replaced by
            ' the record's own picture when that file exists under the project's images folder.
            sMarkerImagePath = "../_engine/images/defaultprofilepic.png?" & sNoCache & "ID" & sRecid & "employee"
            If System.IO.File.Exists(sRootPath & sProjectName & "\images\" & sRecid & ".jpg") Then
                sMarkerImagePath = "images/" & sRecid & ".jpg?" & sNoCache & "ID" & sRecid & "employee"
            End If
        ElseIf sEditMapType = "assetmarker" Then
            sX = "" & MyReader.item("x_name")
            sY = ""
            sRecType = "asset"
            sOnclick = "onclick=" & Chr(92) & Chr(34) & "ListLocate_Asset('" & sRecid & "')" & Chr(92) & Chr(34)
            sMarkerImagePath = "../_engine/images/defaultassetpic.png?" & sNoCache & "ID" & sRecid & "asset"
            If System.IO.File.Exists(sRootPath & sProjectName & "\images\asset" & sRecid & ".png") Then
                sMarkerImagePath = "images/asset" & sRecid & ".png?" & sNoCache & "ID" & sRecid & "asset"
            End If
        ElseIf sEditMapType = "deskmarker" Then
            sX = "" & MyReader.item("x_deskname")
            sY = ""
            sRecType = "desk"
            sOnclick = "onclick=" & Chr(92) & Chr(34) & "ListLocate_Desk('" & sRecid & "')" & Chr(92) & Chr(34)
            sMarkerImagePath = "../_engine/images/desk.svg?" & sNoCache & "ID" & sRecid & "desk"
            If System.IO.File.Exists(sRootPath & sProjectName & "\images\desk" & sRecid & ".png") Then
                sMarkerImagePath = "images/desk" & sRecid & ".png?" & sNoCache & "ID" & sRecid & "desk"
            End If
        End If

        ' Values are JavaScript-encoded for the quoted handler arguments, then their backslashes
        ' are doubled so the JSON decode restores single ones. For example, O'Neil becomes
        ' O\'Neil, then O\\'Neil in the JSON, and O\'Neil in the attribute.
        sX = Replace(System.Web.HttpUtility.JavaScriptStringEncode(sX), "\", "\\")
        sY = Replace(System.Web.HttpUtility.JavaScriptStringEncode(sY), "\", "\\")
        ' The whole div is wrapped in quotes so it forms one JSON string cell.
        GetListMapIcons = Chr(34)
        GetListMapIcons &= "<div class='EditMapToggleIcons ListIconColumn'>"

        GetListMapIcons &= "<img class='MapToggleIcon_Add' src='../_engine/images/addpage.png' style='" & AddStyle & "' onclick=" & Chr(92) & Chr(34) & "AddFromListToMap('" & sRecid & "','" & sX & "','" & sY & "','" & sRecType & "','" & sMarkerImagePath & "',this)" & Chr(92) & Chr(34) & "/>"
        GetListMapIcons &= "<img class='MapToggleIcon_Remove' src='../_engine/images/deletepage.png' style='" & RemoveStyle & "' onclick=" & Chr(92) & Chr(34) & "RemoveMarkerFromMap('" & sRecid & "','" & sRecType & "',this)" & Chr(92) & Chr(34) & "/>"
        GetListMapIcons &= "<img class='MapToggleIcon_Locate' src='../_engine/images/pushpin.png' style='margin-left:4px;" & LocateStyle & "' " & sOnclick & "/>"
        GetListMapIcons &= "<img class='MapToggleIcon_OnFloor' src='../_engine/images/onflooricon.png' style='margin-left:4px;" & OnFloorStyle & "'/>"

        GetListMapIcons &= "</div>"
        GetListMapIcons &= Chr(34)

    End Function

    Function GetAssignedDeskBadge() As String

        ' Returns a lock/assigned badge to replace the draggable desk panel when a desk
        ' is assigned to an employee and cannot be moved from the edit floor workspace.
        Dim sPersonSvg As String = "<svg width='11' height='11' viewBox='0 0 24 24' fill='none' stroke='#fff' stroke-width='2.5' stroke-linecap='round' stroke-linejoin='round' style='pointer-events:none;'><path d='M20 21v-2a4 4 0 0 0-4-4H8a4 4 0 0 0-4 4v2'/><circle cx='12' cy='7' r='4'/></svg>"
        Dim sLockSvg As String = "<svg width='9' height='9' viewBox='0 0 24 24' fill='none' stroke='#fff' stroke-width='3' stroke-linecap='round' stroke-linejoin='round' style='pointer-events:none;'><rect x='4' y='11' width='16' height='10' rx='2'/><path d='M8 11V7a4 4 0 0 1 8 0v4'/></svg>"

        GetAssignedDeskBadge = Chr(34)
        ' The badge reuses the dragpanel class alongside assignedpanel. It holds no record data,
        ' so nothing needs escaping.
        GetAssignedDeskBadge &= "<div class='dragpanel assignedpanel' data-tip='Desk assigned &mdash; cannot be moved'>"
        GetAssignedDeskBadge &= sPersonSvg & sLockSvg
        GetAssignedDeskBadge &= "</div>"
        GetAssignedDeskBadge &= Chr(34)

    End Function

    ''' <summary>
    ''' Builds a draggable panel for editfloor lists. The panel's class and tooltip depend on the
    ''' record's placement. A floor id with the "map_" prefix means on a map: the name is looked up
    ''' by the id after the prefix, then by the full value. Any other id except "" and "-1" means on
    ''' a floor. Otherwise the record is not placed. For example, "map_abc" first looks up "abc".
    ''' Every panel field is then emitted as an f_&lt;name&gt; attribute for client-side drag code.
    ''' </summary>
    Function GetListDragPanel(ByVal sEditPanelType As String, ByVal sRecid As String, ByVal sFloorid As String, ByVal PanelFields_Name As ArrayList, ByVal MyReader As Object, ByVal sRootPath As String, ByVal sProjectName As String, Optional ByVal FloorNames As Dictionary(Of String, String) = Nothing) As String

        Dim sAltClass As String = ""

        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sLocationLabel As String = ""

        If LCase(Left(sFloorid, 4)) = "map_" Then
            sAltClass = " onMap"
            ' Bare UID — look up by both bare ID and full value
            Dim bareUID As String = Mid(sFloorid, 5)
            Dim sMapFloorName As String = ""
            If FloorNames IsNot Nothing Then
                If FloorNames.ContainsKey(bareUID) Then
                    sMapFloorName = FloorNames(bareUID)
                End If
            End If
            If sMapFloorName = "" AndAlso FloorNames IsNot Nothing AndAlso FloorNames.ContainsKey(sFloorid) Then
                sMapFloorName = FloorNames(sFloorid)
            End If
            If sMapFloorName <> "" Then
                sLocationLabel = "On Map: " & sMapFloorName
            Else
                sLocationLabel = "On Map"
            End If
        ElseIf sFloorid <> "" And sFloorid <> "-1" Then
            sAltClass = " onFloor"
            Dim floorNameKey As String = sFloorid
            Dim sFloorName As String = ""
            If FloorNames IsNot Nothing Then
                If FloorNames.ContainsKey(floorNameKey) Then sFloorName = FloorNames(floorNameKey)
            End If
            If sFloorName <> "" Then
                sLocationLabel = "On Floor: " & sFloorName
            Else
                sLocationLabel = "On Floor"
            End If
        Else
            sAltClass = ""
            sLocationLabel = "Not placed"
        End If
        ' Escape single quotes so they don't break the HTML attribute
        sLocationLabel = Replace(sLocationLabel, "'", "&#39;")

        ' SVG: 6-dot drag grabber (pure white)
        Dim sDotSvg As String = "<svg width='8' height='12' viewBox='0 0 8 12' style='pointer-events:none;'><circle cx='2' cy='2' r='1.3' fill='#fff'/><circle cx='6' cy='2' r='1.3' fill='#fff'/><circle cx='2' cy='6' r='1.3' fill='#fff'/><circle cx='6' cy='6' r='1.3' fill='#fff'/><circle cx='2' cy='10' r='1.3' fill='#fff'/><circle cx='6' cy='10' r='1.3' fill='#fff'/></svg>"

        ' SVG: state badge (pure white)
        Dim sBadgeSvg As String
        ' The badge is chosen from the exact class strings assigned above, so changing those
        ' strings also changes which badge appears.
        If sAltClass = " onFloor" Then
            ' Map pin badge
            sBadgeSvg = "<svg width='10' height='10' viewBox='0 0 24 24' fill='none' stroke='#fff' stroke-width='3' stroke-linecap='round' stroke-linejoin='round' style='pointer-events:none;'><path d='M21 10c0 7-9 13-9 13s-9-6-9-13a9 9 0 0 1 18 0z'/><circle cx='12' cy='10' r='3'/></svg>"
        ElseIf sAltClass = " onMap" Then
            ' Globe badge
            sBadgeSvg = "<svg width='10' height='10' viewBox='0 0 24 24' fill='none' stroke='#fff' stroke-width='3' stroke-linecap='round' stroke-linejoin='round' style='pointer-events:none;'><circle cx='12' cy='12' r='10'/><line x1='2' y1='12' x2='22' y2='12'/><path d='M12 2a15.3 15.3 0 0 1 4 10 15.3 15.3 0 0 1-4 10 15.3 15.3 0 0 1-4-10 15.3 15.3 0 0 1 4-10z'/></svg>"
        Else
            ' Em-dash badge (not placed)
            sBadgeSvg = "<span style='font-size:10px'>—</span>"
        End If

        Dim sFieldOutput As String
        GetListDragPanel = Chr(34)
        ' The opening tag is left open so the field attributes can be appended inside it. It is
        ' closed after the loop.
        GetListDragPanel &= "<div class='dragpanel" & sAltClass & "' recid='" & sRecid & "' data-tip='" & sLocationLabel & "' "

        ' ##########################
        ' BUILD THE FIELD LIST
        ' ########################## 
        Dim i As Integer
        ' PanelFields_Name is the list filled by GetListSQL through GetPanelThemeFields. Attribute
        ' names are lowercased.
        For i = 0 To PanelFields_Name.Count - 1
            sFieldName = LCase(PanelFields_Name(i))

            If sFieldName = "picture" And sEditPanelType = "employeepanel" Then
                ' Picture fields hold "True" or "False", the string form of File.Exists, rather
                ' than image data.
                sFieldValue = File.Exists(sRootPath & sProjectName & "\images\" & sRecid & ".jpg")
            ElseIf sFieldName = "picture" And sEditPanelType = "assetpanel" Then
                sFieldValue = File.Exists(sRootPath & sProjectName & "\images\asset" & sRecid & ".png")
            ElseIf sFieldName = "picture" And sEditPanelType = "deskpanel" Then
                sFieldValue = File.Exists(sRootPath & sProjectName & "\images\desk" & sRecid & ".png")
            ElseIf sFieldName = "deskname" And sEditPanelType = "employeepanel" Then
                ' An employee's deskname attribute is always empty. GetListSQL never selects
                ' deskname for editfloor employee lists.
                sFieldValue = ""
            Else
                Try
                    ' Other fields are read from their x_ alias. A missing column raises an
                    ' exception that is caught and produces an empty attribute.
                    sFieldValue = "" & MyReader.Item("x_" & sFieldName)
                Catch
                    sFieldValue = ""
                End Try
            End If
            ' Backslashes and double quotes are escaped for the JSON string, and single quotes
            ' become &#39; for the single-quoted attribute. For example, 5" becomes 5\" in the
            ' JSON.
            sFieldValue = Replace(sFieldValue, Chr(92), Chr(92) & Chr(92))
            sFieldValue = Replace(sFieldValue, Chr(34), Chr(92) & Chr(34))
            sFieldValue = Replace(sFieldValue, "'", "&#39;")
            sFieldOutput = "f_" & sFieldName & "='" & sFieldValue & "' "
            GetListDragPanel &= sFieldOutput
        Next

        GetListDragPanel &= ">" & sDotSvg & sBadgeSvg & "</div>"
        GetListDragPanel &= Chr(34)

    End Function

    ''' <summary>
    ''' Rows are hidden only when the id is one of the admin, user or public accounts, the list is
    ''' an employee list, and the user lacks Manage_Employees. Every other row is shown.
    ''' </summary>
    Function ShowListRow(ByVal sProjectName As String, ByVal sListType As String, ByVal sRecID As String) As Boolean

        ShowListRow = True

        ' IF CURRENT USER OT THEN DONT ADD TO EMPLOYEE LIST
        If sRecID = "admin" Or sRecID = "user" Or sRecID = "public" Then
            If Session(sProjectName & "_Permissions").Manage_Employees = False And sListType = "employee" Then
                ShowListRow = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Appends every non-empty desk_id found on _Employees to the supplied list without clearing it
    ''' first. Callers look desks up with IndexOf.
    ''' </summary>
    Sub GetDesksAssignedArray(ByVal cn As Object, ByRef sDesksAssigned_Deskid As ArrayList)

        ' sDesksAssigned_Deskid - Returned array of list of all desks currently inuse

        '################################################################################
        '#CMDx
        '################################################################################
        Dim sSQL As String = "SELECT Id, Desk_id FROM _Employees WHERE (Desk_id IS NOT NULL) AND (NOT (Desk_id = ''))"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL

        Dim rdr As Object = cmd.ExecuteReader()
        While rdr.Read()
            sDesksAssigned_Deskid.Add(rdr.Item("desk_id"))
        End While

        rdr.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Collects, for each employee, one booking that falls within the window from dtStart to dtEnd.
    ''' Recurring bookings are checked first, then single bookings. An employee already found is
    ''' skipped, so the first booking seen wins. Employee ids and booking ids are added in pairs to
    ''' the two lists, keeping equal indexes aligned.
    ''' </summary>
    Sub GetEmpListBookings(ByVal cn As Object, ByRef Array_BookingEmpID As ArrayList, ByRef Array_BookingID As ArrayList, dtStart As Date, dtEnd As Date)

        'Array_BookingID - Returned array of list of  booking_ids corresponding to Array_BookingEmpID
        'Array_BookingEmpID - Returned array of list of employees currently engaged in a booking
        '################################################################################
        '#CMDx
        '################################################################################
        Dim sStartDate As String = dtStart.ToString("yyyy-MM-dd")
        ' The bounds are compared in SQL as yyyy-MM-dd strings, a form whose text order matches
        ' date order.
        Dim sEndDate As String = dtEnd.ToString("yyyy-MM-dd")
        Dim sSQL As String
        Dim cmd As Object
        Dim sEmpID As String

        '################################################################################
        '#BOOKINGS - GET RECURRING BOOKING LIST
        '################################################################################
        sSQL = "Select starttime, booking_id, employee_id, recurrence, recurrence_type, recurrence_start, recurrence_end, recurrence_exceptions FROM _Bookings WHERE BookingType = 'recurrence'"
        ' An empty or NULL recurrence start or end counts as open, so such bookings always pass
        ' that side of the filter.
        sSQL &= " AND (recurrence_start = '' OR recurrence_start IS NULL OR recurrence_start <= @enddate)"
        sSQL &= " AND (recurrence_end = '' OR recurrence_end IS NULL OR recurrence_end >= @startdate)"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@startdate", sStartDate)
        cmd.Parameters.AddWithValue("@enddate", sEndDate)
        Dim rdr As Object = cmd.ExecuteReader()

        While rdr.Read()
            Dim sRecurring As String = "" & rdr.Item("recurrence")
            Dim sRecurrenceType As String = "" & rdr.Item("recurrence_type")
            Dim sRecurStart As String = "" & rdr.Item("recurrence_start")
            Dim sRecurEnd As String = "" & rdr.Item("recurrence_end")
            Dim sRecurExceptions As String = "" & rdr.Item("recurrence_exceptions")
            ' A booking with no recurrence type is evaluated as weekly.
            If sRecurrenceType = "" Then sRecurrenceType = "weekly"
            Dim bRecurMatches As Boolean = False
            Dim dtCheck As Date = dtStart
            ' Each day from dtStart to dtEnd inclusive is tested, stopping at the first match. A
            ' three-day window makes at most three DoesRecurMatchDate calls. If dtEnd is earlier
            ' than dtStart, nothing is tested and the booking is skipped.
            While dtCheck <= dtEnd AndAlso Not bRecurMatches
                If _Asset.DoesRecurMatchDate(dtCheck, sRecurring, sRecurrenceType, sRecurStart, sRecurEnd, sRecurExceptions) Then
                    bRecurMatches = True
                End If
                dtCheck = dtCheck.AddDays(1)
            End While
            If bRecurMatches Then
                sEmpID = "" & rdr.Item("employee_id")
                ' Only an employee's first matching booking is recorded, keeping both lists the
                ' same length.
                If Array_BookingEmpID.IndexOf(sEmpID) = -1 Then
                    Array_BookingEmpID.Add("" & rdr.Item("employee_id"))
                    Array_BookingID.Add("" & rdr.Item("booking_id"))
                End If
            End If
        End While

        rdr.Close()
        cmd.Dispose()

        '################################################################################
        '#BOOKINGS - GET SINGLE DAY BOOKING LIST
        '################################################################################
        sSQL = "Select starttime, booking_id, employee_id FROM _Bookings WHERE (NOT (BookingType = 'recurrence')) AND (EndTime > @starttime) AND (StartTime < @endtime) ORDER BY StartTime"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@starttime", dtStart)
        ' The upper bound is the day after dtEnd, so bookings during the last selected day overlap
        ' the window. The lower bound is passed as a Date, while the upper bound is passed as a
        ' string.
        cmd.Parameters.AddWithValue("@endtime", dtEnd.AddDays(1).ToString("yyyy-MM-dd"))
        rdr = cmd.ExecuteReader()

        ' Results are ordered by StartTime, so the earliest single booking is kept unless a
        ' recurring booking was already recorded for that employee.
        While rdr.Read() = True
            sEmpID = "" & rdr.Item("employee_id")
            If Array_BookingEmpID.IndexOf(sEmpID) = -1 Then
                Array_BookingEmpID.Add("" & rdr.Item("employee_id"))
                Array_BookingID.Add("" & rdr.Item("booking_id"))
            End If
        End While

        rdr.Close()
        cmd.Dispose()


    End Sub

    ''' <summary>
    ''' Returns the target-desk image and sets the tooltip by reference. Denied moves skip the query
    ''' entirely. Otherwise the desk counts as occupied when any employee row carries that desk id.
    ''' </summary>
    Function GetMoveTargetSrc(ByVal cn As Object, ByVal sDeskID As String, ByVal sStatus As String, ByRef sMoveTargetTitle As String) As String

        Dim sSQL
        If LCase(sStatus) = "denied" Then
            ' Do not look for existing move requests if move status is denied
            sMoveTargetTitle = "New Desk (Denied)"
            GetMoveTargetSrc = "../_engine/images/target_denied.png"
            Exit Function
        End If

        sSQL = "Select * from [_Employees] where [desk_id] = @deskid"
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        Dim rdr = cmd.ExecuteReader()
        ' Only the existence of a first row is checked, and no columns are read.
        If rdr.Read() = True Then

            sMoveTargetTitle = "New Desk (Occupied)"
            GetMoveTargetSrc = "../_engine/images/target_occupied.png"
        Else
            sMoveTargetTitle = "New Desk (Not Occupied)"
            GetMoveTargetSrc = "../_engine/images/target.png"
        End If
        rdr.Close()
        cmd.Dispose()

    End Function

    ''' <summary>
    ''' Finds the floor a list row belongs to. Moves and bookings use their desk's floor. Service
    ''' requests use the floor of the employee, desk or asset named in x_requestrec. Other types
    ''' read x_floor_id directly. The result is "" when no matching record is found.
    ''' </summary>
    Function GetListFloorID(ByVal cn As Object, ByVal MyReader As Object, ByVal sListType As String) As String

        GetListFloorID = ""

        If sListType = "move" Or sListType = "booking" Then
            Dim sDeskID As String = "" & MyReader.Item("x_desk_id")
            Dim sSQL = "Select * from [_Desks] where [desk_id] = @deskid"
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            Dim rdr = cmd.ExecuteReader()
            If rdr.Read() = True Then
                GetListFloorID = "" & rdr.Item("floor_id")
            End If
            rdr.Close()

        ElseIf sListType = "request" Then

            'Service Requests are connected to other records, so they need to lookup their x_floor data
            Dim sRequestFor As String = "" & MyReader.item("x_requestrec")
            Dim sSQL As String = ""
            Dim RecID As String = ""

            If sRequestFor <> "" Then
                ' The record id and type are split around the first underscore, as in
                ' GetRequestLocateScript.
                RecID = Mid(sRequestFor, sRequestFor.IndexOf("_") + 2)
                Dim RecType As String = LCase(Mid(sRequestFor, 1, sRequestFor.IndexOf("_")))

                If LCase(RecType) = "employee" Then
                    sSQL = "Select * from [_Employees] where [id] = @recid"
                ElseIf LCase(RecType) = "desk" Then
                    sSQL = "Select * from [_Desks] where [desk_id] = @recid"
                ElseIf LCase(RecType) = "asset" Then
                    sSQL = "Select * from [_Assets] where [asset_id] = @recid"
                End If

            End If

            ' An unrecognised record type produces no query, and the floor id stays "".
            If sSQL <> "" Then
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@recid", RecID)
                Dim rdr = cmd.ExecuteReader()
                If rdr.Read() = True Then
                    GetListFloorID = "" & rdr.Item("floor_id")
                End If
                rdr.Close()
            End If


        Else
            ' This requires the list SQL to expose x_floor_id. GetListSQL adds it only for
            ' employee, desk and asset lists.
            GetListFloorID = "" & MyReader.Item("x_floor_id")
        End If

    End Function

    ''' <summary>
    ''' Loads a report row by id, maps its type to a list type, and rewrites its SQL. Helper x_
    ''' columns are inserted after every "select " (case-insensitive), so subqueries receive them
    ''' too. Move lists may be filtered to the current user, {username} and {empid} are substituted,
    ''' and the SQL is normalised for the connected database. The result is "Error: List record not
    ''' found." for an unknown id, and nothing at all when the report's SQL is empty.
    ''' </summary>
    Function GetListSQL(ByVal sRootpath As String, ByVal sProjectname As String, ByVal cn As Object, ByVal sListID As String, ByRef sListMode As String, ByVal PanelFields_Name As ArrayList, ByRef sListName As String, ByRef sListType As String)

        ' RETURNS THE SQL FOR LISTDATA

        Dim sListSQL As String = ""

        ' Parameters:
        ' sListID - String: Listid
        ' sListMode - String: Used for special list modes; ex. From maps you can add/remove from lists so listmode = 'editmap'
        ' PanelFields_Name - ArrayList: Returns list of fields or grid columns to be displayed
        ' sListType - String - Listtype ex. employees or desks etc... returned by paramater

        '################################################################################
        '#CMD1 GET LIST RECORD 
        '################################################################################
        Dim sListSQL1 As String
        sListSQL1 = "Select * from [_Reports] where [id] = @listid"
        Dim cmd1 As Object = cn.CreateCommand()
        cmd1.CommandText = sListSQL1
        cmd1.Parameters.AddWithValue("@listid", sListID)
        Dim rdr1 As Object = cmd1.ExecuteReader()

        If rdr1.Read() = True Then
            sListSQL = "" & rdr1.Item("SQL")
            sListName = "" & rdr1.Item("name")
            ' Report types map as follows: list to employee, list_assets to asset, list_desks to
            ' desk, list_moves to move, list_bookings to booking, and list_requests to request.
            ' Any other type leaves sListType unchanged.
            Dim sListTypeCheck As String = LCase("" & rdr1.Item("type"))
            If LCase(sListTypeCheck) = "list" Then
                sListType = "employee"
            ElseIf LCase(sListTypeCheck) = "list_assets" Then
                sListType = "asset"
            ElseIf LCase(sListTypeCheck) = "list_desks" Then
                sListType = "desk"
            ElseIf LCase(sListTypeCheck) = "list_moves" Then
                sListType = "move"
            ElseIf LCase(sListTypeCheck) = "list_bookings" Then
                sListType = "booking"
            ElseIf LCase(sListTypeCheck) = "list_requests" Then
                sListType = "request"
            End If
        Else
            GetListSQL = "Error: List record not found."
            Exit Function
        End If

        ' ############################################################
        ' ADD EXTRA FIELDS NEEDED FOR MAP CONNECTIONS. DATA WILL BE HIDDEN. 
        ' ############################################################
        If sListSQL <> "" Then

            ' Clearing the mode, which is passed by reference, also switches off the editmap and
            ' editfloor behaviour in the caller.
            If Session(sProjectname & "_Permissions").Manage_Employees = False And sListType = "employee" Then sListMode = ""
            If Session(sProjectname & "_Permissions").Manage_Assets = False And sListType = "asset" Then sListMode = ""
            If Session(sProjectname & "_Permissions").Manage_Desks = False And sListType = "desk" Then sListMode = ""

            Dim sXFields As String = ""
            If sListType = "employee" Then
                ' These aliases are read later by GetListBody, GetListFloorID, GetListMapIcons and
                ' GetRequestLocateScript. Each one ends with ", " so it can sit in front of the
                ' report's own column list.
                sXFields &= "[_employees].[id] as x_id, "
                sXFields &= "[_employees].[desk_id] as x_desk_id, "
                sXFields &= "[_employees].[floor_id] as x_floor_id, "
                sXFields &= "[_employees].[username] as x_username, "
                sXFields &= "[_employees].[firstname] as x_firstname, "
                sXFields &= "[_employees].[lastname] as x_lastname, "

            ElseIf sListType = "desk" Then
                sXFields &= "[_desks].[desk_id] as x_id, "
                sXFields &= "[_desks].[deskname] as x_deskname, "
                sXFields &= "[_desks].[floor_id] as x_floor_id, "

            ElseIf sListType = "asset" Then
                sXFields &= "[_assets].[asset_id] as x_id, "
                sXFields &= "[_assets].[name] as x_name, "
                sXFields &= "[_assets].[floor_id] as x_floor_id, "

            ElseIf sListType = "move" Then
                sXFields &= "[_moves].[move_id] as x_id, "
                sXFields &= "[_moves].[desk_id] as x_desk_id, "
                sXFields &= "[_moves].[olddesk_id] as x_olddesk_id, "
                sXFields &= "[_moves].[status] as x_status, "
                sXFields &= "[_moves].[employee_id] as x_employee_id, "

            ElseIf sListType = "booking" Then
                sXFields &= "[_bookings].[booking_id] as x_id, "
                sXFields &= "[_bookings].[desk_id] as x_desk_id, "
                sXFields &= "[_bookings].[starttime] as x_starttime, "
                sXFields &= "[_bookings].[endtime] as x_endtime, "
                sXFields &= "[_bookings].[bookingtype] as x_bookingtype, "
                sXFields &= "[_bookings].[recurrence] as x_recurrence, "
                sXFields &= "[_bookings].[recurrence_type] as x_recurrence_type, "
                sXFields &= "[_bookings].[recurrence_start] as x_recurrence_start, "
                sXFields &= "[_bookings].[recurrence_end] as x_recurrence_end, "

            ElseIf sListType = "request" Then
                sXFields &= "[_servicerequests].[request_id] as x_id, "
                sXFields &= "[_servicerequests].[requestrec] as x_requestrec, "

            End If

            'RETURNS PANEL FIELD NAME OF TABLE LIST
            'sFieldsList returns field names of the table
            'panelfields_list returns a list of field names from the table based on 'maxpanelfields' property
            Dim sFieldsList As New ArrayList  'Fields in the result are taken
            Dim panelfields_list As New ArrayList 'Fields in result that are taken based on maxpanelfields settings
            ' GetPanelThemeFields fills PanelFields_Name. GetListDragPanel later walks the same
            ' list.
            _Asset.GetPanelThemeFields(sListMode, sListType, sRootpath, sProjectname, PanelFields_Name, sFieldsList, panelfields_list, cn, Page, Nothing, False)

            Dim i As Integer
            Dim sCurrFld As String

            For i = 0 To PanelFields_Name.Count - 1
                ' In editfloor mode for employee, asset and desk lists, each panel field not
                ' already present is added as a quoted x_ alias. Picture is skipped, and so is
                ' deskname for employees. For example, an asset panel field "name" is skipped
                ' because "x_name, " is already there.
                sCurrFld = "x_" & PanelFields_Name(i)  'We give all the custom fields an x_ prefix to make it easier to separate from regular fields

                ' CHECK THAT VALUE DOESNT EXIST
                If InStr(sXFields, sCurrFld & ",", CompareMethod.Text) = 0 AndAlso InStr(sXFields, sCurrFld & Chr(34), CompareMethod.Text) = 0 Then

                    ' INCLUDE IMAGE ON EDITFLOOR LISTS
                    If (sListMode = "editfloor" And sListType = "employee") And LCase(PanelFields_Name(i)) <> "picture" And LCase(PanelFields_Name(i)) <> "deskname" Then
                        sXFields &= "[_employees].[" & PanelFields_Name(i) & "] as " & Chr(34) & "x_" & PanelFields_Name(i) & Chr(34) & ", "

                    ElseIf (sListMode = "editfloor" And sListType = "asset") And LCase(PanelFields_Name(i)) <> "picture" Then
                        sXFields &= "[_assets].[" & PanelFields_Name(i) & "] as " & Chr(34) & "x_" & PanelFields_Name(i) & Chr(34) & ", "

                    ElseIf (sListMode = "editfloor" And sListType = "desk") And LCase(PanelFields_Name(i)) <> "picture" Then
                        sXFields &= "[_desks].[" & PanelFields_Name(i) & "] as " & Chr(34) & "x_" & PanelFields_Name(i) & Chr(34) & ", "
                    End If

                End If
            Next

            '########################
            'LOOK FOR SEARCH FILTERS
            '####################### 

            'allow for cases where a space has been used before the select statement.
            sListSQL = Replace(sListSQL, "select ", "select " & sXFields, 1, -1, Compare:=vbTextCompare)

            'Add a filter for move requests if manage moves role is not enabled to get
            'records related to the user/supervisor/team
            If sListType = "move" And Session(sProjectname & "_Permissions").Manage_Moves = False Then
                ' For users without Manage_Moves, the move list is limited to their own moves.
                ' Quotes in the employee id are doubled, and Nothing becomes "".
                Dim sCurrUsername As String = Session(sProjectname & "_username")
                Dim sCurrEmpId As String = Replace(If(_Employee.GetEmpIDFromUsername(sCurrUsername, cn), ""), "'", "''")
                Dim sFilter As String = " where [_moves].[employee_id] = '" & sCurrEmpId & "' "

                ' When no employee id is found, the filter still compares employee_id with an
                ' empty string.
                If sCurrEmpId <> "" Then
                    ' Treat any unauthenticated requests as the public user
                    If LCase(Trim(If(sCurrUsername, ""))) <> "public" Then
                        ' Moves of directly supervised employees are added only for non-public
                        ' users who either have Approve_Team_Moves or belong to a project with
                        ' team approvals enabled.
                        If Session(sProjectname & "_Permissions").Approve_Team_Moves = True OrElse _Employee.TeamApprovalsEnabled(cn) Then
                            sFilter = " where ([_moves].[employee_id] = '" & sCurrEmpId & "' OR [_moves].[employee_id] IN (SELECT [id] FROM [_Employees] WHERE [sys_supervisor_id] = '" & sCurrEmpId & "')) "
                        End If
                    End If
                End If

                ' The filter text is handed to AddSqlFilter, which merges it into the list SQL.
                sListSQL = _Misc.AddSqlFilter(sListSQL, sFilter)
            End If

            ' Placeholders are replaced case-insensitively, with single quotes doubled inside the
            ' substituted values.
            sListSQL = Replace(sListSQL, "{username}", Replace(CStr(Session(sProjectname & "_username")), "'", "''"), 1, -1, Compare:=vbTextCompare)
            sListSQL = Replace(sListSQL, "{empid}", Replace(_Employee.GetEmpIDFromUsername(CStr(Session(sProjectname & "_username")), cn), "'", "''"), 1, -1, Compare:=vbTextCompare)

            '##############################################################################
            ' NORMALIZE LISTSQL W/ CORRECT SYNTAX IF WE ARE WORKING WITH A DIFFERENT DATABASE TYPE
            '##############################################################################    
            sListSQL = _Misc.NormalizeSQLForSQLite(sListSQL, cn)
            ' Both normalisers run in turn, each given cn.
            sListSQL = _Misc.NormalizeSQLForSQLServer(sListSQL, cn)

            ' The return value is set only when the report SQL is not empty.
            GetListSQL = sListSQL

        End If

    End Function

    ''' <summary>
    ''' Creates a new list from posted fields. A non-empty lock message or a blank name makes it
    ''' exit without writing any response. A user without Edit_Side_Menu gets an error message
    ''' instead. On success a row is inserted into _Reports with a new unique id, the action is
    ''' recorded, and the new id is sent back as the whole response.
    ''' </summary>
    Sub AddList()

        Dim cn, sSQL
        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sNewList_Name As String = Request.Form("listname")
        Dim sNewList_ID As String
        ' Request.Unvalidated skips ASP.NET request validation, so SQL text containing characters
        ' such as < is not rejected.
        Dim sNewList_SQL As String = Request.Unvalidated.Form("sql")
        Dim sNewList_Type As String = Request.Form("listtype")

        If _Misc.GetLockMsg(sRootPath, sProjectName) <> "" Then Exit Sub
        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("Error: Access Denied. User must have Edit Side Menu permission.")
            Response.End()
            Exit Sub
        End If
        If Trim(sNewList_Name) = "" Then Exit Sub

        ' GET UNIQUE ID
        sNewList_ID = _Misc.GetUniqueID()

        _Misc.opendb(cn, sRootPath, sProjectName)
        ' The list name is used twice, as both the name and the description of the new row.
        sSQL = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) SELECT @newlistid, @listname, @listtype, @listname, @listsql"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@newlistid", sNewList_ID)
        cmd.Parameters.AddWithValue("@listname", sNewList_Name)
        cmd.Parameters.AddWithValue("@listtype", sNewList_Type)
        cmd.Parameters.AddWithValue("@listsql", sNewList_SQL)
        cmd.ExecuteNonQuery()

        ' RECORD CHANGES
        _Misc.RecordAction(sProjectName, cn, "Add List", "Added List: '" & sNewList_Name & "'", Request, Session)
        ' The connection is closed after the action is recorded, since RecordAction is given cn.
        cn.close()

        ' SEND BACK LIST RESULT
        Response.Clear()
        ' The response body is only the new id, which the client can use to refer to the list.
        Response.Write(sNewList_ID)
        Response.End()

    End Sub

End Class
