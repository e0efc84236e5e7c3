' Builds HTML fragments for a detail page. It covers a booking's recurrence (as a read-only line
' or as an editor), an employee's recurring bookings, the assets assigned to that employee, and
' service request counts grouped by status. Each database-backed function takes its connection or
' reader as Object and uses late binding (CreateCommand, Parameters.AddWithValue, ExecuteReader,
' item). Database text is HTML-encoded before output, and values placed inside inline onclick
' handlers go through JsArg. The functions only return strings and never write to the response
' themselves.
Imports System
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Math
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports System.Web.Configuration
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Collections.Generic

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Produces the recurrence markup for one booking. In "new" mode the AndAlso short-circuits, so
    ''' MyReader is never touched and defaults apply: weekly pattern, no days selected, blocks
    ''' hidden. In any other mode MyReader must already be positioned on a row. "live" returns one
    ''' read-only value div, and every other mode returns the day toggles, monthly input, pattern
    ''' select, date inputs and exception count.
    ''' </summary>
    Function GetBookingRecurValue(ByVal sRecID As String, ByVal sMode As String, ByVal MyReader As Object) As String

        Dim asDays As New List(Of String)
        Dim sHTML As String

        Dim sMon As String = ""
        Dim sTue As String = ""
        Dim sWed As String = ""
        Dim sThu As String = ""
        Dim sFri As String = ""
        Dim sSat As String = ""
        Dim sSun As String = ""
        ' Both blocks start hidden and are only revealed for a stored recurrence, so a
        ' non-recurring booking still gets the editor markup, just invisible.
        Dim sBoxDisp As String = "style=""display:none"""
        Dim sValueDisp As String = "style=""display:none"""

        Dim sRecurType As String = ""
        Dim sRecurStart As String = ""
        Dim sRecurEnd As String = ""
        Dim sRecurExceptions As String = ""
        Dim sRecurDays As String = ""
        Dim sMonthDayNumber As String = ""

        ' In VB, concatenating with "" turns DBNull into an empty string, so null columns compare
        ' as "" here and below.
        If (sMode <> "new" AndAlso "" & MyReader.item("bookingtype") = "recurrence") Then

            ' The recurrence column is split on commas with no trimming, so "Mo,We,Fr" selects
            ' three days, while "Mo, We" leaves " We" unmatched and only Mo is selected.
            sRecurDays = "" & MyReader.item("recurrence")
            Dim asDays2 As List(Of String) = sRecurDays.Split(",").ToList

            Dim sBookDay As String = asDays2(0)
            If (asDays2.IndexOf("Mo") > -1) Then sMon = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("Tu") > -1) Then sTue = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("We") > -1) Then sWed = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("Th") > -1) Then sThu = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("Fr") > -1) Then sFri = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("Sa") > -1) Then sSat = "class=""BookingRecurDay_selected"""
            If (asDays2.IndexOf("Su") > -1) Then sSun = "class=""BookingRecurDay_selected"""
            If ("" & MyReader.item("bookingtype") = "recurrence") Then
                sBoxDisp = ""
                sValueDisp = ""
            End If

            sRecurType = "" & MyReader.item("recurrence_type")
            sRecurStart = "" & MyReader.item("recurrence_start")
            sRecurEnd = "" & MyReader.item("recurrence_end")
            sRecurExceptions = "" & MyReader.item("recurrence_exceptions")

            ' For the monthly pattern the same column holds the day number, so a stored "15"
            ' becomes the value of the day-of-month box; it matches no day code above.
            If (sRecurType = "monthly") Then
                sMonthDayNumber = sRecurDays
            End If

        End If

        ' An empty type (new booking, non-recurring booking or null column) falls back to weekly,
        ' so the select below has an option marked.
        If (sRecurType = "") Then sRecurType = "weekly"

        sHTML = ""
        If (sMode = "live") Then

            ' Live/read-only mode
            Dim sRecurLabel As String = ""
            ' Weekly, and any unrecognised type, gets no prefix, so a weekly booking reads just
            ' "Mo,We".
            If (sRecurType = "biweekly") Then sRecurLabel = "Fortnightly: "
            If (sRecurType = "monthly") Then sRecurLabel = "Monthly: Day "
            If (sRecurType = "weekly") Then sRecurLabel = ""

            Dim sDateRangeLabel As String = ""
            ' With only an end date set the label reads " ( — " plus the end date and ")"; with
            ' only a start it ends in "No end".
            If (sRecurStart <> "" Or sRecurEnd <> "") Then
                sDateRangeLabel = " ("
                If (sRecurStart <> "") Then sDateRangeLabel += HttpUtility.HtmlEncode(sRecurStart)
                sDateRangeLabel += " — "
                If (sRecurEnd <> "") Then sDateRangeLabel += HttpUtility.HtmlEncode(sRecurEnd) Else sDateRangeLabel += "No end"
                sDateRangeLabel += ")"
            End If

            sHTML += "<div class=""value"">" + sRecurLabel + HttpUtility.HtmlEncode(sRecurDays) + sDateRangeLabel + "</div>"
            Return sHTML
        End If

        ' Edit mode
        sHTML += "<div id=""divBookingRecurValue"" class=""BookingRecurWeekdays""  " + sBoxDisp + " fieldname=""recurrence"" data-original-days=""" + HttpUtility.HtmlEncode(sRecurDays) + """>"
        ' Ids number days with Sunday as 0 and Monday as 1, while the display order runs Monday
        ' first, so recurday_0 is emitted last.
        sHTML += "<div id=""recurday_1"" onclick=""BookingRecurDayClick(this)"" " + sMon + ">Mo</div>"
        sHTML += "<div id=""recurday_2"" onclick=""BookingRecurDayClick(this)"" " + sTue + ">Tu</div>"
        sHTML += "<div id=""recurday_3"" onclick=""BookingRecurDayClick(this)"" " + sWed + ">We</div>"
        sHTML += "<div id=""recurday_4"" onclick=""BookingRecurDayClick(this)"" " + sThu + ">Th</div>"
        sHTML += "<div id=""recurday_5"" onclick=""BookingRecurDayClick(this)"" " + sFri + ">Fr</div>"
        sHTML += "<div id=""recurday_6"" onclick=""BookingRecurDayClick(this)"" " + sSat + ">Sa</div>"
        sHTML += "<div id=""recurday_0"" onclick=""BookingRecurDayClick(this)"" " + sSun + ">Su</div>"
        sHTML += "</div>"

        ' Monthly day-of-month input (shown when monthly is selected)
        Dim sMonthDispStyle As String = "style=""display:none"""
        If (sRecurType = "monthly") Then sMonthDispStyle = ""
        ' Visible only for the monthly pattern. Monthly can only come from a loaded recurrence
        ' row, where sBoxDisp is empty; in every other case the first style attribute is
        ' display:none.
        sHTML += "<div id=""divBookingRecurMonthly"" " + sMonthDispStyle + " " + sBoxDisp + ">"
        sHTML += "<label style=""font-size:12px;color:#a8b8c8;margin-right:5px"">Day of month:</label>"
        ' The 1–31 bounds are only browser input hints; the stored value is not range-checked
        ' here.
        sHTML += "<input type=""number"" min=""1"" max=""31"" value=""" + HttpUtility.HtmlEncode(sMonthDayNumber) + """ id=""txtRecurMonthDay"" style=""width:50px;padding:3px 6px;border:1px solid #555D6B;border-radius:3px;font-size:12px;background:#38383e;color:#e2e2e8"" />"
        sHTML += "</div>"

        ' Recurrence type select and date range
        Dim sWeeklySel As String = ""
        Dim sBiweeklySel As String = ""
        Dim sMonthlySel As String = ""

        ' An unrecognised stored type marks no option, and the browser then shows the first one,
        ' Weekly.
        If (sRecurType = "weekly") Then sWeeklySel = " selected"
        If (sRecurType = "biweekly") Then sBiweeklySel = " selected"
        If (sRecurType = "monthly") Then sMonthlySel = " selected"

        sHTML += "<div id=""divRecurOptions"" class=""BookingRecurOptions"" " + sValueDisp + ">"

        ' Pattern type
        sHTML += "<div style=""margin-top:6px"">"
        sHTML += "<label>Pattern:</label>"
        ' The record id sits in a single-quoted JavaScript string inside a double-quoted
        ' attribute, hence JsArg.
        sHTML += "<select fieldname=""recurrence_type"" onchange=""ToggleRecurType('" + JsArg(sRecID) + "')""  style=""font-size:12px;padding:3px 6px;border:1px solid #555D6B;border-radius:3px;margin-left:5px"">"
        sHTML += "<option value=""weekly""" + sWeeklySel + ">Weekly</option>"
        sHTML += "<option value=""biweekly""" + sBiweeklySel + ">Fortnightly</option>"
        sHTML += "<option value=""monthly""" + sMonthlySel + ">Monthly</option>"
        sHTML += "</select>"
        sHTML += "</div>"

        ' Date range
        sHTML += "<div style=""margin-top:4px"">"
        sHTML += "<label>Start:</label>"
        ' A date input only displays a value in yyyy-MM-dd form; the stored string is passed
        ' through with HTML encoding only.
        sHTML += "<input type=""date"" fieldname=""recurrence_start"" value=""" + HttpUtility.HtmlEncode(sRecurStart) + """ style=""font-size:12px;padding:3px 6px;border:1px solid #555D6B;border-radius:3px;margin-left:5px;background:#38383e;color:#e2e2e8;"" />"
        sHTML += "</div>"

        sHTML += "<div style=""margin-top:4px"">"
        sHTML += "<label>End:</label>"
        sHTML += "<input type=""date"" fieldname=""recurrence_end"" value=""" + HttpUtility.HtmlEncode(sRecurEnd) + """ style=""font-size:12px;padding:3px 6px;border:1px solid #555D6B;border-radius:3px;margin-left:5px;background:#38383e;color:#e2e2e8;"" placeholder=""No end date"" />"
        sHTML += "</div>"

        ' Exceptions
        If (sRecurExceptions <> "") Then
            ' Only a count is shown, from a comma split: "x,y,z" gives 3, and a trailing comma
            ' adds an empty entry to the count.
            Dim iCount As Integer = sRecurExceptions.Split(",").Length
            sHTML += "<div style=""margin-top:4px;font-size:11px;color:#a8b8c8"">"
            sHTML += CStr(iCount) + " exception(s)"
            sHTML += "</div>"
        End If

        sHTML += "</div>"
        Return sHTML

    End Function
    ''' <summary>
    ''' Lists every recurrence-type booking for one employee, one fieldrow per booking, with the
    ''' desk name as the label and a link that calls sethash('booking_&lt;id&gt;'). sHTML is never
    ''' initialised, so with no matching rows the function returns Nothing rather than "".
    ''' </summary>
    Function DisplayEmpRecurringBookings(ByVal sEmpid As String, cn As Object) As String

        Dim sHTML As String

        Dim sSQL As String
        Dim cmdTemp As Object
        Dim rsX2 As Object

        Dim sBooking_id As String
        Dim sRecurText As String
        Dim sDeskName As String
        Dim sClick As String

        ' Display any current recurring bookings
        sSQL = "SELECT _Bookings.*, _Desks.deskname FROM _Bookings" +
                " INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id" +
                " WHERE (_Bookings.BookingType = 'recurrence') AND (_Bookings.employee_id = @empid)"

        cmdTemp = cn.CreateCommand()
        cmdTemp.CommandText = sSQL
        cmdTemp.Parameters.AddWithValue("@empid", sEmpid)
        rsX2 = cmdTemp.ExecuteReader()
        Do While rsX2.Read()

            sBooking_id = "" & rsX2.item("booking_id")
            sDeskName = "" & rsX2.item("deskname")

            Dim sRecurType As String = "" & rsX2.item("recurrence_type")
            Dim sRecurStart As String = "" & rsX2.item("recurrence_start")
            Dim sRecurEnd As String = "" & rsX2.item("recurrence_end")
            Dim sRecurDays As String = "" & rsX2.item("recurrence")

            Dim sDateRangeLabel As String = ""
            If (sRecurStart <> "" Or sRecurEnd <> "") Then
                sDateRangeLabel = " <span style=""color:#a8b8c8;font-size:11px"">("
                If (sRecurStart <> "") Then sDateRangeLabel += HttpUtility.HtmlEncode(sRecurStart)
                sDateRangeLabel += "—"
                ' An open end is shown as "∞" here, unlike the "No end" text in the live
                ' recurrence view.
                If (sRecurEnd <> "") Then sDateRangeLabel += HttpUtility.HtmlEncode(sRecurEnd) Else sDateRangeLabel += "∞"
                sDateRangeLabel += ")</span>"
            End If

            ' The recurrence icon floats right inside the link, after the formatted text and date
            ' range.
            sRecurText = _Asset.FormatRecurrenceText(sRecurDays, sRecurType) + sDateRangeLabel + "<img src=""../_engine/images/recurrence.png"" style=""width:14px;height:14px;float:right""/>"

            sClick = "sethash('booking_" & JsArg(sBooking_id) & "');"

            sHTML += "<div class=""fieldrow"">"
            sHTML += "<div class=""label"">" + HttpUtility.HtmlEncode(sDeskName) + "</div>"
            sHTML += "<a href=""javascript:void(0)"" class=""fldValue"" onclick=""" & sClick & """>" + sRecurText + "</a>"
            sHTML += "</div>"

        Loop
        ' The reader is closed before the command is disposed, and both happen only after every
        ' row has been read.
        rsX2.Close()
        cmdTemp.Dispose()

        Return sHTML

    End Function
    ''' <summary>
    ''' Gathers one link per asset owned by the employee, each calling sethash('asset_&lt;id&gt;').
    ''' It wraps them in an "Assigned Assets" row only when at least one exists; otherwise it
    ''' returns Nothing, because sHTML is never assigned.
    ''' </summary>
    Function DisplayAssignedAssets(ByVal sEmpid As String, cn As Object) As String

        Dim sHTML, sListHTML As String

        Dim sSQL As String
        Dim cmdTemp As Object
        Dim rsX2 As Object

        Dim sAssetID As String
        Dim sAssetLabel As String
        Dim sClick As String

        sListHTML = ""
        sSQL = "SELECT asset_id, name FROM _Assets WHERE employee_id = @empid"

        cmdTemp = cn.CreateCommand()
        cmdTemp.CommandText = sSQL
        cmdTemp.Parameters.AddWithValue("@empid", sEmpid)
        rsX2 = cmdTemp.ExecuteReader()
        Do While rsX2.Read()

            sAssetID = "" & rsX2.item("asset_id")
            sAssetLabel = "" & rsX2.item("name")
            sClick = "sethash('asset_" & JsArg(sAssetID) & "');"
            sListHTML += "<a href=""javascript:void(0)"" onclick=""" & sClick & """>" + HttpUtility.HtmlEncode(sAssetLabel) + "</a><br/>"

        Loop
        rsX2.Close()
        cmdTemp.Dispose()

        If (sListHTML <> "") Then
            sHTML += "<div class=""fieldrow"">"
            sHTML += "<div class=""label"">Assigned Assets</div>"
            sHTML += "<div class=""value"">" + sListHTML + "</div>"
            sHTML += "</div>"
        End If

        Return sHTML

    End Function
    ''' <summary>
    ''' Counts service requests by status for the record keyed as form type, underscore and id, so
    ''' form type "asset" with id "42" queries "asset_42". Each status becomes a clickable row
    ''' showing an arrow, the count and the status, followed by an empty hidden div named reqlist1,
    ''' reqlist2 and so on, which the click handler is given to fill.
    ''' </summary>
    Function DisplayServiceRequests(ByVal sRecID As String, ByVal sFormType As String, cn As Object) As String

        Dim sSQL As String
        Dim cmdTemp As Object
        Dim rsX2 As Object
        Dim sResult As String = ""
        Dim sStatuses As String = ""
        Dim sStatus As String
        Dim sClick As String = ""
        Dim n As Integer = 0

        sSQL = "SELECT COUNT(status) AS statuscount, status FROM  _ServiceRequests WHERE (requestrec = @requestrec) GROUP BY status"
        cmdTemp = cn.CreateCommand()
        cmdTemp.CommandText = sSQL
        cmdTemp.Parameters.AddWithValue("@requestrec", sFormType & "_" & sRecID)
        rsX2 = cmdTemp.ExecuteReader()
        Do While rsX2.Read()

            n += 1
            sStatus = "" & rsX2.item("status")
            ' The click passes the raw status, before the "[no status]" substitution below, so a
            ' blank status stays blank in the call.
            sClick = "LoadDetailRequestList('" & JsArg(sFormType) & "', '" & JsArg(sStatus) & "', '" & JsArg(sRecID) & "', 'reqlist" & n & "');"
            sStatuses += "<div onclick=""" & sClick & """ style=""cursor:pointer"">"
            ' The arrow's id is the row's div id plus "_arrow", linking the two through the same
            ' counter n.
            sStatuses += "<svg id=""reqlist" & n & "_arrow"" class=""reqlistimg"" xmlns=""http://www.w3.org/2000/svg"" width=""12"" height=""12"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#a8b8c8"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""margin-right:5px;margin-bottom:2px;vertical-align:middle;""><polyline points=""9 6 15 12 9 18""/></svg>"
            ' Trim means whitespace-only statuses also display as "[no status]", but only in the
            ' visible text.
            If (Trim(sStatus) = "") Then sStatus = "[no status]"
            ' statuscount comes from COUNT, so it is numeric and goes out unencoded.
            sStatuses = sStatuses & rsX2.item("statuscount") & " " & HttpUtility.HtmlEncode(sStatus)
            sStatuses += "</div>"
            sStatuses += "<div id=""reqlist" & n & """ style=""display:none; font-size:12px;""></div>"

        Loop
        rsX2.Close()
        cmdTemp.Dispose()

        ' sResult starts as "", so with no requests the function returns an empty string rather
        ' than Nothing.
        If (n > 0) Then
            sStatuses += "<br/><br/>"
            sResult += "<div class=""fieldrow text"">"
            sResult += "<div class=""fldLabel"">Service Requests</div>"
            sResult += "<div id=""divDetailRequestList"" class=""fldValue nodrag"">" & sStatuses & "</div>"
            sResult += "</div>"
        End If

        Return sResult

    End Function
    ''' <summary>
    ''' Escapes for a JavaScript string literal first, then HTML-encodes, because the result sits
    ''' inside a double-quoted HTML attribute. The browser decodes the entities before the script
    ''' parses the literal, and reversing the two steps would leave entity text in the script.
    ''' </summary>
    Private Function JsArg(ByVal s As String) As String
        Return HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(s))
    End Function
End Class
