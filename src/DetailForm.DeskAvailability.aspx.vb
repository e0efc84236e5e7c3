' Works out desk availability and booking details for the detail form and builds the HTML
' fragments it shows. GetBookingUnAvailableDesks fills a caller-owned list of blocked desk IDs
' from three sources: one-off bookings, recurring rules and employee desk assignments. The other
' methods turn booking, employee and contents data into markup. Each method receives an open
' connection or reader as a late-bound Object and calls only CreateCommand, ExecuteReader and Item
' on it. Date patterns, time formats and the time zone come from the project settings through
' _Misc, read from the Session and Request.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Drawing
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Math
Imports System.Web.Util
Imports System.Collections.Generic
Partial Public Class DetailForm
    Inherits System.Web.UI.Page


#Region "Get Bookings UnAvailable Desks"

    ''' <summary>
    ''' Appends to the list and never clears it, so the caller must pass a list that already exists.
    ''' The same desk can be added several times. Note that the end date comes before the start date
    ''' in the parameter list.
    ''' </summary>
    Public Sub GetBookingUnAvailableDesks(ByVal cn As Object, ByVal dtSearchDateEnd As Date, ByVal dtSearchDateStart As Date, ByRef sUnAvailDeskIDs As ArrayList)
        ' Keeps one-off bookings that overlap the window. Intervals that only touch are excluded:
        ' a booking from 08:00 to 09:00 does not block a search from 09:00 to 10:00, because
        ' EndTime > 09:00 is false. Recurring rows are left to the second query.
        Dim sSQL As String = "SELECT desk_id FROM _Bookings WHERE (StartTime < @endtime) AND (EndTime > @starttime) AND (BookingType IS NULL OR BookingType <> 'recurrence')"
        Dim cmd1 = cn.CreateCommand()
        cmd1.CommandText = sSQL
        cmd1.Parameters.AddWithValue("@starttime", dtSearchDateStart)
        cmd1.Parameters.AddWithValue("@endtime", dtSearchDateEnd)
        Dim MyReader1
        MyReader1 = cmd1.ExecuteReader()
        While MyReader1.Read()
            sUnAvailDeskIDs.Add(MyReader1.Item("desk_id"))
        End While
        ' Each reader is closed before the next command runs on the same connection.
        MyReader1.Close()
        cmd1.Dispose()
        ' bookings with a recurrence
        Dim sStartDate = dtSearchDateStart.ToString("yyyy-MM-dd")
        Dim sEndDate = dtSearchDateEnd.ToString("yyyy-MM-dd")
        sSQL = "SELECT desk_id, Recurrence, recurrence_type, recurrence_start, recurrence_end, recurrence_exceptions"
        sSQL += " FROM _Bookings WHERE bookingtype = 'recurrence'"
        ' A blank or null bound means the rule is open-ended on that side.
        sSQL += " AND (recurrence_start = '' OR recurrence_start IS NULL OR recurrence_start <= @selectedend)"
        sSQL += " AND (recurrence_end = '' OR recurrence_end IS NULL OR recurrence_end >= @selectedstart)"
        cmd1 = cn.CreateCommand()
        cmd1.CommandText = sSQL
        cmd1.Parameters.AddWithValue("@selectedstart", sStartDate)
        cmd1.Parameters.AddWithValue("@selectedend", sEndDate)
        MyReader1 = cmd1.ExecuteReader()
        While MyReader1.Read()
            ' Concatenating with "" turns DBNull into an empty string, so the checks below only
            ' need to test for "".
            Dim deskid1 As String = "" & MyReader1.Item("desk_id")
            Dim days As String = "" & MyReader1.Item("recurrence")
            Dim recurType As String = "" & MyReader1.Item("recurrence_type")
            Dim startDate As String = "" & MyReader1.Item("recurrence_start")
            Dim endDate As String = "" & MyReader1.Item("recurrence_end")
            Dim exceptions As String = "" & MyReader1.Item("recurrence_exceptions")
            If recurType = "" Then recurType = "weekly"
            Dim exceptionList As List(Of String) = New List(Of String)
            If exceptions <> "" Then
                ' Exceptions are matched by exact text, so each entry must be yyyy-MM-dd with no
                ' surrounding spaces.
                exceptionList = exceptions.Split(",").ToList()
            End If
            ' When the start date is blank or not a date, dtFirstBooking stays Nothing. Biweekly
            ' rules then match every listed weekday.
            Dim dtFirstBooking As Date = Nothing
            If startDate <> "" AndAlso IsDate(startDate) Then dtFirstBooking = CDate(startDate)
            Dim dateHasBooking = False
            Dim dayCounter = dtSearchDateStart
            ' Every day that starts before dtSearchDateEnd is checked. The counter keeps the time
            ' of day of the start, so its date is compared, and a search from Monday 09:00 to
            ' Wednesday 09:00 checks Monday to Wednesday. The loop stops at the first matching day.
            While dayCounter.Date < dtSearchDateEnd AndAlso dateHasBooking = False
                Dim ymd As String = dayCounter.ToString("yyyy-MM-dd")
                If exceptionList.IndexOf(ymd) > -1 Then
                    dayCounter = dayCounter.AddDays(1)
                    Continue While
                End If
                ' These skips keep days outside the rule's own start and end dates from matching,
                ' even though the query already selected the rule.
                If startDate <> "" AndAlso ymd < startDate Then
                    dayCounter = dayCounter.AddDays(1)
                    Continue While
                End If
                If endDate <> "" AndAlso ymd > endDate Then
                    dayCounter = dayCounter.AddDays(1)
                    Continue While
                End If
                If recurType = "weekly" Then
                    Dim days1 As List(Of String) = days.Split(",").ToList()
                    ' Recurrence holds comma-separated day codes, which must equal what
                    ' GetDayCodeFromDate returns for the day.
                    If days1.IndexOf(_Asset.GetDayCodeFromDate(dayCounter)) > -1 Then dateHasBooking = True
                ElseIf recurType = "biweekly" Then
                    Dim days1 As List(Of String) = days.Split(",").ToList()
                    If days1.IndexOf(_Asset.GetDayCodeFromDate(dayCounter)) > -1 Then
                        If dtFirstBooking <> Nothing Then
                            ' dayCounter carries the search start's time of day, but the fraction
                            ' of a day never changes the floor. Example: a rule starting on a
                            ' Monday. A Monday 14 days later gives floor(14.x/7) = 2, which is
                            ' even, so the day is booked. A Monday 7 days later gives 1, which is
                            ' odd, so it is skipped.
                            Dim daysDiff = (dayCounter - dtFirstBooking).TotalDays
                            Dim weeksSinceStart As Integer = CInt(Math.Floor(daysDiff / 7))
                            If weeksSinceStart Mod 2 = 0 Then
                                dateHasBooking = True
                            End If
                        Else
                            dateHasBooking = True  ' rule applies infinitely
                        End If
                    End If
                ElseIf recurType = "monthly" Then
                    ' For monthly rules, Recurrence holds a day-of-month number. Text that does
                    ' not parse, or 0, never matches. Day 31 never matches in shorter months.
                    Dim day1 As Integer = 0
                    Integer.TryParse(days, day1)
                    If day1 > 0 Then
                        If dayCounter.Day = day1 Then dateHasBooking = True
                    End If
                End If
                dayCounter = dayCounter.AddDays(1)
            End While
            ' Each matching rule adds its desk once. A desk with several matching rules appears
            ' once per rule.
            If dateHasBooking = True Then sUnAvailDeskIDs.Add(deskid1)
        End While
        MyReader1.Close()
        cmd1.Dispose()
        ' get all the desks that have assigned employeed
        sSQL = "SELECT Desk_id FROM  _Employees WHERE (NOT (Desk_id IS NULL)) AND (NOT (Desk_id = ''))"
        cmd1 = cn.CreateCommand()
        cmd1.CommandText = sSQL
        MyReader1 = cmd1.ExecuteReader()
        While MyReader1.Read()
            sUnAvailDeskIDs.Add(MyReader1.Item("desk_id"))
        End While
        MyReader1.Close()
        cmd1.Dispose()
    End Sub

#End Region


#Region "Get Upcoming Bookings for Desk"

    ''' <summary>
    ''' Returns up to five bookings for the desk that have not yet ended, in start order, as a
    ''' titled HTML block. Returns an empty string when there are none, or when anything fails,
    ''' because the outer Catch discards the error.
    ''' </summary>
    Public Function GetUpcomingBookingsForDesk(ByVal sDeskID As String, ByVal cn As Object, ByVal sProjectName As String) As String
        Dim sCode As String = ""
        Try
            Dim dtNow As Date = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, _Misc.GetProjectTimeZone(sProjectName, Me.Session))
            ' Now is taken in the project's time zone and passed as text in yyyy-MM-dd HH:mm:ss form for the
            ' comparison with EndTime.
            Dim sNowStr As String = dtNow.ToString("yyyy-MM-dd HH:mm:ss")
            Dim cmd = cn.CreateCommand()
            Dim sSQL As String
            ' SQLite needs LIMIT where SQL Server uses TOP. Both queries return the same columns
            ' in the same order.
            If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
                sSQL = "SELECT b.StartTime, b.EndTime, b.Title, b.employee_name, e.firstname, e.lastname FROM _Bookings b LEFT JOIN _Employees e ON b.employee_id = e.id WHERE b.desk_id = @deskid AND b.EndTime >= @now ORDER BY b.StartTime LIMIT 5"
            Else
                sSQL = "SELECT TOP (5) b.StartTime, b.EndTime, b.Title, b.employee_name, e.firstname, e.lastname FROM _Bookings b LEFT JOIN _Employees e ON b.employee_id = e.id WHERE b.desk_id = @deskid AND b.EndTime >= @now ORDER BY b.StartTime"
            End If
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            cmd.Parameters.AddWithValue("@now", sNowStr)
            Dim myreader = cmd.ExecuteReader()
            Dim iCount As Integer = 0
            Dim sDateFormat As String = _Misc.GetProjectDatePattern(sProjectName, Me.Session, Me.Request)
            Dim sTimeFmt As String = _Misc.GetProjectTimeFmt(sProjectName, Me.Session)
            While myreader.Read()
                ' The wrapper and heading are written only when the first row arrives, so no rows
                ' means no markup. The wrapper is closed after the loop.
                If iCount = 0 Then
                    sCode &= "<div style='margin-top:12px;padding:0 var(--sm-space-md);'>"
                    sCode &= "<div style='font-size:11px;font-weight:600;text-transform:uppercase;letter-spacing:0.3px;color:#a8b8c8;margin-bottom:6px;'>Upcoming Bookings</div>"
                End If
                iCount += 1
                ' The display name falls back in order: the joined employee's first and last name,
                ' then employee_name, then Title, then "Booked".
                Dim empName As String = "" & myreader("firstname") & " " & myreader("lastname")
                empName = empName.Trim()
                If empName = "" Then empName = "" & myreader("employee_name")
                If empName = "" Then empName = "" & myreader("Title")
                If empName = "" Then empName = "Booked"
                Dim bStartTime = "" & myreader("StartTime")
                Dim bEndTime = "" & myreader("EndTime")
                Dim sDateLine As String = bStartTime
                ' If either time fails to parse, the raw StartTime text is shown instead. The
                ' Today and Tomorrow labels compare against the server's DateTime.Today, not
                ' dtNow.
                Try
                    Dim dtStart As DateTime = DateTime.Parse(bStartTime)
                    Dim dtEnd As DateTime = DateTime.Parse(bEndTime)
                    If dtStart.Date = DateTime.Today Then
                        sDateLine = "Today " & LCase(dtStart.ToString(sTimeFmt)) & " - " & LCase(dtEnd.ToString(sTimeFmt))
                    ElseIf dtStart.Date = DateTime.Today.AddDays(1) Then
                        sDateLine = "Tomorrow " & LCase(dtStart.ToString(sTimeFmt)) & " - " & LCase(dtEnd.ToString(sTimeFmt))
                    Else
                        sDateLine = dtStart.ToString(sDateFormat) & " " & LCase(dtStart.ToString(sTimeFmt)) & " - " & LCase(dtEnd.ToString(sTimeFmt))
                    End If
                Catch
                End Try
                sCode &= "<div style='font-size:12px;color:#e2e2e8;padding:4px 0;border-bottom:1px solid #3c3c42;'>"
                ' Both values are HTML-encoded because they come from stored booking data.
                sCode &= "<span style='color:#a8b8c8;'>" & HttpUtility.HtmlEncode(sDateLine) & "</span><br/>"
                sCode &= "<span>" & HttpUtility.HtmlEncode(empName) & "</span>"
                sCode &= "</div>"
            End While
            myreader.Close()
            cmd.Dispose()
            If iCount > 0 Then
                sCode &= "</div>"
            End If
        Catch
        End Try
        Return sCode
    End Function

