' Splits chosen recurrence tokens off an existing recurring booking into a new booking of their
' own. The request gives a booking id and a comma-separated list of tokens to remove. After
' parameter, lock and access checks, the booking row is read, its recurrence string is rewritten
' without those tokens, and a copy of the booking is inserted that carries only the removed
' tokens. One open connection serves the read, the update, the insert and the audit entry, and the
' new booking's id is the whole response body.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Imports System.Drawing.Color
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Web
Imports PdfiumViewer
Imports Microsoft.Identity.Client
Imports System.Net.Http.Headers
Imports System.Security.Claims

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Sub SplitRecurrence()

        Dim objConnection As Object

        Dim engineroot As String = getroot_fromengine(Request)
        Dim projname As String = Request.Form("projectname")
        Dim bookingid As String = Request.Form("bookingid")
        Dim removedays As String = Request.Form("removedays")

        ' Empty or whitespace-only input stops here with a plain-text error, before any lock,
        ' access or database work is done.
        If Trim(bookingid) = "" Or Trim(removedays) = "" Then
            Response.Clear()
            Response.Write("Error: Missing parameters")
            Response.End()
            Exit Sub
        End If

        ' A non-empty lock message ends the method without writing any response of its own and
        ' without opening the database.
        If getlockmsg(engineroot, projname) <> "" Then
            Exit Sub
        End If

        RequireBookingAccess(engineroot, projname, bookingid)

        opendb(objConnection, engineroot, projname)

        ' ---- read the booking we're splitting ----
        Dim sqlString As String = "SELECT * FROM [_Bookings] WHERE [booking_id] = @id"
        Dim objCommand As Object = objConnection.CreateCommand
        objCommand.CommandText = sqlString
        objCommand.Parameters.AddWithValue("@id", bookingid)
        Dim objDataReader As Object = objCommand.ExecuteReader

        Dim bk_desk_id As String = ""
        Dim bk_employee_id As String = ""
        Dim bk_title As String = ""
        Dim bk_recurrence As String = ""
        Dim bk_recur_type As String = ""
        Dim bk_recur_start As String = ""
        Dim bk_recur_end As String = ""
        Dim bk_recur_exceptions As String = ""
        Dim bk_starttime As String = ""
        Dim bk_endtime As String = ""

        ' If no row matches, every field stays empty, so the recurrence check below reports the
        ' booking as not found; an existing booking with an empty recurrence gets the same error.
        If objDataReader.Read() Then
            bk_desk_id = "" & objDataReader("desk_id")
            bk_employee_id = "" & objDataReader("employee_id")
            bk_title = "" & objDataReader("title")
            bk_recurrence = "" & objDataReader("recurrence")
            bk_recur_type = "" & objDataReader("recurrence_type")
            bk_recur_start = "" & objDataReader("recurrence_start")
            bk_recur_end = "" & objDataReader("recurrence_end")
            bk_recur_exceptions = "" & objDataReader("recurrence_exceptions")
            bk_starttime = NormalizeDateTimeString("" & objDataReader("starttime"))
            bk_endtime = NormalizeDateTimeString("" & objDataReader("endtime"))
        End If

        objDataReader.Close()
        objCommand.Dispose()

        If bk_recurrence = "" Then
            objConnection.Close()
            Response.Clear()
            Response.Write("Error: Booking not found")
            Response.End()
            Exit Sub
        End If

        ' ---- compute new recurrence for original booking ----
        Dim tokens As List(Of String) = bk_recurrence.Split(",").ToList
        ' Matching is exact string equality per token, with no trimming: recurrence "1,3,5" with
        ' removedays "3" keeps "1,5", but removedays "1, 3" yields " 3", which matches nothing, so
        ' only "1" is removed. Every copy of a matching token is dropped.
        Dim removeList As List(Of String) = removedays.Split(",").ToList
        Dim keepTokens As List(Of String) = New List(Of String)

        For Each tok As String In tokens
            If removeList.IndexOf(tok) = -1 Then
                keepTokens.Add(tok)
            End If
        Next

        ' ---- update original booking with new recurrence ----
        sqlString = "UPDATE [_Bookings] SET [recurrence] = @recurrence WHERE [booking_id] = @id"
        objCommand = objConnection.CreateCommand
        objCommand.CommandText = sqlString
        ' If every token is removed, the original booking is saved with an empty recurrence
        ' string.
        objCommand.Parameters.AddWithValue("@recurrence", String.Join(",", keepTokens))
        objCommand.Parameters.AddWithValue("@id", bookingid)
        objCommand.ExecuteNonQuery()
        objCommand.Dispose()

        ' ---- create new booking ----
        Dim newbookingid As String = System.Guid.NewGuid.ToString
        Dim empname As String = GetEmpNameFromID(bk_employee_id, objConnection)

        sqlString = "INSERT INTO [_Bookings] " _
            & "([booking_id], [desk_id], [employee_id], [employee_name], [title], [starttime], [endtime], " _
            & "[bookingtype], [recurrence], [recurrence_type], [recurrence_start], [recurrence_end], [recurrence_exceptions]) " _
            & "VALUES (@newid, @deskid, @empid, @empname, @title, @start, @end, 'recurrence', @recurrence, @recurtype, " _
            & "@recurstart, @recurend, @exceptions)"

        objCommand = objConnection.CreateCommand
        objCommand.CommandText = sqlString
        objCommand.Parameters.AddWithValue("@newid", newbookingid)
        objCommand.Parameters.AddWithValue("@deskid", bk_desk_id)
        objCommand.Parameters.AddWithValue("@empid", bk_employee_id)
        objCommand.Parameters.AddWithValue("@empname", empname)
        objCommand.Parameters.AddWithValue("@title", bk_title)
        objCommand.Parameters.AddWithValue("@start", bk_starttime)
        objCommand.Parameters.AddWithValue("@end", bk_endtime)
        ' The new booking stores removedays exactly as sent, not just the tokens found in the
        ' original, so a token the original never had still appears here. Title, times, recurrence
        ' type, range and exceptions are copied unchanged from the original row.
        objCommand.Parameters.AddWithValue("@recurrence", removedays)
        objCommand.Parameters.AddWithValue("@recurtype", bk_recur_type)
        objCommand.Parameters.AddWithValue("@recurstart", bk_recur_start)
        objCommand.Parameters.AddWithValue("@recurend", bk_recur_end)
        objCommand.Parameters.AddWithValue("@exceptions", bk_recur_exceptions)
        objCommand.ExecuteNonQuery()
        objCommand.Dispose()

        ' The audit entry is written while the connection is still open and names the original id,
        ' the removed tokens and the new id.
        recordaction(projname, objConnection, "Split Recurrence", "Split recurring booking " & bookingid & ": removed " & removedays & " → new booking " & newbookingid, Request, Session)
        objConnection.Close()

        Response.Clear()
        ' On success the caller receives only the new booking id as text, while each error path
        ' above writes a message starting with "Error:".
        Response.Write(newbookingid)
        Response.End()

    End Sub

End Class
