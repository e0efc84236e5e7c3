' Splits a date range out of a recurring booking into a separate new series. The single method
' reads the booking id and an inclusive start and end date from the posted form, validates them,
' then loads the original booking row. It inserts a copy limited to that range, carrying over only
' the original exceptions that fall inside it, and then adds every day of the range to the
' original row's exception list. The response body is either the new booking id or a message
' starting with "Error:". The database work runs only when GetLockMsg returns an empty string for
' the project.
Imports System.Data.OleDb
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports PdfiumViewer
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Web.UI
Imports System.Web
Imports System.Web.Services
Imports System.Net.Mail
Imports System.Security.Cryptography

Partial Public Class DetailForm
    Inherits System.Web.UI.Page
    Public Sub SplitRangeFromSeries()
        Dim root As String = GetRoot_FromEngine(Request)
        Dim x_projectname As String
        Dim x_bookingid As String
        Dim x_startdate As String
        Dim x_enddate As String
        x_projectname = Request.Form.Item("projectname")
        x_bookingid = Request.Form.Item("bookingid")
        x_startdate = Request.Form.Item("startdate")
        x_enddate = Request.Form.Item("enddate")

        ' The project name is not checked here. Any of the three other values that is empty or
        ' only spaces ends the request with an error.
        If Trim(x_bookingid) = "" Or Trim(x_startdate) = "" Or Trim(x_enddate) = "" Then
            Response.Clear()
            Response.Write("Error: Missing parameters")
            Response.End()
            Exit Sub
        End If

        Dim openStart As DateTime
        Dim openEnd As DateTime
        ' Only the first 10 characters are parsed, so a value in "yyyy-MM-dd HH:mm:ss" form is
        ' reduced to its date part. Shorter strings are used as they are and fail the exact
        ' format.
        If Not DateTime.TryParseExact(x_startdate.Substring(0, Math.Min(10, x_startdate.Length)), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, openStart) OrElse Not DateTime.TryParseExact(x_enddate.Substring(0, Math.Min(10, x_enddate.Length)), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, openEnd) Then
            Response.Clear()
            Response.Write("Error: Invalid date format")
            Response.End()
            Exit Sub
        End If
        ' A reversed range is reduced to the single start day instead of being rejected.
        If openEnd < openStart Then openEnd = openStart
        ' The day count is inclusive. Equal dates count as 1, so 366 calendar days pass and 367
        ' are rejected.
        If CInt((openEnd - openStart).TotalDays) + 1 > 366 Then
            Response.Clear()
            Response.Write("Error: Range too large (max 366 days)")
            Response.End()
            Exit Sub
        End If

        ' When a lock message is present, nothing below runs and no response text is written by
        ' this method.
        If GetLockMsg(root, x_projectname) = "" Then
            ' The access check runs before the connection is opened and before any row is read or
            ' changed.
            RequireBookingAccess(root, x_projectname, x_bookingid)

            Dim objConnection As Object = Nothing
            opendb(objConnection, root, x_projectname)
            Dim objCommand As Object = objConnection.CreateCommand
            Dim strSQL As String = "SELECT * FROM [_Bookings] WHERE [booking_id] = @id"
            objCommand.CommandText = strSQL
            objCommand.Parameters.AddWithValue("@id", x_bookingid)
            Dim objRecordset As Object = objCommand.ExecuteReader

            Dim x_deskid As String = ""
            Dim x_employeeid As String = ""
            Dim x_employeename As String = ""
            Dim x_title As String = ""
            Dim x_recurrence As String = ""
            Dim x_recurrencetype As String = ""
            Dim x_recurrencestart As String = ""
            Dim x_recurrenceend As String = ""
            Dim x_recurrenceexceptions As String = ""
            Dim x_starttime As String = ""
            Dim x_endtime As String = ""

            ' If no row matches the id, every field stays empty. The empty recurrence then causes
            ' the "not a recurring series" error below.
            If objRecordset.Read Then
                x_deskid = "" & objRecordset.Item("desk_id")
                x_employeeid = "" & objRecordset.Item("employee_id")
                x_employeename = "" & objRecordset.Item("employee_name")
                x_title = "" & objRecordset.Item("title")
                x_recurrence = "" & objRecordset.Item("recurrence")
                x_recurrencetype = "" & objRecordset.Item("recurrence_type")
                x_recurrencestart = "" & objRecordset.Item("recurrence_start")
                x_recurrenceend = "" & objRecordset.Item("recurrence_end")
                x_recurrenceexceptions = "" & objRecordset.Item("recurrence_exceptions")
                x_starttime = NormalizeDateTimeString("" & objRecordset.Item("starttime"))
                x_endtime = NormalizeDateTimeString("" & objRecordset.Item("endtime"))
            End If
            objRecordset.Close()
            objCommand.Dispose()

            If x_recurrence = "" Then
                objConnection.Close()
                Response.Clear()
                Response.Write("Error: Booking is not a recurring series")
                Response.End()
                Exit Sub
            End If

            Dim timeOfDayStart As String = ""
            ' NormalizeDateTimeString output of at least 19 characters is assumed to start with a
            ' 10-character date. Substring(10) keeps the separator and the time, for example "
            ' 09:00:00". With shorter values only the date is stored.
            If x_starttime.Length >= 19 Then timeOfDayStart = x_starttime.Substring(10)
            Dim timeOfDayEnd As String = ""
            If x_endtime.Length >= 19 Then timeOfDayEnd = x_endtime.Substring(10)

            ' The start and end are both placed on the first day of the range, so the new series
            ' keeps the original's times of day but starts at openStart.
            Dim newStartDT As String = openStart.ToString("yyyy-MM-dd") & timeOfDayStart
            Dim newEndDT As String = openStart.ToString("yyyy-MM-dd") & timeOfDayEnd

            ' Exceptions from the original are copied only when they parse as yyyy-MM-dd and lie
            ' within the range. Entries that fail to parse are dropped from the new series.
            Dim newExcList As New List(Of String)
            If x_recurrenceexceptions <> "" Then
                For Each d As String In x_recurrenceexceptions.Split(","c)
                    Dim ds As String = d.Trim()
                    Dim dd As DateTime
                    If DateTime.TryParseExact(ds, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dd) Then
                        If dd >= openStart AndAlso dd <= openEnd Then newExcList.Add(ds)
                    End If
                Next
            End If
            Dim newExceptionsStr As String = String.Join(",", newExcList)

            Dim newId As String = Guid.NewGuid.ToString
            ' The booking type is fixed to 'recurrence'. The new series takes the split range as
            ' its recurrence start and end, and every other descriptive field is copied from the
            ' original row.
            strSQL = "INSERT INTO [_Bookings] ([booking_id], [desk_id], [employee_id], [employee_name], [title], [starttime], [endtime], [bookingtype], [recurrence], [recurrence_type], [recurrence_start], [recurrence_end], [recurrence_exceptions]) VALUES (@newid, @deskid, @empid, @empname, @title, @start, @end, 'recurrence', @recurrence, @recurtype, @recurstart, @recurend, @exceptions)"
            objCommand = objConnection.CreateCommand
            objCommand.CommandText = strSQL
            objCommand.Parameters.AddWithValue("@newid", newId)
            objCommand.Parameters.AddWithValue("@deskid", x_deskid)
            objCommand.Parameters.AddWithValue("@empid", x_employeeid)
            objCommand.Parameters.AddWithValue("@empname", x_employeename)
            objCommand.Parameters.AddWithValue("@title", x_title)
            objCommand.Parameters.AddWithValue("@start", newStartDT)
            objCommand.Parameters.AddWithValue("@end", newEndDT)
            objCommand.Parameters.AddWithValue("@recurrence", x_recurrence)
            objCommand.Parameters.AddWithValue("@recurtype", x_recurrencetype)
            objCommand.Parameters.AddWithValue("@recurstart", openStart.ToString("yyyy-MM-dd"))
            objCommand.Parameters.AddWithValue("@recurend", openEnd.ToString("yyyy-MM-dd"))
            objCommand.Parameters.AddWithValue("@exceptions", newExceptionsStr)
            objCommand.ExecuteNonQuery()
            objCommand.Dispose()

            ' The original exceptions are kept as stored. Each day of the range is appended only
            ' when that exact string is not already listed, so a 3-day range adds at most 3
            ' entries.
            Dim oldExList As New List(Of String)
            If x_recurrenceexceptions <> "" Then oldExList = x_recurrenceexceptions.Split(","c).ToList()
            Dim scan As DateTime = openStart
            While scan <= openEnd
                Dim sd As String = scan.ToString("yyyy-MM-dd")
                If oldExList.IndexOf(sd) = -1 Then oldExList.Add(sd)
                scan = scan.AddDays(1)
            End While
            Dim oldExceptionsStr As String = String.Join(",", oldExList)
            ' Only the exception list of the original row changes, and its recurrence start and
            ' end stay as they were. The insert and this update are separate commands.
            strSQL = "UPDATE [_Bookings] SET [recurrence_exceptions] = @exceptions WHERE [booking_id] = @id"
            objCommand = objConnection.CreateCommand
            objCommand.CommandText = strSQL
            objCommand.Parameters.AddWithValue("@exceptions", oldExceptionsStr)
            objCommand.Parameters.AddWithValue("@id", x_bookingid)
            objCommand.ExecuteNonQuery()
            objCommand.Dispose()

            ' The log entry is written through the same connection, so it has to run before the
            ' connection is closed.
            RecordAction(x_projectname, objConnection, "Split Range From Series", "Split " & openStart.ToString("yyyy-MM-dd") & " — " & openEnd.ToString("yyyy-MM-dd") & " from recurring booking " & x_bookingid & " → new series " & newId, Request, Session)
            objConnection.Close()

            Response.Clear()
            ' The new series id is the whole response body, which the caller can use to refer to
            ' the split-off booking.
            Response.Write(newId)
            Response.End()
        End If
    End Sub
End Class
