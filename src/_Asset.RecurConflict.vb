Imports System.Linq
Imports System.Web
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Web.Routing
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module _Asset

    '''
    ''' Checks whether a proposed recurring booking conflicts with one-off bookings or with other recurring bookings for the same desk.
    ''' Key principal: Recurring bookings are treated completely distinctly from non-recurring bookings. Therefore
    ''' each type of booking has its own conflict check routine.
    '''
    ''' NOTE: There is a distinct lack of checking of permissions to book a desk, or of checking of lead-times
    ''' (e.g. min and max days in advance) for the various booking types. This is because User Groups have no way
    ''' to specifically stipulate access options for recurring bookings, therefore we don't need to worry about
    ''' permissions; and also being recurring bookings, we don't need to worry about lead-times.
    '''
    Public Function CheckForRecurConflict(ByVal cn As Object, ByVal sBookingID As String, ByVal jsonObj As Object) As String

        ' Stays empty unless a rule or a clash is found, so an empty return means the booking may
        ' be saved.
        Dim errmsg As String = ""

        Dim ssql As String = ""
        Dim cmd As Object, rs As Object
        Dim i As Object, fld As String

        Dim deskid As String = ""
        Dim empid As String = ""
        Dim recurrence As String = ""
        Dim selWeekdays As New List(Of String)
        Dim recurType As String = ""
        Dim recurStart As String = ""
        Dim recurEnd As String = ""

        ' Field names and values come as two parallel arrays that share an index, and names are
        ' matched case-insensitively. If a field name repeats, its last value wins.
        For i = 0 To jsonObj("fieldname").count - 1

            fld = jsonObj("fieldname")(i).value

            If LCase(fld) = "desk_id" Then
                deskid = jsonObj("fieldvalue")(i).value
            End If
            If LCase(fld) = "employee_id" Then
                empid = jsonObj("fieldvalue")(i).value
            End If
            If LCase(fld) = "recurrence" Then
                recurrence = jsonObj("fieldvalue")(i).value
                ' Weekly-style bookings hold a comma-separated weekday list. Monthly bookings hold
                ' a day number here instead, which is parsed further down.
                selWeekdays = recurrence.Split(",").ToList
            End If
            If LCase(fld) = "recurrence_type" Then
                recurType = jsonObj("fieldvalue")(i).value
            End If
            If LCase(fld) = "recurrence_start" Then
                recurStart = jsonObj("fieldvalue")(i).value
            End If
            If LCase(fld) = "recurrence_end" Then
                recurEnd = jsonObj("fieldvalue")(i).value
            End If

        Next


        ' Validation
        If recurType = "" Then recurType = "weekly" ' Default recurrence type is "weekly".
        If recurType = "biweekly" And recurStart = "" Then
            ' We must have a start date if recurrence is every other week.
            Return "Error: Fortnightly recurring bookings require a start date."
        End If
        If recurType = "monthly" Then
            ' For monthly recurrence, must have a day of the month on which the booking will take place.
            Dim iDayOfMonth As Integer = 0
            ' A failed parse leaves 0, so a value such as "abc" is rejected by the range check
            ' just like "32". A value of "15" passes.
            Integer.TryParse(recurrence, iDayOfMonth)
            If iDayOfMonth < 1 Or iDayOfMonth > 31 Then
                ' The recurrence day is not a valid day of month.
                Return "Error: Monthly recurring bookings require a day of month (1-31)."
            End If
        End If
        If recurStart <> "" And recurEnd <> "" Then
            ' These dates are compared as strings, so the order is right only for a zero-padded
            ' year-month-day format.
            If recurEnd < recurStart Then
                Return "Error: Recurrence end date must be after the start date."
            End If
        End If


        Dim allowedDays As String

        ' Monthly bookings are skipped here because their recurrence value is a day number, not
        ' weekday codes.
        If recurType <> "monthly" Then
            Try
                ' Check that each of the selected days of the week is allowed for booking
                allowedDays = ""
                ssql = "SELECT sg.[Booking_Allowed_Days] FROM [_Employees] e INNER JOIN [_SecurityGroups] sg ON e.[SecurityGroup_id] = sg.[SecurityGroup_id] WHERE e.[Id] = @empid"
                cmd = cn.CreateCommand
                cmd.CommandText = ssql
                cmd.Parameters.AddWithValue("@empid", empid)
                rs = cmd.ExecuteReader
                If rs.Read Then
                    ' Prefixing "" turns a database null into an empty string. An empty
                    ' allowed-days value places no weekday limit at all.
                    allowedDays = "" & rs.Item("Booking_Allowed_Days")
                End If
                rs.Close()
                cmd.Dispose()

                If allowedDays <> "" Then
                    Dim allowedDaysList As List(Of String)
                    allowedDaysList = allowedDays.Split(",").ToList

                    For Each sDay In selWeekdays
                        ' Empty entries, such as those left by a trailing comma, are ignored.
                        ' Matching is exact and case-sensitive.
                        If sDay <> "" And allowedDaysList.IndexOf(sDay) = -1 Then
                            ' The selected day is not valid for booking.
                            errmsg = "Error: Recurring bookings on " & sDay & " are not allowed. Allowed days: " & allowedDays
                            Return errmsg
                        End If
                    Next
                End If

            Catch ex As Exception
            End Try
        End If


        ' We must check whether this new recurring booking conflicts with any one-off bookings and other recurring bookings.

        ssql = "SELECT _Bookings.*, _Employees.FirstName, _Employees.LastName FROM _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' Only one-off bookings that have not yet ended can clash. The booking being saved is
        ' excluded so that editing it does not clash with itself.
        ssql &= " WHERE (_Desks.desk_id = @deskid) AND (_Bookings.EndTime > @now) AND (NOT _Bookings.booking_id = @bookingid) AND (NOT _Bookings.bookingtype = 'recurrence')"
        cmd = cn.CreateCommand
        cmd.CommandText = ssql
        cmd.Parameters.AddWithValue("@now", Now)
        cmd.Parameters.AddWithValue("@bookingid", sBookingID)
        cmd.Parameters.AddWithValue("@deskid", deskid)
        rs = cmd.ExecuteReader
        ' Set once a clash is found, and used to leave the outer reader loop.
        Dim bKeepGoing As Boolean = False
        Do While rs.Read

            Dim sd As Date, ed As Date

            sd = CDate(rs.item("starttime"))
            ed = CDate(rs.item("endtime"))

            ' Tests each calendar day the booking touches, keeping the start's time of day. A
            ' booking from 09:00 on day 1 to 08:00 on day 3 tests day 1, day 2 and day 3.
            Do While sd.Date < ed
                If DoesRecurMatchDate(sd, recurrence, recurType, recurStart, recurEnd, "") Then
                    bKeepGoing = True
                    errmsg = "Cannot save booking because it conflicts with booking: " & rs.item("Starttime") & " - " & rs.item("firstname") & " " & rs.item("lastname")
                    Exit Do
                End If
                sd = sd.AddDays(1)
            Loop
            If bKeepGoing Then
                Exit Do
            End If
        Loop
        rs.Close()
        cmd.Dispose()
        If errmsg <> "" Then
            ' A one-off booking conflicts with this recurring booking so we can't save this booking.
            Return errmsg
        End If

        ' One-off bookings we don't need to worry about from here on. We just worry about other recurring bookings from here on.

        ssql = "SELECT _Bookings.*, _Employees.FirstName, _Employees.LastName FROM _Bookings LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' Past recurring series are not filtered here; the date-range checks below screen them
        ' instead.
        ssql &= " WHERE (_Desks.desk_id = @deskid) AND (NOT _Bookings.booking_id = @bookingid) AND (_Bookings.bookingtype = 'recurrence')"
        cmd = cn.CreateCommand
        cmd.CommandText = ssql
        cmd.Parameters.AddWithValue("@bookingid", sBookingID)
        cmd.Parameters.AddWithValue("@deskid", deskid)
        rs = cmd.ExecuteReader
        bKeepGoing = False
        Do While rs.Read
            Dim sOtherRecurrence As String = "" & rs.item("recurrence")
            Dim sOtherRecurType As String = "" & rs.item("recurrence_type")
            Dim sOtherRecurStart As String = "" & rs.item("recurrence_start")
            Dim sOtherRecurEnd As String = "" & rs.item("recurrence_end")
            Dim sRecurExceptions As String = "" & rs.item("recurrence_exceptions")

            ' Compare this recurring booking and see if they conflict.
            If sOtherRecurType = "" Then sOtherRecurType = "weekly"

            ' An empty start or end means that side is open-ended, so the pair is never skipped on
            ' that side.
            If recurStart <> "" And sOtherRecurEnd <> "" And recurStart > sOtherRecurEnd Then
                ' The start of this recurring booking comes after the end of another, therefore they do not conflict.
                Continue Do
            End If
            If recurEnd <> "" And sOtherRecurStart <> "" And recurEnd < sOtherRecurStart Then
                ' The end of this recurring booking comes before the start of another, therefore they do not conflict.
                Continue Do
            End If
            ' The weekday lists can be compared directly only when both series are weekly or
            ' biweekly. Any other pairing is tested day by day.
            If Not ((recurType = "weekly" Or recurType = "biweekly") And (sOtherRecurType = "weekly" Or sOtherRecurType = "biweekly")) Then

                ' For daily and monthly bookings we check each date of the next six months against
                ' both booking-series.
                Dim dt As DateTime = Date.Today
                ' Only dates from today up to six months ahead are examined for these pairings.
                Dim dtEnd As DateTime = dt.AddMonths(6)
                Do While dt < dtEnd
                    ' The other series' exceptions are passed in so that its skipped dates do not
                    ' count as clashes. The new booking has none.
                    If DoesRecurMatchDate(dt, recurrence, recurType, recurStart, recurEnd, "") And DoesRecurMatchDate(dt, sOtherRecurrence, sOtherRecurType, sOtherRecurStart, sOtherRecurEnd, sRecurExceptions) Then
                        bKeepGoing = True
                        errmsg = "Cannot save recurring booking because it conflicts with recurring booking: " & sOtherRecurrence & " - " & rs.item("firstname") & " " & rs.item("lastname")
                        Exit Do
                    End If
                    dt = dt.AddDays(1)
                Loop
            Else

                ' This is a day-of-week-based booking (not month-day based) and both bookings are weekly or biweekly.

                Dim otherDaysList As List(Of String) = sOtherRecurrence.Split(",").ToList

                ' Check for any common weekday
                For Each sDay In selWeekdays
                    If sDay <> "" And otherDaysList.IndexOf(sDay) > -1 Then
                        ' There is a common weekday. Now we need specific checks for biweekly recurrence-ing bookings.
                        If recurType = "biweekly" And sOtherRecurType = "biweekly" And recurStart <> "" And sOtherRecurStart <> "" Then
                            ' Both this booking and the other booking are offset by n weeks (we don't know which yet).
                            ' We need to find the 'next' occurrance of `sDay`.
                            Dim checkingDate As DateTime = Date.Today, iCount As Integer = 0
                            If IsDate(recurStart) AndAlso CDate(recurStart).Date > checkingDate Then checkingDate = CDate(recurStart).Date
                            If IsDate(sOtherRecurStart) AndAlso CDate(sOtherRecurStart).Date > checkingDate Then checkingDate = CDate(sOtherRecurStart).Date

                            ' The cap of 7 ends the loop even if no date within a week yields
                            ' sDay.
                            Do While GetDayCodeFromDate(checkingDate) <> sDay And iCount < 7
                                ' Find the next `day` date-occurrance.
                                checkingDate = checkingDate.AddDays(1)
                                iCount += 1
                            Loop

                            Dim b1 As Boolean = False, b2 As Boolean = False
                            b1 = DoesRecurMatchDate(checkingDate, recurrence, recurType, recurStart, recurEnd, "")
                            b2 = DoesRecurMatchDate(checkingDate, sOtherRecurrence, sOtherRecurType, sOtherRecurStart, sOtherRecurEnd, sRecurExceptions)
                            ' Two fortnightly series on the same weekday either fall in the same
                            ' weeks or in alternating ones. Testing two consecutive weeks covers
                            ' both cases.
                            If Not (b1 And b2) Then
                                ' If the 'next' day-occurrance does not match then try an occurrance one week later.
                                checkingDate = checkingDate.AddDays(7)
                                b1 = DoesRecurMatchDate(checkingDate, recurrence, recurType, recurStart, recurEnd, "")
                                b2 = DoesRecurMatchDate(checkingDate, sOtherRecurrence, sOtherRecurType, sOtherRecurStart, sOtherRecurEnd, sRecurExceptions)
                            End If

                            If b1 And b2 Then
                                bKeepGoing = True
                            End If
                        Else
                            ' At least one booking is a weekly booking, therefore the specific day-of-week in the matching weekday is sufficient to conclude there is a conflict here.
                            bKeepGoing = True
                        End If
                        If bKeepGoing Then
                            ' There are cases where we need to stop checking weekdays (such as when conflict has been identified).
                            errmsg = "Cannot save recurring booking because it conflicts with recurring booking: " & sOtherRecurrence & " - " & rs.item("firstname") & " " & rs.item("lastname")
                            Exit For
                        End If
                    End If
                Next
            End If
            If bKeepGoing Then
                Exit Do
            End If

        Loop
        rs.Close()
        cmd.Dispose()

        If errmsg <> "" Then
            ' A recurring booking conflicts so we can't save this booking.
            Return errmsg
        End If

        ' Reached only when no clash was found, so errmsg is empty here.
        Return errmsg

    End Function

End Module
