' Page code that renders the requester and assignee fields of a service request, and handles AJAX
' posts that delete bookings or remove dates from a recurring booking. The two render functions
' return HTML fragments built from either the session user (new record) or an open data reader
' (existing record). Managers get a click target that calls LoadAjaxPopup for an employee picker.
' The two delete handlers read their inputs from Request.Form and open their own connection. Each
' writes a plain-text reply and ends the response, so the client reads an empty string or a
' message.
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Data.OleDb.OleDbConnection
Imports System.Globalization

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Function GetRequestRequestedBy(MyReader As Object, sRequestID As String, cn As Object, sMode As String, sProjectname As String) As String

        Dim RequestedByEmpID As String
        Dim RequestedByEmpName As String
        Dim sHTML As String

        ' A new request has no row yet, so the requester is the logged-in user; otherwise the id
        ' comes from the reader's employee_id column. Concatenating with "" turns a DBNull column
        ' into an empty string.
        If sMode = "new" Then
            RequestedByEmpID = _Employee.GetEmpIDFromUsername(Session(sProjectname & "_username"), cn)
            RequestedByEmpName = _Employee.GetEmpNameFromID(RequestedByEmpID, cn)
        Else
            RequestedByEmpID = "" & MyReader.Item("employee_id")
            RequestedByEmpName = _Employee.GetEmpNameFromID(RequestedByEmpID, cn)
        End If

        ' "live" mode yields encoded plain text only; any other mode yields the editable field
        ' markup that the client finds by its fieldname and empid attributes.
        If sMode = "live" Then
            sHTML = HttpUtility.HtmlEncode(RequestedByEmpName)
        Else
            sHTML = ""
            sHTML = sHTML & "<div class=""fldValue nodrag"">"
            ' Only users with Manage_Service_Requests get the dropdown icon that opens the
            ' employee picker for this request. The id is JavaScript-encoded and then
            ' attribute-encoded because it sits in a string inside an onclick attribute.
            If Session(sProjectname & "_Permissions").Manage_Service_Requests = True Then
                sHTML = sHTML & "<svg class=""imgdropdown"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sRequestID)) & "')""><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
            End If
            sHTML = sHTML & "<div fieldname=""employee_id"" empid=""" & HttpUtility.HtmlAttributeEncode(RequestedByEmpID) & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(RequestedByEmpName) & "</div>"
            sHTML = sHTML & "</div>"
        End If

        Return sHTML

    End Function

    Function GetRequestAssignedTo(sRecID As String, sFieldValue As String, MyReader As Object, sProjectName As String, cn As Object, sMode As String) As String

        Dim AssignedEmpName As String
        Dim AssignedEmpID As String = ""
        Dim sHTML As String = ""

        ' In new mode sFieldValue is taken as an employee id and kept only when the name lookup
        ' returns a non-empty name, so an unknown id leaves empid blank.
        If sMode = "new" Then
            If sFieldValue <> "" Then
                'passed value is empid
                AssignedEmpName = _Employee.GetEmpNameFromID(sFieldValue, cn)
                If AssignedEmpName <> "" Then AssignedEmpID = sFieldValue
            End If
        Else
            AssignedEmpID = "" & MyReader.Item("assignedto")
            AssignedEmpName = _Employee.GetEmpNameFromID(AssignedEmpID, cn)
        End If

        ' Managers get the whole field as the click target, with a fourth popup argument
        ' 'requestassignedto' that the other picker call does not pass; everyone else gets the
        ' same div without the onclick.
        If Session(sProjectName & "_Permissions").Manage_Service_Requests = True Then
            sHTML = "<div fieldname=""assignedto"" class=""bgdropdown"" " & _
                    " empid=""" & HttpUtility.HtmlAttributeEncode(AssignedEmpID) & """ fieldtype=""readonly"" " & _
                    "onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sRecID)) & "','requestassignedto')"">" & HttpUtility.HtmlEncode(AssignedEmpName) & "</div>"

        Else
            sHTML = "<div fieldname=""assignedto"" empid=""" & HttpUtility.HtmlAttributeEncode(AssignedEmpID) & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(AssignedEmpName) & "</div>"

        End If
        Return sHTML

    End Function

    ''' <summary>
    ''' Handles a post of comma-separated booking ids. Each id the user may change is deleted,
    ''' logged and notified, and ids the user may not change are counted. The reply is a calendar
    ''' message or a skip summary.
    ''' </summary>
    Sub DeleteBookings()

        Dim sSQL As String, strMessage As String = ""
        Dim arrEmpIDs As New ArrayList
        Dim RowCnt As Integer, NotRowCnt As Integer

        Dim maxrows As Integer, sRootPath As String, sProjectName As String, cn
        Dim sIDs As String, iCount As Integer

        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sIDs = Request.Form("ids")

        'check for system lock
        Dim sLockMsg As String = _Misc.GetLockMsg(sRootPath, sProjectName)
        ' While the system lock is set, the handler returns without writing a reply or opening the
        ' connection.
        If sLockMsg <> "" Then Exit Sub

        If Trim(sIDs) = "" Then Exit Sub

        'convert it to an array
        Dim arrIDs() As String
        arrIDs = Split(sIDs, ",")
        maxrows = UBound(arrIDs)

        _Misc.opendb(cn, sRootPath, sProjectName)
        RowCnt = 0
        NotRowCnt = 0

        For iCount = 0 To maxrows
            ' Empty entries are skipped without being counted, so "5,,7" or a trailing comma
            ' deletes two bookings.
            If Trim(arrIDs(iCount)) <> "" Then

                If CanChangeBooking(sProjectName, arrIDs(iCount), cn) = False Then
                    NotRowCnt += 1
                Else
                    Dim sEmpId As String
                    Dim sBookingTitle As String

                    ' The title and owner are read before the DELETE below because the row is gone
                    ' afterwards and both are needed for the log entry and the notifications.
                    RowCnt += 1
                    sBookingTitle = GetLogBookingTitle(cn, arrIDs(iCount))
                    sEmpId = _Employee.GetEmpIDFromBookingID(arrIDs(iCount), cn)

                    ' Owners are kept only once so that each owner's calendar file is rebuilt once
                    ' after the loop.
                    If arrEmpIDs.IndexOf(sEmpId) = -1 Then arrEmpIDs.Add(sEmpId)

                    'move to recycle bin
                    Try
                        ' This runs while the booking row still exists. An exception from it is
                        ' caught, and the DELETE below runs anyway.
                        _RecycleBin.MoveToRecycleBin(sRootPath, sProjectName, "booking", arrIDs(iCount), cn, Request, Session)
                    Catch ex As Exception

                    End Try

                    sSQL = "Delete from [_Bookings] where booking_id = @bid"
                    Dim SqlCmd = cn.CreateCommand
                    SqlCmd.CommandText = sSQL
                    SqlCmd.Parameters.AddWithValue("@bid", arrIDs(iCount))
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Dispose()

                    _Misc.RecordAction(sProjectName, cn, "Delete Booking", "Deleted Booking: '" & sBookingTitle & "'", Request, Session)
                    _Misc.SendBookingCancelNotification(sProjectName, cn, Page, sEmpId, sBookingTitle)
                    _Misc.CreateNotification(sProjectName, cn, Session, sEmpId, "booking_cancelled", "Booking Cancelled", "Your booking has been cancelled: " & sBookingTitle, "employee", sEmpId)

                End If
            End If
        Next

        'update the calendar files
        For iCount = 0 To arrEmpIDs.Count - 1
            ' Each pass replaces strMessage, so only the last owner's result is kept. A second
            ' call with an empty employee argument is made on every pass.
            strMessage = _Asset.CreateCalendarFile(sRootPath, sProjectName, arrEmpIDs.Item(iCount), cn, Page, "false")
            strMessage &= " " & _Asset.CreateCalendarFile(sRootPath, sProjectName, "", cn, Page, "false")
        Next

        ' When bookings of more than one owner were deleted, the calendar message is dropped.
        If arrEmpIDs.Count > 1 Then
            strMessage = ""
        End If

        ' Skipped rows override any calendar message. For example, one deleted and two refused
        ' gives "Only your own bookings were deleted. 2 were skipped.", and one refused gives "1
        ' was skipped.".
        If NotRowCnt > 0 Then
            If RowCnt = 0 Then
                strMessage = "Error: You can only delete your own bookings."
            Else
                strMessage = "Only your own bookings were deleted. " & NotRowCnt & If(NotRowCnt <> 1, " were", " was") & " skipped."
            End If
        End If

        cn.Close()
        Response.Clear()
        Response.Write(Trim(strMessage))
        Response.End()

    End Sub

    ''' <summary>
    ''' Replies with an empty string on success, or with an "Error:" message on bad input.
    ''' </summary>
    Sub DeleteOccurrence()
        ' Deletes a single occurrence (date), or a range of dates, from a recurring booking.
        ' The dates are added to the recurrence exceptions and matching child bookings are removed.
        ' Ranges longer than 366 days are rejected.
        Dim cn As Object
        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sBookingID As String = Request.Form("bookingid")
        Dim sDate As String = Request.Form("date")
        Dim sEndDate As String = Request.Form("enddate")

        If Trim(sBookingID) = "" Or Trim(sDate) = "" Then
            Response.Clear()
            Response.Write("Error: Missing parameters")
            Response.End()
            Exit Sub
        End If

        Dim sLockMsg As String = _Misc.GetLockMsg(sRootPath, sProjectName)
        If sLockMsg <> "" Then Exit Sub

        ' Access is checked before the dates are parsed, so an unauthorised caller is handled
        ' there whatever dates were posted.
        RequireBookingAccess(sRootPath, sProjectName, sBookingID)

        ' Build list of dates to delete
        Dim aDates As New System.Collections.Generic.List(Of String)
        Dim dtStart As Date
        ' Only the first ten characters are parsed, so a value with a time part after the date is
        ' still accepted.
        If Not Date.TryParseExact(sDate.Substring(0, Math.Min(10, sDate.Length)), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtStart) Then
            Response.Clear()
            Response.Write("Error: Invalid date format")
            Response.End()
            Exit Sub
        End If
        Dim dtEnd As Date = dtStart
        ' The raw strings are compared, so an end value that differs only in its time part is
        ' still parsed as a range.
        If Trim(sEndDate) <> "" AndAlso sEndDate <> sDate Then
            If Not Date.TryParseExact(sEndDate.Substring(0, Math.Min(10, sEndDate.Length)), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtEnd) Then
                Response.Clear()
                Response.Write("Error: Invalid end-date format")
                Response.End()
                Exit Sub
            End If
            ' An end before the start is clamped, so the range becomes the single start day.
            If dtEnd < dtStart Then dtEnd = dtStart
        End If

        ' The count includes both ends. For example, a start on the 1st and an end on the 3rd give
        ' 3, which also sets the log wording below.
        Dim iDayCount As Integer = CInt((dtEnd - dtStart).TotalDays) + 1

        If iDayCount > 366 Then
            Response.Clear()
            Response.Write("Error: Range too large (max 366 days)")
            Response.End()
            Exit Sub
        End If

        Dim dtCursor As Date = dtStart
        While dtCursor <= dtEnd
            aDates.Add(dtCursor.ToString("yyyy-MM-dd"))
            dtCursor = dtCursor.AddDays(1)
        End While

        _Misc.opendb(cn, sRootPath, sProjectName)

        ' --- Add the dates to the recurrence exceptions ---
        Dim sExceptions As String = ""
        Dim sSQL As String = "SELECT [recurrence_exceptions] FROM [_Bookings] WHERE [booking_id] = @id"
        Dim SqlCmd = cn.CreateCommand
        SqlCmd.CommandText = sSQL
        SqlCmd.Parameters.AddWithValue("@id", sBookingID)
        Dim MyReader = SqlCmd.ExecuteReader
        If MyReader.Read Then
            sExceptions = "" & MyReader.Item("recurrence_exceptions")
        End If
        MyReader.Close()
        SqlCmd.Dispose()

        Dim aExceptions As New System.Collections.Generic.List(Of String)

        If sExceptions <> "" Then
            aExceptions = sExceptions.Split(","c).ToList
        End If
        ' Dates already present in the list are not added again, so repeating the call leaves the
        ' column unchanged. Matching uses exact strings in yyyy-MM-dd form.
        For Each sD As String In aDates
            If aExceptions.IndexOf(sD) = -1 Then aExceptions.Add(sD)
        Next

        sExceptions = String.Join(",", aExceptions)
        sSQL = "UPDATE [_Bookings] SET [recurrence_exceptions] = @exceptions WHERE [booking_id] = @id"
        SqlCmd = cn.CreateCommand
        SqlCmd.CommandText = sSQL
        SqlCmd.Parameters.AddWithValue("@exceptions", sExceptions)
        SqlCmd.Parameters.AddWithValue("@id", sBookingID)
        SqlCmd.ExecuteNonQuery()
        SqlCmd.Dispose()

        ' --- Delete matching child bookings from [_Bookings] ---
        Dim sUpperDate As String = dtEnd.AddDays(1).ToString("yyyy-MM-dd")

        ' Child occurrences are matched on a half-open range from the start date up to the day
        ' after the end. This catches any start time on the last day, because a time on that day
        ' sorts below the next date.
        sSQL = "DELETE FROM [_Bookings] WHERE [recurrence_parent_id] = @parentid AND [starttime] >= @startdate AND [starttime] < @upperdate"
        SqlCmd = cn.CreateCommand
        SqlCmd.CommandText = sSQL
        SqlCmd.Parameters.AddWithValue("@parentid", sBookingID)
        SqlCmd.Parameters.AddWithValue("@startdate", dtStart.ToString("yyyy-MM-dd"))
        SqlCmd.Parameters.AddWithValue("@upperdate", sUpperDate)
        SqlCmd.ExecuteNonQuery()
        SqlCmd.Dispose()

        Dim sEventDetail As String
        If iDayCount > 1 Then
            sEventDetail = "Deleted " & iDayCount & " occurrences (" & dtStart.ToString("yyyy-MM-dd") & " — " & dtEnd.ToString("yyyy-MM-dd") & ") from recurring booking " & sBookingID
        Else
            ' A single day is logged with the date text as posted, including any time part.
            sEventDetail = "Deleted occurrence " & sDate & " from recurring booking " & sBookingID
        End If

        _Misc.RecordAction(sProjectName, cn, "Delete Occurrence", sEventDetail, Request, Session)

        cn.Close()

        Response.Clear()
        Response.Write("")
        Response.End()

    End Sub

End Class
