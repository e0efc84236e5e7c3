' Serves three page actions for a per-employee notification feed: reading the latest items as
' JSON, marking unread items read, and deleting all of them. Each action takes the project name
' from the posted form, reads that project's username from session, maps it to an employee id and
' runs one parameterised command on the project database. Anonymous or "public" sessions and
' unmatched employees get the default reply without touching any rows. Only GetNotifications calls
' EnsureNotificationsTable, so the other two actions rely on the table already existing.
Imports System
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Linq
Imports System.Web.UI

Partial Class AjaxAction
    Inherits System.Web.UI.Page

#Region "Notifications System"

    Public Sub GetNotifications()
        ' Default reply for anonymous users, unknown employees or any failure. The built JSON
        ' replaces it only at the end, so partial output is never sent.
        Dim jsonResp As String = "{""unread"":0,""notifications"":[]}"
        Dim rootFolder As String = _Misc.GetRoot_FromEngine(Request)
        Dim ProjectName As String = Request.Form("projectname")
        ' Falls back to the query string so the feed can also be fetched by GET.
        If ProjectName = "" Then ProjectName = Request.QueryString("projectname")
        Dim username As String = "" & Session(ProjectName & "_username")
        If username <> "" AndAlso username <> "public" Then
            Dim cn As Object = Nothing
            Try
                _Misc.opendb(cn, rootFolder, ProjectName)
                _Misc.EnsureNotificationsTable(cn)

                Dim empid As String = _Employee.GetEmpIDFromUsername(username, cn)
                If empid <> "" Then
                    ' -- Count unread --
                    Dim cmdCount As Object = cn.CreateCommand
                    ' is_read is stored and compared as the text '0' or '1', not as a boolean.
                    cmdCount.CommandText = "SELECT COUNT(*) FROM [_Notifications] WHERE [employee_id] = @empid AND [is_read] = '0'"
                    cmdCount.Parameters.AddWithValue("@empid", empid)
                    Dim unreadCount As Integer = cmdCount.ExecuteScalar
                    cmdCount.Dispose()

                    ' -- Get last 20 notifications --
                    Dim cmd As Object = cn.CreateCommand
                    Dim sql As String
                    ' SQLite needs LIMIT where other providers use TOP (20). The @empid parameter
                    ' is bound the same way for both.
                    If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
                        sql = "SELECT * FROM [_Notifications] WHERE [employee_id] = @empid ORDER BY [created_date] DESC LIMIT 20"
                    Else
                        sql = "SELECT TOP (20) * FROM [_Notifications] WHERE [employee_id] = @empid ORDER BY [created_date] DESC"
                    End If
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@empid", empid)
                    Dim rs As Object = cmd.ExecuteReader

                    Dim sb As New System.Text.StringBuilder
                    sb.Append("{""unread"":" & unreadCount & ",""notifications"":[")
                    Dim first As Boolean = True
                    While rs.Read
                        ' Writes a separator before every element except the first, so an empty
                        ' result yields "[]".
                        If Not first Then sb.Append(",")
                        first = False
                        sb.Append("{")
                        sb.Append("""id"":""" & EscapeJsonString("" & rs("notification_id")) & """,")
                        sb.Append("""event_type"":""" & EscapeJsonString("" & rs("event_type")) & """,")
                        sb.Append("""title"":""" & EscapeJsonString("" & rs("title")) & """,")
                        sb.Append("""message"":""" & EscapeJsonString("" & rs("message")) & """,")
                        sb.Append("""link_entity"":""" & EscapeJsonString("" & rs("link_entity")) & """,")
                        sb.Append("""link_id"":""" & EscapeJsonString("" & rs("link_id")) & """,")
                        ' is_read is not escaped and goes out as the string "0" or "1", so clients
                        ' must compare strings.
                        sb.Append("""is_read"":""" & ("" & rs("is_read")) & """,")
                        sb.Append("""created_date"":""" & EscapeJsonString("" & rs("created_date")) & """")
                        sb.Append("}")
                    End While
                    rs.Close()
                    cmd.Dispose()
                    sb.Append("]}")
                    ' Assigned only after the reader closes, so an exception mid-loop leaves the
                    ' default reply in place.
                    jsonResp = sb.ToString
                End If
                cn.Close()
            Catch ex As Exception
                If cn IsNot Nothing Then
                    Try : cn.Close() : Catch : End Try
                End If
            End Try
        End If
        Response.Clear()
        Response.Write(jsonResp)
        ' Response.End stops further page processing, so nothing else is appended to the JSON.
        Response.End()
    End Sub

    Public Sub MarkNotificationsRead()
        Dim rootFolder As String = _Misc.GetRoot_FromEngine(Request)
        Dim ProjectName As String = Request.Form("projectname")
        Dim username As String = "" & Session(ProjectName & "_username")
        If username <> "" AndAlso username <> "public" Then
            Dim cn As Object = Nothing
            Try
                _Misc.opendb(cn, rootFolder, ProjectName)
                Dim empid As String = _Employee.GetEmpIDFromUsername(username, cn)
                If empid <> "" Then
                    Dim cmd As Object = cn.CreateCommand
                    ' The unread filter confines the update to rows not yet read. The reply is
                    ' "ok" even when this fails.
                    cmd.CommandText = "UPDATE [_Notifications] SET [is_read] = '1' WHERE [employee_id] = @empid AND [is_read] = '0'"
                    cmd.Parameters.AddWithValue("@empid", empid)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If
                cn.Close()
            Catch
                If cn IsNot Nothing Then
                    Try : cn.Close() : Catch : End Try
                End If
            End Try
        End If
        Response.Clear()
        Response.Write("ok")
        Response.End()
    End Sub

    Public Sub ClearAllNotifications()
        Dim failed As Boolean = False
        Dim rootFolder As String = _Misc.GetRoot_FromEngine(Request)
        Dim ProjectName As String = Request.Form("projectname")
        Dim username As String = "" & Session(ProjectName & "_username")
        If username <> "" AndAlso username <> "public" Then
            Dim cn As Object = Nothing
            Try
                _Misc.opendb(cn, rootFolder, ProjectName)
                Dim empid As String = _Employee.GetEmpIDFromUsername(username, cn)
                If empid <> "" Then
                    Dim cmd As Object = cn.CreateCommand
                    cmd.CommandText = "DELETE FROM [_Notifications] WHERE [employee_id] = @empid"
                    cmd.Parameters.AddWithValue("@empid", empid)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If
                cn.Close()
            Catch
                ' Unlike mark-read, a database failure here is reported as "error". An anonymous
                ' session or unmatched employee still gets "ok".
                failed = True
                If cn IsNot Nothing Then
                    Try : cn.Close() : Catch : End Try
                End If
            End Try
        End If
        Response.Clear()
        If failed Then
            Response.Write("error")
        Else
            Response.Write("ok")
        End If
        Response.End()
    End Sub

    Private Function EscapeJsonString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        ' Backslashes are doubled first, otherwise the ones added before quotes would be doubled
        ' again. CR is dropped and LF and tab become spaces, so "a\r\nb" becomes "a b". Other
        ' control characters pass through unchanged.
        Return s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "").Replace(vbLf, " ").Replace(vbTab, " ")
    End Function

#End Region

End Class
