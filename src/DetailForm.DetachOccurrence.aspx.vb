' Splits one date out of a recurring booking on a posted request, after checking the form fields,
' the folder lock and booking access. It reads the parent row and refuses a date already in its
' comma-separated recurrence_exceptions. It then inserts a single-day booking copying the parent's
' desk, employee and title, linked back through recurrence_parent_id. Only after that insert is
' the date appended to the parent's exceptions and the action logged. Failures answer with plain
' text starting "Error:", and success answers with the new booking id alone.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Web.UI


Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ' Detach a single occurrence from the parent recurring booking:
    ' add its date to the parent's recurrence_exceptions, and create a new
    ' standalone booking for that date.
    Public Sub DetachOccurrence()
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim foldername As String = Request.Form("projectname")

        Dim bookingid As String = Request.Form("bookingid")    ' parent booking id
        Dim occDate As String = Request.Form("date")           ' occurrence date

        ' Trim turns a missing form field (Nothing) into an empty string, so absent and blank
        ' parameters are both refused here.
        If Trim(bookingid) = "" Or Trim(occDate) = "" Then
            Response.Clear()
            Response.Write("Error: Missing parameters")
            Response.End()
            Exit Sub
        End If

        Dim locked As String = _Misc.GetLockMsg(root, foldername)
        ' The method stops here with no output of its own whenever the lock check returns any
        ' text.
        If locked <> "" Then Exit Sub

        RequireBookingAccess(root, foldername, bookingid)

        Dim myConn As Object
        _Misc.opendb(myConn, root, foldername)

        ' Fetch parent booking fields
        Dim parentDeskId As String = ""
        Dim parentEmpId As String = ""
        Dim parentTitle As String = ""
        Dim sql As String = "SELECT [desk_id], [employee_id], [title], [recurrence_exceptions] FROM [_Bookings] WHERE [booking_id] = @id"

        Dim myCmd As Object = myConn.CreateCommand()
        myCmd.CommandText = sql
        myCmd.Parameters.AddWithValue("@id", bookingid)
        Dim objReader As Object = myCmd.ExecuteReader()
        Dim parentExceptions As String = ""
        If objReader.Read() Then
            ' Concatenating with an empty string turns a null column into an empty string, so the
            ' checks below compare plain strings.
            parentDeskId = "" & objReader.Item("desk_id")
            parentEmpId = "" & objReader.Item("employee_id")
            parentTitle = "" & objReader.Item("title")
            parentExceptions = "" & objReader.Item("recurrence_exceptions")
        End If
        objReader.Close()
        myCmd.Dispose()

        ' An empty desk id stands for "no row read", since only a successful Read fills these
        ' fields.
        If parentDeskId = "" Then
            myConn.Close()
            Response.Clear()
            Response.Write("Error: Parent booking not found")
            Response.End()
            Exit Sub
        End If

        ' The date is matched as an exact string against each stored entry, with no trimming, so
        ' an entry saved as " X" does not match "X".
        If parentExceptions <> "" AndAlso parentExceptions.Split(",").ToList.IndexOf(occDate) <> -1 Then
            myConn.Close()
            Response.Clear()
            Response.Write("Error: Occurrence already detached")
            Response.End()
            Exit Sub
        End If

        ' Create new standalone booking (single-day) for the occurrence date
        Dim newBookingId As String = System.Guid.NewGuid().ToString()

        ' The new booking covers the whole day, from midnight to 23:59, whatever the parent's own
        ' times were.
        Dim newStartStr As String = occDate & " 00:00:00"
        Dim newEndStr As String = occDate & " 23:59:00"
        Dim empname As String = _Employee.GetEmpNameFromID(parentEmpId, myConn)

        sql = "INSERT INTO [_Bookings] ([booking_id], [desk_id], [employee_id], [employee_name], [title], [starttime], [endtime], [bookingtype], [recurrence_parent_id]) VALUES (@newid, @deskid, @empid, @empname, @title, @start, @end, '', @parentid)"
        myCmd = myConn.CreateCommand()
        myCmd.CommandText = sql
        myCmd.Parameters.AddWithValue("@newid", newBookingId)
        myCmd.Parameters.AddWithValue("@deskid", parentDeskId)
        myCmd.Parameters.AddWithValue("@empid", parentEmpId)
        myCmd.Parameters.AddWithValue("@empname", empname)
        myCmd.Parameters.AddWithValue("@title", parentTitle)
        myCmd.Parameters.AddWithValue("@start", newStartStr)
        myCmd.Parameters.AddWithValue("@end", newEndStr)
        myCmd.Parameters.AddWithValue("@parentid", bookingid)
        myCmd.ExecuteNonQuery()
        myCmd.Dispose()

        ' Add the occurrence date to the parent's recurrence_exceptions
        ' unless it is already listed.
        Dim parts As New List(Of String)
        ' Splitting an empty string would give one empty entry, which this check keeps out of the
        ' rebuilt list.
        If parentExceptions <> "" Then parts = parentExceptions.Split(",").ToList
        ' A second call for the same date is refused before the insert above, so the list
        ' normally gains a new entry here.
        If parts.IndexOf(occDate) = -1 Then
            parts.Add(occDate)
        End If
        ' Joining with "," keeps the same format that the duplicate check above splits on.
        parentExceptions = String.Join(",", parts)

        sql = "UPDATE [_Bookings] SET [recurrence_exceptions] = @exceptions WHERE [booking_id] = @id"
        myCmd = myConn.CreateCommand()
        myCmd.CommandText = sql
        myCmd.Parameters.AddWithValue("@exceptions", parentExceptions)
        myCmd.Parameters.AddWithValue("@id", bookingid)
        myCmd.ExecuteNonQuery()
        myCmd.Dispose()

        ' The log entry names the parent, the date and the new id, and it is written before the
        ' connection closes.
        _Misc.RecordAction(foldername, myConn, "Detach Occurrence", "Detached occurrence " & occDate & " from recurring booking " & bookingid & " → new booking " & newBookingId, Request, Session)

        myConn.Close()

        Response.Clear()
        ' On success the body holds only the GUID, so callers can tell it from the "Error:"
        ' replies.
        Response.Write(newBookingId)
        Response.End()
    End Sub

End Class
