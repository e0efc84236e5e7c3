' Checks a proposed desk booking against the employee's security-group limits, a global property
' and existing bookings on the same desk, and returns an error message, or an empty string when
' nothing blocks it. Desk, start, end and employee are read from parallel fieldname/fieldvalue
' arrays in the JSON object, and the times are normalized first. The rule checks then run in
' order: allowed weekdays, maximum advance days, and maximum active bookings. Each rule check runs
' only while sError is still empty, so the first failing rule sets the message. The desk-overlap
' and recurrence queries run regardless, and a conflict they find replaces any earlier message.
Imports System.Data.SQLite
Imports System.Math

Imports System.Net.Mail
Imports System.Web
Imports System.Web.Http

Partial Module _Asset


    ''' <summary>
    ''' sBookingID is excluded from every count and overlap query, so re-saving an existing booking
    ''' never conflicts with itself.
    ''' </summary>
    Function CheckForBookingConflict(cn As Object, ByVal sBookingID As String, jsonObj As Object) As String
        Dim sError As String = ""
        Dim cm
        Dim rs
        Dim sql As String

        ' parse the fields of the current record from the json object:
        Dim lfieldname As String
        Dim lDeskID As String = ""
        Dim StartTime As String = ""
        Dim EndTime As String = ""
        Dim EmployeeID As String = ""
        ' Field names match case-insensitively, and names not listed here are ignored. A missing
        ' field stays "", and a repeated name keeps its last value.
        For i = 0 To jsonObj("fieldname").count - 1
            lfieldname = jsonObj("fieldname")(i).value
            If LCase(lfieldname) = "desk_id" Then lDeskID = jsonObj("fieldvalue")(i).value
            If LCase(lfieldname) = "starttime" Then StartTime = jsonObj("fieldvalue")(i).value
            If LCase(lfieldname) = "endtime" Then EndTime = jsonObj("fieldvalue")(i).value
            If LCase(lfieldname) = "employee_id" Then EmployeeID = jsonObj("fieldvalue")(i).value
        Next
        ' convert any date/time formats
        StartTime = NormalizeDateTimeString(StartTime)
        ' The normalized strings are used both by CDate below and as SQL parameters, so the
        ' normalized format is what the queries compare against stored StartTime/EndTime values.
        EndTime = NormalizeDateTimeString(EndTime)
        Dim sAllowedDays As String = ""
        Dim sMaxAdvanceDays As String = ""
        Dim sMaxActive As String = ""

        'retrieve the group settings
        Try
            ' If the employee has no row or no matching group, no settings are read and the three
            ' group checks are skipped. Any exception is swallowed with the same result.
            sql = "SELECT sg.[Booking_Allowed_Days], sg.[Booking_Max_Advance_Days], sg.[Booking_Max_Active] " &
              "FROM [_Employees] e INNER JOIN [_SecurityGroups] sg ON e.[SecurityGroup_id] = sg.[SecurityGroup_id] " &
              "WHERE e.[Id] = @empid"
            cm = cn.CreateCommand
            cm.CommandText = sql
            cm.Parameters.AddWithValue("@empid", EmployeeID)
            rs = cm.ExecuteReader
            If rs.Read Then
                ' Concatenating with "" turns a DBNull column into "", which the checks below
                ' treat as "no limit".
                sAllowedDays = "" & rs("Booking_Allowed_Days")
                sMaxAdvanceDays = "" & rs("Booking_Max_Advance_Days")
                sMaxActive = "" & rs("Booking_Max_Active")
            End If
            rs.Close()
            cm.Dispose()
        Catch ex As Exception
        End Try
        '
        ' --- choose the 3 settings to check: ---
        '   bookings restricted to allowed days
        If sAllowedDays <> "" And sError = "" Then
            ' Entries must exactly equal the two-letter codes below, with matching case and no
            ' spaces. For example, "Mo,Tu" allows Monday but " Tu" would never match.
            Dim aAllowedDays As List(Of String) = sAllowedDays.Split(","c).ToList
            Dim sDays = New String() {"Su", "Mo", "Tu", "We", "Th", "Fr", "Sa"}
            ' Starts at midnight of the start date, so every calendar day the booking touches is
            ' tested. Start Mon 09:00 and end Tue 08:00 tests both Monday and Tuesday.
            Dim dateIterator As DateTime = CDate(StartTime).Date
            ' The end keeps its time of day, so a booking ending exactly at midnight does not test
            ' the following day. Start Mon 09:00, end Tue 00:00 tests Monday only, because Tue
            ' 00:00 < Tue 00:00 is false.
            Dim endDate As DateTime = CDate(EndTime)
            While dateIterator < endDate
                ' DayOfWeek runs from Sunday = 0 to Saturday = 6, which is the index order of
                ' sDays.
                Dim sDay = sDays(dateIterator.DayOfWeek)
                If aAllowedDays.IndexOf(sDay) = -1 Then
                    sError = "Error: Bookings are not allowed on " & dateIterator.DayOfWeek.ToString & "s. Allowed days: " & sAllowedDays
                    Exit While
                End If
                dateIterator = dateIterator.AddDays(1) ' next day
            End While
        End If
        '   bookings not allowed more than X days in advance
        If sMaxAdvanceDays <> "" And sError = "" Then
            Dim NumDays As Integer = CInt(sMaxAdvanceDays)
            ' The window is measured from the current moment, including the time of day, and is
            ' compared with the booking's end. With a limit of 7 days, now Mon 10:00 and an end of
            ' the next Mon 11:00, the booking is rejected.
            Dim LastAllowedDate As DateTime = DateTime.Now().AddDays(NumDays)
            If CDate(EndTime) > LastAllowedDate Then
                sError = "Error: Bookings cannot be made more than " & sMaxAdvanceDays & " days in advance."
            End If
        End If
        '   user can have no more than X active bookings at any given time
        If sMaxActive <> "" And sError = "" Then
            Dim NumBookings As Integer = CInt(sMaxActive)
            ' Counts the employee's bookings that start no earlier than one day before now. The
            ' SQLite branch compares StartTime with datetime() text, so it depends on StartTime
            ' being stored in that sortable format. GETDATE()-1 subtracts one day on the other
            ' branch.
            sql = "SELECT COUNT(*) FROM _Bookings"
            If TypeOf cn Is SQLiteConnection Then
                sql &=
                " WHERE (employee_id = @employeeid) AND (StartTime >= datetime('now', '-1 day')) AND (NOT booking_id = @bookingid)"
            Else
                sql &=
                " WHERE (employee_id = @employeeid) AND (CAST(StartTime AS datetime) >= CAST(GETDATE()-1 AS datetime)) AND (NOT booking_id = @bookingid)"
            End If
            Dim iCount As Integer
            cm = cn.CreateCommand
            cm.CommandText = sql
            cm.Parameters.AddWithValue("@employeeid", EmployeeID)
            cm.Parameters.AddWithValue("@bookingid", sBookingID)
            iCount = cm.ExecuteScalar
            cm.Dispose()
            ' The comparison is >=, so a limit of 2 with two existing bookings rejects a third.
            If iCount >= NumBookings Then
                sError = "Error: Maximum of " & sMaxActive & " active booking(s) allowed."
            End If
        End If
        'restrict active bookings per user setting
        If sMaxActive = "" And sError = "" Then
            ' This global fallback applies only when the group sets no active-booking limit.
            ' "true" becomes a limit of 1, "3" becomes 3, and "false", empty or non-numeric values
            ' give 0, which disables the check.
            sql = "SELECT [value] FROM _Properties WHERE [property] = 'restrictbookings'"
            cm = cn.CreateCommand
            cm.CommandText = sql
            Dim oVal = cm.ExecuteScalar()
            cm.Dispose()
            Dim sVal As String = "" & oVal
            If LCase(sVal) = "true" Then sVal = "1"
            If LCase(sVal) = "false" Then sVal = "0"
            Dim iVal As Integer = 0
            Integer.TryParse(sVal, iVal)

            If iVal > 0 Then
                sql = "SELECT COUNT(*) FROM _Bookings"
                If TypeOf cn Is SQLiteConnection Then
                    sql &=
                    " WHERE (employee_id = @employeeid) AND (StartTime >= datetime('now', '-1 day')) AND (NOT booking_id = @bookingid)"
                Else
                    sql &=
                    " WHERE (employee_id = @employeeid) AND (CAST(StartTime AS datetime) >= CAST(GETDATE()-1 AS datetime)) AND (NOT booking_id = @bookingid)"
                End If
                Dim iCount As Integer
                cm = cn.CreateCommand
                cm.CommandText = sql
                cm.Parameters.AddWithValue("@employeeid", EmployeeID)
                cm.Parameters.AddWithValue("@bookingid", sBookingID)
                iCount = cm.ExecuteScalar
                cm.Dispose()
                If iCount >= iVal Then
                    sError = "Error: Maximum of " & iVal & " active booking(s) allowed per user."
                End If
            End If
        End If


        ' check for desk availability
        ' basic check of starttime / endtime
        sql = "SELECT _Bookings.*, _Employees.FirstName, _Employees.LastName FROM _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id " &
          "LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' This is a half-open overlap test: an existing booking conflicts when it starts before
        ' the new end and ends after the new start. Back-to-back bookings, such as one ending at
        ' 10:00 and another starting at 10:00, do not conflict. Filtering on _Desks.desk_id drops
        ' bookings whose desk has no _Desks row.
        sql &= " WHERE (_Bookings.StartTime < @end) AND (_Desks.desk_id = @deskid) AND (_Bookings.EndTime > @start) AND (NOT _Bookings.booking_id = @bookingid)"
        ' Recurring bookings are excluded here because their stored times do not describe each
        ' occurrence. They are checked separately below.
        sql &= " AND (_Bookings.BookingType IS NULL OR _Bookings.BookingType <> 'recurrence')"
        cm = cn.CreateCommand
        cm.CommandText = sql
        cm.Parameters.AddWithValue("@end", EndTime)
        cm.Parameters.AddWithValue("@start", StartTime)
        cm.Parameters.AddWithValue("@bookingid", sBookingID)
        cm.Parameters.AddWithValue("@deskid", lDeskID)
        rs = cm.ExecuteReader
        ' Only the first conflicting row is reported.
        If rs.Read = True Then
            Dim sEmployeename As String = ("" & rs("FirstName") & " " & rs("LastName")).Trim
            ' Falls back to the booking's own employee_name column when the employee join yields
            ' no name.
            If sEmployeename = "" Then sEmployeename = "" & rs("employee_name")
            sError = "Error: This booking conflicts with '" & sEmployeename & "' (" & rs("StartTime") & ")"
        End If
        rs.Close()
        cm.Dispose()

        ' recurring events next

        sql = "SELECT _Bookings.*, _Employees.FirstName, _Employees.LastName FROM _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id " &
          "LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        sql &= " WHERE (_Desks.desk_id = @deskid) AND (NOT _Bookings.booking_id = @bookingid) AND (_Bookings.bookingtype = 'recurrence')"
        cm = cn.CreateCommand
        cm.CommandText = sql
        cm.Parameters.AddWithValue("@bookingid", sBookingID)
        cm.Parameters.AddWithValue("@deskid", lDeskID)
        rs = cm.ExecuteReader
        Dim bFound As Boolean = False
        ' Stops at the first recurring booking that matches. Each one is tested against every
        ' calendar day the new booking touches, using the same day walk as the allowed-days check.
        While Not bFound AndAlso rs.Read
            Dim sRecurrence As String = "" & rs("recurrence")
            Dim sRecurrenceType As String = "" & rs("recurrence_type")
            Dim sRecurrenceStart As String = "" & rs("recurrence_start")
            Dim sRecurrenceEnd As String = "" & rs("recurrence_end")
            Dim sRecurrenceExceptions As String = "" & rs("recurrence_exceptions")
            Dim dateIterator As DateTime = CDate(StartTime).Date
            Dim endDate As DateTime = CDate(EndTime)
            While dateIterator < endDate
                ' Only the calendar date is passed here; the new booking's start and end times are
                ' not.
                Dim bMatch = DoesRecurMatchDate(dateIterator, sRecurrence, sRecurrenceType, sRecurrenceStart,
                                                sRecurrenceEnd, sRecurrenceExceptions)
                If bMatch Then
                    ' We matched a recurring event, so set the error:
                    bFound = True
                    sError = "Cannot save booking because it conflicts with recurring booking: " & sRecurrence & " - " &
                             rs("firstname") & " " & rs("lastname") & " (" & dateIterator.ToString("yyyy-MM-dd") & ")"
                    Exit While
                End If
                dateIterator = dateIterator.AddDays(1)
            End While
        End While

        rs.Close()
        cm.Dispose()
        ' An empty string means every check passed.
        Return sError
    End Function


End Module
