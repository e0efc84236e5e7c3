Imports System.Diagnostics.Eventing.Reader
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class DetailForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Reads the desk, floor and date range from the posted parm3 to parm6 fields. It writes its
    ''' HTML into divDetailFormFields instead of the response, and one connection serves every query
    ''' until it is closed at the end.
    ''' </summary>
    Public Sub GetBookingList()
        ' Build the HTML for the Bookings tab of the detail form.
        ' Two queries (one-time bookings in the date range, recurring bookings), both filtered by desk.

        Dim sSQL As String
        Dim cmd As Object
        Dim rsData As Object
        Dim cn As Object
        Dim sOutput As String = ""
        Dim dStartTime As Date
        Dim sBookingTitle As String
        Dim sRequestedBy As String

        Dim sRecurrenceOption As String = "recurrence"
        Dim sDeskID As String = Request.Form("parm3")
        Dim sFloorID As String = Request.Form("parm4")
        ' The posted text is converted to Date by Visual Basic rules, so a value that is not a
        ' date throws here, before the connection is opened.
        Dim sSelectedStart As Date = Request.Form("parm5")
        Dim sSelectedEnd As Date = Request.Form("parm6")

        Dim root As String = _Misc.GetRoot_FromEngine(Me.Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sDatePattern As String = _Misc.GetProjectDatePattern(sProjectName, Me.Session, Me.Request)

        _Misc.opendb(cn, root, sProjectName)

        Dim sDeskName As String = ""

        ' The desk name only decorates the header. A missing row leaves it "", and the header then
        ' reads just "Bookings".
        Dim sSQLDesk As String = "SELECT deskname FROM _Desks WHERE desk_id = @deskid"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQLDesk
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        ' A failed name lookup is swallowed so the booking lists are still built.
        Try
            Dim rsDeskName As Object = cmd.ExecuteScalar()
            If rsDeskName IsNot Nothing Then sDeskName = rsDeskName.ToString()
        Catch
        End Try
        cmd.Dispose()

        sOutput &= "<div class=""ToolsHeader""><div class=""HeadingTitle"">Bookings" & If(sDeskName <> "", " — " & System.Web.HttpUtility.HtmlEncode(sDeskName), "") & "</div></div>"

        Dim iCount As Int32 = 0

        sSQL = "SELECT _Bookings.booking_id, _Bookings.title, _Bookings.StartTime, _Bookings.EndTime, _Bookings.employee_id, _Bookings.employee_name, _Desks.desk_id, _Employees.firstname, _Employees.lastname FROM  _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' This is an overlap test. A booking is listed when it starts on or before the range end
        ' and ends on or after the range start, so with a range of 1 to 7 March a booking from 28
        ' February to 2 March is included. Because the filter uses _Desks columns, bookings with
        ' no matching desk row are excluded even though the join is outer.
        sSQL &= " WHERE (_Bookings.StartTime <= @selectedend) AND (_Desks.floor_id = @floorid) AND (_Desks.desk_id = @deskid) AND (_Bookings.EndTime >= @selectedstart) AND NOT (_Bookings.BookingType = @recurrence)"
        sSQL &= " ORDER BY _Bookings.StartTime"

        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@selectedstart", sSelectedStart)
        cmd.Parameters.AddWithValue("@selectedend", sSelectedEnd)
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        ' A row whose BookingType is NULL fails the NOT test in SQL. It also fails the exact match
        ' in the recurring query, so it appears in neither list.
        cmd.Parameters.AddWithValue("@recurrence", sRecurrenceOption)
        rsData = cmd.ExecuteReader

        Do While rsData.Read()
            dStartTime = rsData.Item("StartTime")
            Dim dEndTime As DateTime = rsData.Item("EndTime")
            sBookingTitle = "" & rsData.Item("title")
            ' The outer join gives NULL names when no employee matches. "" & " " & "" trims to "",
            ' which falls back to the name stored on the booking.
            sRequestedBy = ("" & rsData.Item("firstname") & " " & rsData.Item("lastname")).Trim()
            If sRequestedBy = "" Then sRequestedBy = "" & rsData.Item("employee_name")
            ' For example, 9:05 AM to 1:30 PM becomes "9:05am – 1:30pm". The date itself is shown
            ' separately using the project pattern.
            Dim sTimeRange As String = dStartTime.ToString("h:mm") & LCase(dStartTime.ToString("tt")) & " – " & dEndTime.ToString("h:mm") & LCase(dEndTime.ToString("tt"))
            ' Clicking a row opens that booking in the detail form, passing 'bookinglist' as the
            ' source.
            sOutput &= "<div class=""BookingListRow"" onclick=""ShowDetailForm('" & rsData.Item("booking_id") & "','live', 'booking', false, '', 'bookinglist');"">"
            sOutput &= "<div class=""blr-date"">" & dStartTime.ToString(sDatePattern) & "</div>"
            sOutput &= "<div class=""blr-time"">" & sTimeRange & "</div>"
            ' Names and titles are HTML-encoded. The title is added after a dash only when it is
            ' non-empty.
            sOutput &= "<div class=""blr-detail"">" & System.Web.HttpUtility.HtmlEncode(sRequestedBy) & If(sBookingTitle <> "", " — " & System.Web.HttpUtility.HtmlEncode(sBookingTitle), "") & "</div>"
            sOutput &= "</div>"
            iCount += 1
        Loop
        rsData.Close() : cmd.Dispose()

        ' The count is used only to decide whether to show the empty-list message.
        If iCount = 0 Then
            sOutput &= "<div class=""blr-empty"">No one-time bookings in this date range</div>"
        End If

        sOutput &= "<div class=""ToolsHeader""><div class=""HeadingTitle"">Recurring Bookings</div></div>"

        Dim iRecurCount As Int32 = 0

        sSQL = "SELECT _Bookings.booking_id, _Bookings.title, _Bookings.employee_id, _Bookings.employee_name, _Bookings.recurrence, _Desks.desk_id, _Employees.firstname, _Employees.lastname FROM  _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' This query has no date condition, so every recurring booking on the desk is listed
        ' whatever range was posted. The rows are ordered by first and last name.
        sSQL &= " WHERE (_Desks.floor_id = @floorid) AND (_Desks.desk_id = @deskid) AND (_Bookings.BookingType = @recurrence)"
        sSQL &= " ORDER BY _Employees.firstname, _Employees.lastname"

        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        cmd.Parameters.AddWithValue("@recurrence", sRecurrenceOption)
        rsData = cmd.ExecuteReader

        Do While rsData.Read()
            Dim sEmployeeName As String = ("" & rsData.Item("firstname") & " " & rsData.Item("lastname")).Trim()
            If sEmployeeName = "" Then sEmployeeName = "" & rsData.Item("employee_name")
            Dim sBookingRecurrence As String = "" & rsData.Item("recurrence")
            Dim sBookingTitleRec As String = "" & rsData.Item("title")
            sOutput &= "<div class=""BookingListRow"" onclick=""ShowDetailForm('" & rsData.Item("booking_id") & "','live', 'booking', false, '', 'bookinglist');"">"
            sOutput &= "<div class=""blr-detail"">" & System.Web.HttpUtility.HtmlEncode(sEmployeeName) & If(sBookingTitleRec <> "", " — " & System.Web.HttpUtility.HtmlEncode(sBookingTitleRec), "") & "</div>"
            ' The recurrence text is shown as stored, encoded for HTML.
            sOutput &= "<div class=""blr-recurrence"">" & System.Web.HttpUtility.HtmlEncode(sBookingRecurrence) & "</div>"
            sOutput &= "</div>"
            iRecurCount += 1
        Loop
        If iRecurCount = 0 Then
            sOutput &= "<div class=""blr-empty"">No recurring bookings</div>"
        End If
        rsData.Close() : cmd.Dispose()

        cn.Close()

        ' The list is view-only, so the form's action buttons are hidden.
        divDetailFormButtons.Visible = False

        divDetailFormFields.InnerHtml = sOutput

    End Sub


    ''' <summary>
    ''' Builds a one-line description of a booking in the form "title name, desk, date time". When
    ''' no booking has the id, the function returns Nothing.
    ''' </summary>
    Public Function GetLogBookingTitle(ByVal cn As Object, ByVal sBookingID As String) As String

        Dim sSQL As String = "SELECT * from _Bookings where booking_id = @bookingid"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@bookingid", sBookingID)
        Dim rsData As Object = cmd.ExecuteReader

        Dim sLogTitle As String

        If rsData.Read() = True Then
            ' Each part carries its own separator. When starttime is not a date, the text ends
            ' with the desk name followed by ", ".
            sLogTitle = "" & rsData.Item("title") & " "
            sLogTitle &= _Employee.GetEmpNameFromID("" & rsData.Item("employee_id"), cn) & ", "
            sLogTitle &= _Asset.GetDeskNameFromID(cn, "" & rsData.Item("desk_id")) & ", "
            If IsDate(rsData.Item("starttime")) Then
                Dim dStartTime As Date = rsData.Item("starttime")
                ' The project name comes from the posted form, so the date and time formats depend
                ' on the current request carrying "projectname".
                Dim sProjectName As String = Request.Form("projectname")
                Dim sDatePattern As String = _Misc.GetProjectDatePattern(sProjectName, Me.Session, Me.Request)
                sLogTitle &= dStartTime.ToString(sDatePattern) & " " & LCase(dStartTime.ToString(_Misc.GetProjectTimeFmt(sProjectName, Me.Session)))
            End If
        End If
        rsData.Close() : cmd.Dispose()

        Return sLogTitle

    End Function

    ''' <summary>
    ''' Writes the markup for a desk-picker dialog and ends the request. The table has headers but
    ''' no rows, and the script call at the end receives the form name and the parent value.
    ''' </summary>
    Public Sub BuildPopupDeskList()

        'the popup list (in space allocations) should show a list of desks for the entire site 
        'this avoids any confusion, because if you allocate someone to a desk on a floor they've never been there's a disconnect (floor is blank)

        Dim sHTML As String = ""

        Dim root As String = _Misc.GetRoot_FromEngine(Me.Request)
        Dim projectname As String = Me.Request.Form("projectname")

        Dim sFormName As String = Me.Request.Form("parm1")
        Dim sParentTable As String = Me.Request.Form("parm2")  ' the value of this field in the parent table
        Dim sFieldName As String = Me.Request.Form("parm3")  ' the field name in the parent table (e.g. contact, contact_id)

        sHTML &= "<div Class=""modal-header"">"
        ' The parent value sits in a JavaScript string inside an HTML attribute. It is therefore
        ' JavaScript-encoded first and then attribute-encoded, and reversing that order would let
        ' quotes break out of the string.
        sHTML &= "<select id=""lstPopupDeskList_Floors"" onchange=""ReloadPopupDeskList(this, '" & System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(sParentTable)) & "')"">" & _Asset.GetPopupDeskList_Floors(root, projectname, sFieldName, Me.Page) & "</select>"
        sHTML &= "<svg class=""PopupFormSearchIcon"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""PopupFormSearchToggle('tblPopupDeskList')""><circle cx=""11"" cy=""11"" r=""7""/><line x1=""21"" y1=""21"" x2=""16.65"" y2=""16.65""/></svg>"
        sHTML &= "<Button type=""button"" Class=""close"" onclick=""$('#divPopupDialog').modal('hide');"">&times;</button>"
        sHTML &= "</div>"

        sHTML &= "<div class=""modal-body"">"

        sHTML &= "<table id=""tblPopupDeskList"" Class=""row-border compact"" cellspacing=""0"" style=""width: 100%;"">"
        sHTML &= "<thead>"
        sHTML &= "<tr>"
        sHTML &= "<th>id</th>"
        sHTML &= "<th>Desk</th>"
        sHTML &= "</tr>"
        sHTML &= "</thead>"
        sHTML &= "<tbody>"
        sHTML &= "</tbody>"
        sHTML &= "</table>"

        sHTML &= "</div>"

        ' Inside a script block only JavaScript encoding is applied, because no HTML attribute
        ' surrounds the value.
        sHTML &= "<script>EnablePopupDeskList('" & System.Web.HttpUtility.JavaScriptStringEncode(sFormName) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(sParentTable) & "');</script>"

        ' Hides the table's own filter box, so searching is reached only through the search icon's
        ' toggle.
        sHTML &= "<style>#tblPopupDeskList_filter { display:none }</style>"

        ' Response.End stops the request here, so nothing else is rendered after the dialog
        ' markup.
        Response.Clear()
        Response.Write(sHTML)
        Response.End()

    End Sub

    ''' <summary>
    ''' Builds the same kind of dialog as BuildPopupDeskList, choosing among asset, desk and
    ''' employee targets instead of floors. It takes no field name.
    ''' </summary>
    Public Sub BuildPopupRequestForList()

        Dim sHTML As String = ""

        Dim root As String = _Misc.GetRoot_FromEngine(Me.Request)
        Dim projectname As String = Me.Request.Form("projectname")

        Dim sFormName As String = Me.Request.Form("parm1")
        Dim sParentTable As String = Me.Request.Form("parm2")  ' the value of this field in the parent table

        sHTML &= "<div Class=""modal-header"">"
        ' The three types are fixed in the markup, and Asset is shown first as the initial choice.
        ' Changing the type passes the encoded parent value to ReloadPopupRequestForList.
        sHTML &= "<select id=""lstPopupRequestFor_Type"" onchange=""ReloadPopupRequestForList(this, '" & System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(sParentTable)) & "')""><option>Asset</option><option>Desk</option><option>Employee</option></select>"
        sHTML &= "<svg class=""PopupFormSearchIcon"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""PopupFormSearchToggle('tblPopupRequestForList')""><circle cx=""11"" cy=""11"" r=""7""/><line x1=""21"" y1=""21"" x2=""16.65"" y2=""16.65""/></svg>"
        sHTML &= "<Button type=""button"" Class=""close"" onclick=""$('#divPopupDialog').modal('hide');"">&times;</button>"
        sHTML &= "</div>"

        sHTML &= "<div class=""modal-body"">"

        sHTML &= "<table id=""tblPopupRequestForList"" Class=""row-border compact"" cellspacing=""0"" style=""width: 100%;"">"
        sHTML &= "<thead>"
        sHTML &= "<tr>"
        sHTML &= "<th>id</th>"
        sHTML &= "<th>Name</th>"
        sHTML &= "</tr>"
        sHTML &= "</thead>"
        sHTML &= "<tbody>"
        sHTML &= "</tbody>"
        sHTML &= "</table>"

        sHTML &= "</div>"

        ' Only the form name and the parent value are passed on; the chosen type is read from the
        ' select, not passed here.
        sHTML &= "<script>EnablePopupRequestForList('" & System.Web.HttpUtility.JavaScriptStringEncode(sFormName) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(sParentTable) & "');</script>"

        sHTML &= "<style>#tblPopupRequestForList_filter { display:none }</style>"

        Response.Clear()
        Response.Write(sHTML)
        Response.End()

    End Sub

End Class