#End Region


#Region "Get Booking Date"
    ''' <summary>
    ''' Builds the booking date label. In "new" mode the times come from the selected start and end
    ''' text; in every other mode they come from the current reader row. "live" returns only the
    ''' label. Other modes wrap the label in a container with hidden spans that carry the times in
    ''' sortable "s" form for client script.
    ''' </summary>
    Public Function GetBookingDate(ByVal MyReader As Object, ByVal sRecID As String, ByVal sMode As String, ByVal sSelStartTime As String, ByVal sSelEndTime As String) As String
        Dim sCode As String
        Dim sStartDate As String
        Dim sEndDate As String
        Dim sTodayDate As String
        Dim dtStartDateTime As Date
        Dim dtEndDateTime As Date
        Dim sHTML As String = ""
        ' The container starts hidden. It is shown for new bookings and for existing bookings that
        ' are not recurring.
        Dim sDP1Style As String = "style=""display:none"""
        Dim projectname As String = Me.Request.Form("projectname")
        Dim sDateFormat As String = _Misc.GetProjectDatePattern(projectname, Me.Session, Me.Request)   'short date pattern
        Dim sTimeFmt As String = _Misc.GetProjectTimeFmt(projectname, Me.Session)

        ' "Today" is detected by comparing dates formatted with the project pattern, using the
        ' server clock.
        sTodayDate = Now().ToString(sDateFormat)

        If sMode = "new" Then
            dtStartDateTime = CDate(sSelStartTime)
            dtEndDateTime = CDate(sSelEndTime)
            sDP1Style = ""
        Else
            dtStartDateTime = CDate(MyReader.Item("starttime"))
            dtEndDateTime = CDate(MyReader.Item("endtime"))
            If ("" & MyReader.item("bookingtype")) <> "recurrence" Then
                sDP1Style = ""
            End If
        End If
        sStartDate = dtStartDateTime.ToString(sDateFormat)
        sEndDate = dtEndDateTime.ToString(sDateFormat)

        ' An end time of 23:59 on the same formatted day is treated as all day, so a booking from
        ' 09:00 to 23:59 shows only its date.
        If dtEndDateTime.ToString("HH:mm") = "23:59" And sStartDate = sEndDate Then
            ' all day booking
            sCode = sStartDate
            If sTodayDate = sStartDate Then
                sCode = "Today"
            End If
        ElseIf sStartDate = sEndDate Then
            ' single date with times
            sCode = sStartDate
            If sTodayDate = sStartDate Then
                sCode = "Today"
            End If
            sCode &= "<span class='LiveBookingTime'>" & LCase(dtStartDateTime.ToString(sTimeFmt)) & " - " & LCase(dtEndDateTime.ToString(sTimeFmt)) & "</span>"
        Else
            ' multi-day booking
            sCode = sStartDate
            sCode &= "<span class='LiveBookingTime'>" & LCase(dtStartDateTime.ToString(sTimeFmt)) & "</span>"
            sCode &= " - <br>"
            sCode &= sEndDate
            sCode &= "<span class='LiveBookingTime'>" & LCase(dtEndDateTime.ToString(sTimeFmt)) & "</span>"
        End If

        If sMode = "live" Then
            sHTML = sCode
        Else
            sHTML &= "<div id=""DetailFormBookingDate"" " & sDP1Style & ">"
            sHTML &= "<span id=""BookingDateLabel"">" & sCode & "</span>"
            ' The "s" format gives yyyy-MM-ddTHH:mm:ss whatever the project pattern, so client
            ' script can parse it.
            sHTML &= "<span fieldname=""starttime"" startdate=""" & dtStartDateTime.ToString("s") & """ fieldtype=""date"" style=""display:none""></span>"
            sHTML &= "<span fieldname=""endtime"" enddate=""" & dtEndDateTime.ToString("s") & """ fieldtype=""date"" style=""display:none""></span>"
            sHTML &= "</div>"
        End If
        Return sHTML
    End Function

#End Region

#Region "Get Asset Assigned To"
    ''' <summary>
    ''' Shows the employee assigned to the asset, taken from the reader unless the mode is "new".
    ''' "live" renders a span that sets the page hash to the employee. Other modes render a
    ''' read-only dropdown div that opens the employee list popup for this asset.
    ''' </summary>
    Public Function GetAssetAssignedTo(ByVal MyReader As Object, ByVal sAssetID As String, ByVal cn As Object, ByVal sMode As String) As String
        Dim sCode As String
        Dim sEmpName As String = ""
        Dim sEmpID As String = ""
        If sMode <> "new" Then
            sEmpID = "" & MyReader.Item("employee_id")
            sEmpName = _Employee.GetEmpNameFromID(sEmpID, cn)
        End If
        If sMode = "live" Then
            ' The ID is JavaScript-string-encoded and then attribute-encoded, because it sits
            ' inside a JS string that sits inside an HTML attribute.
            sCode = "<span onclick=""sethash('#emp_" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sEmpID)) & "')"">" & HttpUtility.HtmlEncode(sEmpName) & "</span>"
        Else
            sCode = "<div fieldname=""employee_id"" class=""bgdropdown""  empid=""" & HttpUtility.HtmlAttributeEncode(sEmpID) & """ fieldtype=""readonly"" onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sAssetID)) & "')"">" & HttpUtility.HtmlEncode(sEmpName) & "</div>"
        End If
        Return sCode
    End Function
#End Region

#Region "Get Branch Employee Count"
    ''' <summary>
    ''' Deserializes the contents JSON and hands its "children" to the recursive helper, which adds
    ''' to iCount by reference. The Integer is returned through the String return type. The result
    ''' is 0 when the JSON is empty or has no "children" key.
    ''' </summary>
    Public Function GetBranchEmployeeCount(ByVal sBranchID As String, ByVal cn As Object) As String
        Dim sCode As String = ""
        Dim iCount As Integer
        Dim objSerialiser As JavaScriptSerializer = New JavaScriptSerializer()
        sCode = _Contents.GetContentsJSON(cn)
        If sCode <> "" Then
            Dim objects As Dictionary(Of String, Object) = objSerialiser.Deserialize(Of Dictionary(Of String, Object))(sCode)
            Dim x2 As Object = ""
            If objects.TryGetValue("children", x2) Then
                ' objects("children") is the same value that TryGetValue already placed in x2.
                GetBranchEmployeeCount_children(objects("children"), iCount, cn, sBranchID)
            End If
        End If
        Return iCount
    End Function

#End Region

End Class
