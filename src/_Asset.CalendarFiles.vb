' Writes iCalendar (.ics) files of desk bookings and purges old bookings according to a retention
' setting stored in [_Properties]. CreateCalendarFile builds either one employee's calendar or a
' company calendar filtered by desk category. GetCompanyiCalFile supplies the company file name,
' creating and storing an id on first use. DeleteOldBookings gets its month count from
' GetBookingRetentionMonths, which relies on ParseBookingRetentionMonths, and logs through
' DescribeBookingRetention. Every query branches on whether the late-bound connection is SQLite or
' SQL Server, and AddRetentionParam supplies the parameter form each dialect's date arithmetic
' needs.
Imports System.Linq
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing.Color
Imports System.Web
Imports System.Web.Mail
Imports ObbeLia.MicrosoftGraph
Imports System.Drawing.Imaging
Imports System.Text

Partial Module _Asset


    ''' <summary>
    ''' A non-empty sEmpID selects the single-employee calendar; otherwise the company calendar is
    ''' built. Returns an HTML link when a file is written, or "" when the file is deleted instead.
    ''' </summary>
    Public Function CreateCalendarFile(sRootPath As String, sProjectName As String, sEmpID As String, cn As Object, page As System.Web.UI.Page, sForce As String) As String

        Dim cmd As Object
        Dim dr As Object
        Dim sSQL As String

        Dim bEnableICal As Boolean = False
        Dim sOrganizer As String = ""
        Dim sOrgEmail As String = ""
        Dim dtStart As Date
        Dim dtEnd As Date
        Dim sHTML As String = ""
        ' Counts the VEVENT blocks written so the single-event case can be detected after the
        ' loop.
        Dim iTimeOffset As Integer = 0

        Dim sb As System.Text.StringBuilder
        sb = New Text.StringBuilder

        Dim sICalFile As String = ""
        Dim sCalendarName As String = ""

        ' If no employee row matches, bEnableICal stays False and sCalendarName stays empty.
        If sEmpID <> "" Then
            'Single employee
            sSQL = "select * from [_Employees] where id = @empid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            dr = cmd.ExecuteReader

            If dr.Read = True Then

                ' A NULL flag leaves iCal disabled.
                If Not IsDBNull(dr("Enable My iCal")) Then
                    bEnableICal = dr("Enable My iCal")
                End If

                sCalendarName = "" & dr("firstname") & " " & dr("lastname")

            End If

            dr.Close()
            cmd.Dispose()

            sICalFile = sEmpID & ".ics"
        Else
            'All bookings inc those for unknown users
            sICalFile = GetCompanyiCalFile(cn)

            sCalendarName = sProjectName

            ' enableicalfor holds a comma-separated list of desk categories; any non-empty value
            ' enables the company calendar.
            If page.Session(sProjectName & "_Settings").enableicalfor <> "" Then
                bEnableICal = True
            End If

        End If


        ' When sForce is "true" (any case) but iCal is disabled, a calendar with only the header
        ' and footer is written, because the event block below runs only when enabled.
        If bEnableICal = True Or LCase(sForce) = "true" Then

            sb.Append("BEGIN:VCALENDAR" & vbCrLf)
            sb.Append("VERSION:2.0" & vbCrLf)
            sb.Append("PRODID:Obbelia" & vbCrLf)
            sb.Append("NAME:" & sCalendarName & vbCrLf)
            sb.Append("X-WR-CALNAME:" & sCalendarName & vbCrLf)
            sb.Append("DESCRIPTION:Obbelia calendar for " & sCalendarName & vbCrLf)
            sb.Append("X-WR-CALDESC:Obbelia calendar for " & sCalendarName & vbCrLf)
            sb.Append(vbCrLf)

            If bEnableICal = True Then

                cmd = cn.CreateCommand()

                Dim sSelect As String =
                        "_Bookings.booking_id, " &
                        "_Bookings.StartTime, " &
                        "_Bookings.EndTime, " &
                        "_Bookings.Title, " &
                        "_Bookings.bookingtype, " &
                        "_Bookings.employee_name, " &
                        "_Desks.deskname, " &
                        "_Employees.FirstName, " &
                        "_Employees.LastName, " &
                        "_Employees.Email, " &
                        "_Desks.Category " &
                        "FROM _Bookings " &
                        "INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id " &
                        "LEFT JOIN _Employees ON _Bookings.employee_id = _Employees.Id"
                ' Both dialects keep bookings whose EndTime is later than two days before now;
                ' only the SQL Server form caps the result at 2000 rows.
                If TypeOf (cn) Is System.Data.SQLite.SQLiteConnection Then
                    sSQL = "SELECT " & sSelect & " WHERE EndTime > datetime('now', '-2 days')"
                Else
                    sSQL = "SELECT TOP (2000) " & sSelect & " WHERE (CAST(EndTime AS datetime) > DATEADD(day, - 2, GETDATE()))"
                End If

                If sEmpID <> "" Then
                    sSQL = sSQL & " AND (_Bookings.employee_id = @empid)"
                    cmd.Parameters.AddWithValue("@empid", sEmpID)
                Else
                    ' Builds one numbered parameter per category, e.g. "A,B" gives "(
                    ' _Desks.Category = @category0 or  _Desks.Category = @category1)". Values are
                    ' not trimmed, so "A, B" matches " B" with its leading space.
                    sSQL = sSQL & " AND ("
                    Dim sCats() As String = CStr(page.Session(sProjectName & "_Settings").enableicalfor).Split(",")
                    Dim i As Integer
                    For i = 0 To sCats.Count - 1
                        If i > 0 Then
                            sSQL = sSQL & " or "
                        End If
                        sSQL = sSQL & " _Desks.Category = @category" & i
                        cmd.Parameters.AddWithValue("@category" & i, sCats(i))
                    Next
                    sSQL = sSQL & ")"
                End If

                sSQL = sSQL & " ORDER BY _Bookings.StartTime"

                cmd.CommandText = sSQL

                dr = cmd.ExecuteReader()
                ' Booking times are stored as wall-clock times in this zone and are converted to
                ' UTC below.
                Dim tzProject As TimeZoneInfo = GetProjectTimeZone(sProjectName, page.Session)

                Do While dr.Read

                    ' Recurrence master rows are skipped; a NULL bookingtype becomes "" and is
                    ' included.
                    If LCase("" & dr.item("bookingtype")) <> "recurrence" Then

                        'Get start/end time, update display text
                        dtStart = dr("starttime")
                        dtEnd = dr("endtime")
                        ' When the LEFT JOIN finds no employee, the name is blank and
                        ' employee_name is used instead.
                        sOrganizer = ("" & dr("firstname") & " " & dr("lastname")).Trim
                        If sOrganizer = "" Then
                            sOrganizer = "" & dr("employee_name")
                        End If

                        sOrgEmail = "" & dr("email")

                        sOrganizer = Replace(sOrganizer, "&nbsp;", " ")

                        sb.Append("BEGIN:VEVENT" & vbCrLf)
                        sb.Append("UID:" & dr("booking_id") & vbCrLf)
                        ' Times are marked Unspecified so ConvertTimeToUtc treats them as
                        ' project-zone times, and seconds are always written as 00. For example,
                        ' 09:30 in a zone one hour ahead of UTC becomes "…T083000Z". DTSTAMP
                        ' reuses the start time rather than the current time.
                        sb.Append("DTSTAMP:" & TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dtStart, DateTimeKind.Unspecified), tzProject).ToString("yyyyMMddTHHmm00Z") & vbCrLf)
                        sb.Append("ORGANIZER;CN=" & sOrganizer & ":MAILTO:" & sOrgEmail & vbCrLf)
                        sb.Append("DTSTART:" & TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dtStart, DateTimeKind.Unspecified), tzProject).ToString("yyyyMMddTHHmm00Z") & vbCrLf)
                        sb.Append("DTEND:" & TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dtEnd, DateTimeKind.Unspecified), tzProject).ToString("yyyyMMddTHHmm00Z") & vbCrLf)
                        sb.Append("SUMMARY:" & sOrganizer & " " & dr("title") & " " & dr("deskname") & vbCrLf)
                        ' Marks each event as free so the imported bookings do not show as busy
                        ' time.
                        sb.Append("X-MICROSOFT-CDO-BUSYSTATUS:FREE" & vbCrLf)
                        sb.Append("END:VEVENT" & vbCrLf & vbCrLf)

                        iTimeOffset = iTimeOffset + 1

                    End If

                Loop
                dr.Close()
                cmd.Dispose()

                ' Calendars with zero events, or with two or more, get no placeholder.
                If iTimeOffset = 1 Then

                    'only one booking - Fat calendar app issue.  Add a dummy event in the past that we can easily delete later

                    sb.Append("BEGIN:VEVENT" & vbCrLf)
                    ' The fixed UID means every regenerated file carries the same placeholder
                    ' event.
                    sb.Append("UID:dummyevent1" & vbCrLf)
                    sb.Append("DTSTAMP:19000101T120000Z" & vbCrLf)
                    sb.Append("DTSTART:19000101T120000Z" & vbCrLf)
                    sb.Append("DTEND:19000101T130000Z" & vbCrLf)
                    sb.Append("SUMMARY:dummyevent1" & vbCrLf)
                    sb.Append("END:VEVENT" & vbCrLf & vbCrLf)

                End If

            End If

            sb.Append("END:VCALENDAR" & vbCrLf)

            ' Overwrites any existing file (append False) using the system default encoding. The
            ' path is plain concatenation, so sRootPath must end with a separator and the project
            ' folder must already exist.
            Dim sw As New StreamWriter(sRootPath & sProjectName & "\" & sICalFile, False, System.Text.Encoding.Default)
            sw.Write(sb.ToString)
            sw.Close()

            sHTML = ConvertPathToURL(sRootPath & sProjectName & "\" & sICalFile, page, sRootPath)
            sHTML = HttpUtility.HtmlEncode(sCalendarName) & " iCalendar Updated: <a href='" & sHTML & "' >" & sHTML & "</a> "
        Else
            ' When the calendar is neither enabled nor forced, any stale file is removed and "" is
            ' returned.
            If File.Exists(sRootPath & sProjectName & "\" & sICalFile) Then
                File.Delete(sRootPath & sProjectName & "\" & sICalFile)
            End If
        End If

        Return sHTML

    End Function

    ''' <summary>
    ''' The first call generates an id and stores it, so later calls return the same file name.
    ''' </summary>
    Public Function GetCompanyiCalFile(cn As Object) As String

        Dim sValue As String = ""

        Dim sSQL As String

        Dim cmd As Object
        Dim dr As Object

        sSQL = "select value from [_Properties] where property = @prop"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@prop", "companyicalid")

        dr = cmd.ExecuteReader

        If dr.Read = True Then
            sValue = "" & dr("value")
        End If

        dr.close()
        cmd.dispose()

        ' A missing row or an empty value both lead to a new id being created.
        If sValue = "" Then

            sValue = GetUniqueID()
            sSQL = "INSERT INTO [_Properties] ([property],[value]) SELECT 'companyicalid', @propvalue"
            cmd = cn.CreateCommand
            cmd.commandtext = sSQL
            cmd.parameters.addwithvalue("@propvalue", sValue)
            cmd.executenonquery
            cmd.dispose()

        End If

        ' Gives a name of the form "company_<id>.ics", which CreateCalendarFile places in the
        ' project folder.
        Return "company_" & sValue & ".ics"

    End Function

    ' The retention setting comes back as a string like "3m" or "12m".
    ' This parses it into a month count (12 for "1y"), returning 0 when the
    ' setting is missing, blank or invalid (0 = keep bookings forever).
    Public Function ParseBookingRetentionMonths(ByVal sValue As String) As Integer
        ' Traces: " 18M " gives 18, "2y" gives 24, "100m" gives 0 (out of range), "m" gives 0 (too
        ' short), "5d" gives 0 (unknown unit).
        Dim sVal As String = LCase(Trim(If(sValue, "")))
        Dim iNum As Integer
        If sVal.Length >= 2 AndAlso Integer.TryParse(sVal.Substring(0, sVal.Length - 1), iNum) Then
            ' Limits the number to 1–99, so the largest result is 99 years = 1188 months.
            If iNum > 0 AndAlso iNum <= 99 Then
                If sVal.EndsWith("m") Then
                    Return iNum
                ElseIf sVal.EndsWith("y") Then
                    Return iNum * 12
                End If
            End If
        End If
        Return 0
    End Function

    ' Returns how long project bookings are retained, in months.
    ' 0 means project retention is disabled (bookings are kept forever).
    Public Function GetBookingRetentionMonths(ByVal cn As Object) As Integer
        Dim sValue As String = ""
        ' Any failure, such as a missing table, is swallowed and leaves sValue empty, which parses
        ' to 0 and disables retention.
        Try
            Dim cmd As Object = cn.CreateCommand
            cmd.commandtext = "SELECT [value] FROM [_Properties] WHERE [property] = @prop"
            cmd.parameters.addwithvalue("@prop", "bookingretention")
            ' ExecuteScalar yields Nothing when no row matches and DBNull when the value is NULL;
            ' both are treated as empty.
            Dim oValue As Object = cmd.ExecuteScalar
            cmd.dispose

            If oValue IsNot Nothing AndAlso Not TypeOf (oValue) Is DBNull Then
                sValue = "" & oValue
            End If
        Catch
        End Try

        Return ParseBookingRetentionMonths(sValue)
    End Function

    ' Returns a readable description of a retention period given in months,
    ' e.g. 12 -> "1 year", 30 -> "30 months".
    Public Function DescribeBookingRetention(ByVal iMonths As Integer) As String
        ' 24 gives "2 years" and 1 gives "1 month"; 0 would give "0 years", but DeleteOldBookings
        ' never passes values of 0 or below.
        If iMonths Mod 12 = 0 Then
            If iMonths = 12 Then Return "1 year"
            Return (iMonths \ 12) & " years"
        Else
            If iMonths = 1 Then Return "1 month"
            Return iMonths & " months"
        End If
    End Function

    ' Deletes bookings that started more than the retention period ago.  Recurring
    ' master bookings are always preserved.
    ' Pass sProjectName and request/session to record a log entry when rows are
    ' deleted.
    Public Sub DeleteOldBookings(ByVal cn As Object, Optional ByVal sProjectName As String = "", Optional ByVal request As System.Web.HttpRequest = Nothing, Optional ByVal session As System.Web.SessionState.HttpSessionState = Nothing)
        Dim iMonths As Integer = GetBookingRetentionMonths(cn)
        ' Zero means bookings are kept forever, so nothing is queried or deleted.
        If iMonths <= 0 Then Return

        Dim sWhere As String
        ' The cutoff uses StartTime, unlike the calendar query's EndTime. A NULL bookingtype
        ' counts as non-recurrence, so such rows are deleted.
        If TypeOf (cn) Is System.Data.SQLite.SQLiteConnection Then
            sWhere = "StartTime < datetime('now', @modifier) AND IFNULL(bookingtype, '') <> 'recurrence'"
        Else
            sWhere = "(CAST(_Bookings.StartTime AS datetime) < DATEADD(month, @months, GETDATE())) AND (ISNULL(bookingtype, '') <> 'recurrence')"
        End If

        Dim iCount As Integer = 0
        ' A failed count is swallowed and leaves iCount at 0, which skips the delete entirely.
        Try
            Dim cmd As Object = cn.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM [_Bookings] WHERE " & sWhere
            AddRetentionParam(cmd, cn, iMonths)
            iCount = cmd.ExecuteScalar
            cmd.Dispose()
        Catch
        End Try

        If iCount = 0 Then Return

        ' Reuses the same WHERE clause as the count, so the logged number describes the same
        ' condition.
        Dim sSQL As String = "DELETE FROM [_Bookings] WHERE " & sWhere

        Dim cmdDel As Object = cn.CreateCommand()
        cmdDel.CommandText = sSQL
        AddRetentionParam(cmdDel, cn, iMonths)
        ' Errors from the delete are not caught and propagate to the caller.
        cmdDel.ExecuteNonQuery()
        cmdDel.Dispose()

        ' The log entry uses the count taken before the delete.
        If sProjectName <> "" Then
            RecordAction(sProjectName, cn, "Delete Old Bookings", "Purged " & iCount & " expired bookings (older than " & DescribeBookingRetention(iMonths) & ")", request, session)
        End If
    End Sub

    ''' <summary>
    ''' SQLite's datetime() takes a modifier string such as "-6 months", while SQL Server's DATEADD
    ''' takes a negative integer such as -6. Each command needs its own parameter, so this is called
    ''' for both the count and the delete.
    ''' </summary>
    Private Sub AddRetentionParam(ByVal cmd As Object, ByVal cn As Object, ByVal iMonths As Integer)
        If TypeOf (cn) Is System.Data.SQLite.SQLiteConnection Then
            cmd.parameters.AddWithValue("@modifier", "-" & iMonths & " months")
        Else
            cmd.parameters.AddWithValue("@months", 0 - iMonths)
        End If
    End Sub

End Module
