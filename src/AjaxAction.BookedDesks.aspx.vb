' Serves AJAX requests for a desk-booking page: it finds the desks booked on a floor within a time
' range, builds a ranked search-suggestion list, logs users in and out, and returns floor-window
' HTML. GetBookedDesks and GetBookedRecurDesks append to the same set of caller-owned parallel
' lists, so calling both gathers one-off and recurring bookings together. GetDayCode supplies the
' weekday codes that the recurrence check matches against. Each request handler opens a connection
' with opendb, passes it to its helpers, closes it, and writes a plain string to the response
' before ending it.
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Web.Script.Serialization

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Appends one entry to every list for each non-recurring booking on the floor that overlaps
    ''' the range, so index i refers to the same booking in every list; BookingType, when given,
    ''' receives "" for each row so that it stays the same length as the others.
    ''' </summary>
    Sub GetBookedDesks(ByVal cn As Object, ByVal sFloorID As String, _
                       ByVal SelectedStart As Date, ByVal SelectedEnd As Date, _
                       ByRef ResID As List(Of String), ByRef DeskID As List(Of String), _
                       ByRef EmpFirst As List(Of String), ByRef EmpLast As List(Of String), _
                       ByRef ResTitle As List(Of String), ByRef EmpID As List(Of String), _
                       Optional ByRef BookingType As List(Of String) = Nothing)
        Dim strSQL = "SELECT _Bookings.booking_id, _Bookings.StartTime, _Bookings.EndTime, _Bookings.Title, _Bookings.BookingType, _Bookings.employee_id, _Employees.FirstName, _Employees.LastName, _Bookings.desk_id FROM _Bookings INNER JOIN _Employees ON _Bookings.employee_id = _Employees.Id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        ' The overlap test is strict at both ends: for a 9:00–10:00 selection, a booking from 8:00
        ' to 9:00 is excluded, while one from 9:30 to 11:00 is included.
        strSQL &= " WHERE (_Bookings.StartTime < @selectedend) AND (_Desks.floor_id = @floorid) AND (_Bookings.EndTime > @selectedstart)"
        Dim cmd = cn.CreateCommand
        cmd.CommandText = strSQL
        cmd.Parameters.AddWithValue("@selectedstart", SelectedStart)
        cmd.Parameters.AddWithValue("@selectedend", SelectedEnd)
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        Dim reader As Object = cmd.ExecuteReader
        While reader.Read
            ' Recurring bookings are checked day by day in GetBookedRecurDesks, so they are
            ' skipped here; prefixing "" turns a null into empty text, and LCase makes the match
            ' case-insensitive.
            If LCase("" & reader.item("bookingtype")) <> "recurrence" Then
                ResID.Add(reader.Item("booking_id"))
                ResTitle.Add("" & reader.Item("title"))
                DeskID.Add("" & reader.Item("desk_id"))
                EmpFirst.Add("" & reader.Item("firstname"))
                EmpLast.Add("" & reader.Item("lastname"))
                EmpID.Add(reader.Item("employee_id"))
                If BookingType IsNot Nothing Then
                    BookingType.Add("")
                End If
            End If
        End While
        ' The reader is closed before the command is disposed.
        reader.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' The SQL keeps only recurring bookings on the floor whose recurrence window can touch the
    ''' range; each row is then tested day by day and added at most once, at the first day that
    ''' matches.
    ''' </summary>
    Sub GetBookedRecurDesks(ByVal cn As Object, ByVal sFloorID As String, _
                       ByVal SelectedStart As Date, ByVal SelectedEnd As Date, _
                       ByRef ResID As List(Of String), ByRef DeskID As List(Of String), _
                       ByRef EmpFirst As List(Of String), ByRef EmpLast As List(Of String), _
                       ByRef ResTitle As List(Of String), ByRef EmpID As List(Of String), _
                       Optional ByRef BookingType As List(Of String) = Nothing)
        ' The dates are compared with recurrence_start and recurrence_end as text, which orders
        ' correctly only because this format is fixed-width with the year first.
        Dim sSelectedStartStr = SelectedStart.ToString("yyyy-MM-dd")
        Dim sSelectedEndStr = SelectedEnd.ToString("yyyy-MM-dd")

        Dim strSQL = "SELECT _Bookings.booking_id, _Bookings.Title, _Bookings.employee_id, _Bookings.Recurrence,"
        strSQL &= " _Bookings.recurrence_type, _Bookings.recurrence_start, _Bookings.recurrence_end, _Bookings.recurrence_exceptions,"
        strSQL &= " _Employees.FirstName, _Employees.LastName, _Bookings.desk_id"
        strSQL &= " FROM _Bookings INNER JOIN _Employees ON _Bookings.employee_id = _Employees.Id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"
        strSQL &= " WHERE (_Desks.floor_id = @floorid) AND (_Bookings.bookingtype = 'recurrence')"
        ' An empty or null recurrence_start or recurrence_end leaves that side of the window open.
        strSQL &= " AND (_Bookings.recurrence_start = '' OR _Bookings.recurrence_start IS NULL OR _Bookings.recurrence_start <= @selectedend)"
        strSQL &= " AND (_Bookings.recurrence_end = '' OR _Bookings.recurrence_end IS NULL OR _Bookings.recurrence_end >= @selectedstart)"
        Dim cmd = cn.CreateCommand
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        cmd.Parameters.AddWithValue("@selectedstart", sSelectedStartStr)
        cmd.Parameters.AddWithValue("@selectedend", sSelectedEndStr)
        cmd.CommandText = strSQL
        Dim recurReader As Object
        ' If the query fails, the lists are left unchanged and the method returns without raising
        ' an error.
        Try
            recurReader = cmd.ExecuteReader
        Catch ex As Exception
            cmd.Dispose()
            Exit Sub
        End Try

        While recurReader.Read
            Dim bIsBooked = False
            Dim sDays = "" & recurReader.item("recurrence")
            Dim sRecurType = "" & recurReader.item("recurrence_type")
            Dim sRecurStart = "" & recurReader.item("recurrence_start")
            Dim sRecurEnd = "" & recurReader.item("recurrence_end")
            Dim sRecurExceptions = "" & recurReader.item("recurrence_exceptions")
            ' A blank recurrence type is treated as weekly.
            If sRecurType = "" Then sRecurType = "weekly"
            Dim arrExceptions As New List(Of String)
            If sRecurExceptions <> "" Then
                ' Exceptions are a comma-separated list of yyyy-MM-dd dates matched exactly, so
                ' any spaces after the commas stop an entry from matching.
                arrExceptions = sRecurExceptions.Split(",").ToList
            End If

            ' MinValue marks a start date that is missing or unparsable; biweekly bookings then
            ' count every matching weekday.
            Dim baseRecurStart As DateTime = DateTime.MinValue
            If sRecurStart <> "" Then
                If IsDate(sRecurStart) Then
                    baseRecurStart = CDate(sRecurStart)
                End If
            End If

            Dim tmpDay = SelectedStart
            ' The loop is half-open, so from Monday 00:00 to Wednesday 00:00 it checks Monday and
            ' Tuesday only, and it stops as soon as one day matches.
            While tmpDay < SelectedEnd AndAlso bIsBooked = False
                Dim sTmpDate = tmpDay.ToString("yyyy-MM-dd")
                If arrExceptions.IndexOf(sTmpDate) > -1 Then
                    tmpDay = tmpDay.AddDays(1)
                    Continue While
                End If
                ' Days outside the recurrence window are skipped by string comparison, using the
                ' same yyyy-MM-dd form.
                If sRecurStart <> "" AndAlso sTmpDate < sRecurStart Then
                    tmpDay = tmpDay.AddDays(1)
                    Continue While
                End If
                If sRecurEnd <> "" AndAlso sTmpDate > sRecurEnd Then
                    tmpDay = tmpDay.AddDays(1)
                    Continue While
                End If

                If sRecurType = "weekly" Then
                    ' The recurrence column holds two-letter codes such as "Mo,We,Fr", and each
                    ' must equal a GetDayCode result exactly.
                    Dim arrDays = sDays.Split(",").ToList
                    Dim tmpDayCode = GetDayCode(tmpDay.DayOfWeek)
                    If arrDays.IndexOf(tmpDayCode) > -1 Then bIsBooked = True
                ElseIf sRecurType = "biweekly" Then
                    Dim arrDays = sDays.Split(",").ToList
                    Dim tmpDayCode = GetDayCode(tmpDay.DayOfWeek)
                    If arrDays.IndexOf(tmpDayCode) > -1 Then
                        If baseRecurStart <> DateTime.MinValue Then
                            ' The number of whole weeks since the start date decides the week's
                            ' parity: 10 days later gives 1.43, floored to 1, which is odd and not
                            ' booked, while 14 days later gives 2, which is booked. tmpDay keeps
                            ' the time of day of SelectedStart, which adds to the fraction.
                            Dim weeksSinceStart = CInt(Math.Floor((tmpDay - baseRecurStart).TotalDays / 7.0))
                            If weeksSinceStart Mod 2 = 0 Then
                                bIsBooked = True
                            End If
                        Else
                            bIsBooked = True
                        End If
                    End If
                ElseIf sRecurType = "monthly" Then
                    Dim tmpDayNum = 0
                    ' For monthly bookings, the recurrence column holds a day of the month. A
                    ' parse failure leaves 0, which never matches, and a day such as 31 never
                    ' matches in shorter months.
                    Integer.TryParse(sDays, tmpDayNum)
                    If tmpDayNum > 0 AndAlso tmpDay.Day = tmpDayNum Then
                        bIsBooked = True
                    End If
                End If
                tmpDay = tmpDay.AddDays(1)
            End While
            ' A booking is added only once, however many days in the range match.
            If bIsBooked = True Then
                ResID.Add(recurReader.Item("booking_id"))
                EmpID.Add(recurReader.Item("employee_id"))
                EmpFirst.Add("" & recurReader.Item("firstname"))
                EmpLast.Add("" & recurReader.Item("lastname"))
                DeskID.Add("" & recurReader.Item("desk_id"))
                ResTitle.Add("" & recurReader.Item("title"))
                If BookingType IsNot Nothing Then
                    BookingType.Add("recurrence")
                End If
            End If
        End While
        recurReader.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Maps a weekday to the two-letter code stored in the recurrence column, and returns "" for
    ''' any value outside the seven defined days.
    ''' </summary>
    Function GetDayCode(ByVal dow As DayOfWeek) As String
        Select Case dow
            Case DayOfWeek.Sunday
                Return "Su"
            Case DayOfWeek.Monday
                Return "Mo"
            Case DayOfWeek.Tuesday
                Return "Tu"
            Case DayOfWeek.Wednesday
                Return "We"
            Case DayOfWeek.Thursday
                Return "Th"
            Case DayOfWeek.Friday
                Return "Fr"
            Case DayOfWeek.Saturday
                Return "Sa"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Each enabled search helper adds scored labels to the shared arrScores and arrLabels arrays.
    ''' The arrays are then sorted together by ascending score, and the labels are joined into a
    ''' single string response.
    ''' </summary>
    Sub GetSuggestList()
        Dim rst
        Dim strOutput As String = ""
        Dim arrScores(0) As Single
        Dim arrLabels(0) As String

        Dim sRoot = GetRoot_FromEngine(Request)
        Dim sProjectName = Request.Form("projectname")
        Dim sSearchText = Request.Form("searchtext")
        sSearchText = HttpUtility.UrlDecode(sSearchText)
        ' The form strings are converted implicitly to DateTime, so a missing or malformed value
        ' raises an error here.
        Dim dSelectedStart As DateTime = Request.Form("selectedstart")
        Dim dSelectedEnd As DateTime = Request.Form("selectedend")
        Dim sCurrentFloorID As String = Request.Form("currentfloorid")
        Dim bSearchEmps As Boolean = CBool(Request.Form("search_emps"))
        Dim bSearchDesks As Boolean = CBool(Request.Form("search_desks"))
        Dim bSearchAssets As Boolean = CBool(Request.Form("search_assets"))
        Dim bSearchBookings As Boolean = CBool(Request.Form("search_bookings"))

        Dim maxsearchcount As Integer = GetSearchCount(sProjectName, Page)

        opendb(rst, sRoot, sProjectName)
        ' If the session check fails, the connection is closed and nothing is written to the
        ' response.
        If SessionOK(sRoot, sProjectName, Page) Then
            If bSearchDesks = True Then
                GetQS_Desks(sRoot, sProjectName, rst, sSearchText, arrScores, arrLabels, dSelectedStart, dSelectedEnd, sCurrentFloorID, Page, bSearchBookings, maxsearchcount)
            End If
            If bSearchEmps = True Then
                GetQS_Employees(sRoot, sProjectName, rst, sSearchText, arrScores, arrLabels, maxsearchcount)
            End If
            If bSearchAssets = True Then
                GetQS_Assets(sRoot, sProjectName, rst, sSearchText, arrScores, arrLabels, maxsearchcount)
            End If
            If bSearchBookings = True Then
                GetQS_Bookings(sRoot, sProjectName, rst, sSearchText, arrScores, arrLabels, dSelectedStart, dSelectedEnd, Page, maxsearchcount)
            End If
            rst.Close()

            ' sort arr
            Array.Sort(arrScores, arrLabels)
            ' The output starts at index 1 and stops once k equals maxsearchcount, so a limit of 5
            ' writes labels 1 to 5; a limit of 0 never matches and writes every label.
            For k = 1 To UBound(arrScores)
                strOutput &= arrLabels(k)
                If k = maxsearchcount Then
                    Exit For
                End If
            Next k

            'response
            Response.Clear()
            Response.Write(strOutput)
            Response.End()
        Else
            rst.Close()
        End If
    End Sub

    ''' <summary>
    ''' On a valid login, it loads the user's permissions into the session, records the action,
    ''' builds the profile output, issues a token, and stores the username and token cookies; on
    ''' failure, it records the attempt and returns an error message.
    ''' </summary>
    Sub Login()
        Dim rst
        Dim strOutput As String = ""
        Dim sRoot = GetRoot_FromEngine(Request)

        Dim sProjectName As String = Request.Form("projectname")
        Dim sUsername As String = Request.Form("username")
        Dim sPassword As String = Request.Form("password")
        Dim LabelOptions(7) As Object

        Dim strAdminGroupID As String = ""

        opendb(rst, sRoot, sProjectName)
        If ValidLogin(sProjectName, sUsername, strOutput, strAdminGroupID, sPassword, Page, rst) Then
            GetUserPermissions(sProjectName, rst, Session)
            RecordAction(sProjectName, rst, "Login", "Logged in as '" & sUsername & "'", Request, Session)
            strOutput = GetProfile_ProfileName(sRoot, sProjectName, strAdminGroupID, strOutput, sUsername, rst)

            'issue auth token
            Dim sTokenID = IssueAuthToken(sProjectName, sUsername, rst)
            SetSecureCookie(Response, sProjectName & "_obbelia_username", sUsername, 60)
            SetSecureCookie(Response, sProjectName & "_obbelia_token", sTokenID, 60)
            ' Any earlier password cookie is expired, so that only the token identifies the user
            ' from now on.
            SetSecureCookie(Response, sProjectName & "_obbelia_password", "", -1)
        Else
            RecordAction(sProjectName, rst, "Login", "Failed to Login as '" & sUsername & "'", Request, Session)
            strOutput = "Error: username or password not valid."
        End If
        rst.Close()

        Response.Clear()
        Response.Write(strOutput)
        Response.End()
    End Sub

    ''' <summary>
    ''' Decodes Base64 into a UTF-8 string, sizing the character array from GetCharCount so that it
    ''' holds exactly the decoded text; input that is not valid Base64 makes FromBase64String throw.
    ''' </summary>
    Function PassDecode(ByVal sData As String) As String
        Dim encoder As New System.Text.UTF8Encoding()
        Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()
        Dim todecode_byte As Byte() = Convert.FromBase64String(sData)
        Dim charCount As Integer = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length)
        Dim decoded_char As Char() = New Char(charCount - 1) {}
        utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0)
        Return New String(decoded_char)
    End Function

    ''' <summary>
    ''' Deletes the stored token, expires all three cookies, resets the session to the public user,
    ''' and returns the login link HTML.
    ''' </summary>
    Sub Logout()
        Dim rst
        Dim strOutput As String = ""
        Dim sProjectName As String = Request.Form("projectname")

        Dim sRoot = GetRoot_FromEngine(Request)

        opendb(rst, sRoot, sProjectName)

        Dim tokenid = ""
        If IsNothing(Request.Cookies(sProjectName & "_obbelia_token")) = False Then
            tokenid = Request.Cookies(sProjectName & "_obbelia_token").Value
        End If
        ' Without a token cookie, no database row is deleted, but the cookies and session are
        ' still reset.
        If tokenid <> "" Then
            Dim delCmd = rst.CreateCommand
            delCmd.CommandText = "DELETE FROM [_AuthTokens] WHERE token_id = @token"
            delCmd.Parameters.AddWithValue("@token", tokenid)
            delCmd.ExecuteNonQuery()
            delCmd.Dispose()
        End If
        SetSecureCookie(Response, sProjectName & "_obbelia_username", "", -1)
        SetSecureCookie(Response, sProjectName & "_obbelia_token", "", -1)
        SetSecureCookie(Response, sProjectName & "_obbelia_password", "", -1)

        Session(sProjectName & "_username") = "public"
        Session(sProjectName & "_securitygroupid") = "public"
        ' This call has to follow the two assignments above so that the reloaded permissions are
        ' those of the public group.
        GetUserPermissions(sProjectName, rst, Session)

        strOutput = GetProfile_LoginLink(rst)

        rst.Close()
        Response.Clear()
        Response.Write(strOutput)
        Response.End()
    End Sub

    ''' <summary>
    ''' Writes the floor-window HTML built by GetFloorWindows_HTML directly to the response.
    ''' </summary>
    Sub GetFloorWindows()
        Dim sRoot = GetRoot_FromEngine(Request)
        Dim sProjectName = Request.Form("projectname")
        Dim rst
        opendb(rst, sRoot, sProjectName)
        Dim strOutput = GetFloorWindows_HTML(rst, sProjectName, sRoot)
        rst.Close()
        Response.Clear()
        Response.Write(strOutput)
        Response.End()
    End Sub

End Class
