' Helpers for a data layer that runs on either SQLite or SQL Server: they read one floor record,
' adapt TOP queries to SQLite, and bring the schema up to date with a column, a field registration
' and indexes. Every routine receives an already-open connection as a late-bound Object and
' branches on its runtime type where the two databases' SQL differs. The schema routines swallow
' their errors, so they can be called repeatedly on each start without failing when the change is
' already in place.
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Module _Misc


    ''' <summary>
    ''' Fills the ByRef outputs from the first _floors row matching the id. If no row matches, every
    ''' output keeps the caller's value, including the scale.
    ''' </summary>
    Public Sub GetFloorValues(ByVal sFloorID As String, ByRef sFloorName As String, ByRef sFloorURL As String, ByRef iFloorWidth As Integer, ByRef iFloorHeight As Integer, ByRef iFloorScale As Double, ByVal cn As Object)

        Dim sSQL As String = ""
        Dim rsRecordSet As Object


        sSQL = "Select * from [_floors] where floor_id = @floorid"
        Dim cmd As Object = cn.CreateCommand
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        cmd.CommandText = sSQL
        rsRecordSet = cmd.ExecuteReader

        If rsRecordSet.Read = True Then
            ' Concatenating with an empty string turns a DBNull into an empty string instead of
            ' throwing.
            sFloorURL = "" & rsRecordSet.Item("floorURL")
            sFloorName = "" & rsRecordSet.item("floorname")
            ' The scale is reset to 1 first, so a row whose floorscale is NULL yields 1. NULL
            ' width or height leaves the caller's value untouched.
            iFloorScale = 1
            If IsDBNull(rsRecordSet.Item("floorscale")) = False Then iFloorScale = CDbl(rsRecordSet.Item("floorscale"))
            If IsDBNull(rsRecordSet.Item("width")) = False Then iFloorWidth = CInt(rsRecordSet.Item("width"))
            If IsDBNull(rsRecordSet.Item("height")) = False Then iFloorHeight = CInt(rsRecordSet.Item("height"))
        End If

        ' Only the reader and command are released. The connection stays open for the caller.
        rsRecordSet.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Rewrites a SQL Server TOP(n) clause to SQLite LIMIT syntax when the active connection
    ''' is SQLite. SQL Server connections are left unchanged.
    ''' </summary>
    Public Sub FixTopLimit(ByRef SQL As String, ByVal iLimit As Integer, ByVal cn As Object)
        If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
            ' The regex needs the parentheses, so "TOP 5" is not matched. The number inside TOP is
            ' discarded in favour of iLimit, e.g. "SELECT TOP (5) * FROM t ORDER BY x" with iLimit
            ' 10 becomes "SELECT * FROM t ORDER BY x LIMIT 10".
            Dim r As New Regex("SELECT\s+TOP\s*\(\s*\d+\s*\)\s*", RegexOptions.IgnoreCase)
            ' LIMIT is appended whether or not a TOP clause was found.
            SQL = r.Replace(SQL, "SELECT ").TrimEnd() & " LIMIT " & iLimit
        End If
    End Sub

    Public Sub EnsureSuppressNotificationsColumn(cn As Object)
        ' Add sys_suppressnotifications column to _Employees (SQLite uses TEXT, SQL Server uses NVARCHAR)
        Try
            ' Any error, such as the column already existing, is ignored so the registration step
            ' below still runs.
            ExecuteStatement(cn, AlterAddColumnSQL(cn, "_Employees", "sys_suppressnotifications", _
                "TEXT DEFAULT ''", _
                "NVARCHAR(MAX) DEFAULT ''"))
        Catch
        End Try

        ' Register the field in _FieldProperties if not already present
        Try
            Dim cmd = cn.CreateCommand
            ' Checking the count first keeps repeated calls from inserting duplicate field rows.
            cmd.CommandText = "SELECT COUNT(*) FROM [_FieldProperties] WHERE [formtype] = 'employee' AND [fieldname] = 'sys_suppressnotifications'"
            Dim iCount As Integer = cmd.ExecuteScalar()
            cmd.Dispose()
            If iCount = 0 Then
                cmd = cn.CreateCommand
                ' COALESCE yields 0 when no employee fields exist, so the new field gets order 1.
                ' Otherwise it goes last, e.g. max 12 gives 13.
                cmd.CommandText = "SELECT COALESCE(MAX([order]), 0) FROM [_FieldProperties] WHERE [formtype] = 'employee'"
                Dim iMaxOrder As Integer = cmd.ExecuteScalar()
                cmd.Dispose()
                cmd = cn.CreateCommand
                cmd.CommandText = "INSERT INTO [_FieldProperties] ([formtype],[fieldname],[fieldtype],[order],[editprofile],[adminonly],[locked],[required],[alias]) VALUES ('employee','sys_suppressnotifications','check',@ord,1,0,0,0,'Suppress Notifications')"
                cmd.Parameters.AddWithValue("@ord", iMaxOrder + 1)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Catch
        End Try
    End Sub

    Public Sub EnsureProjectIndexes(cn As Object)
        Dim isSQLServer As Boolean = TypeOf cn Is System.Data.SqlClient.SqlConnection
        Dim indexes(,) As String = New String(,) { _
            {"idx_bookings_desk_id", "_Bookings", "desk_id"}, _
            {"idx_bookings_employee_id", "_Bookings", "employee_id"}, _
            {"idx_bookings_starttime", "_Bookings", "StartTime"}, _
            {"idx_bookings_endtime", "_Bookings", "EndTime"}, _
            {"idx_employees_username", "_Employees", "username"}, _
            {"idx_activitylog_time", "_ActivityLog", "time"} _
        }
        ' Each index has its own Try, so one failure does not stop the rest.
        For i As Integer = 0 To indexes.GetLength(0) - 1
            Try
                Dim indexName As String = indexes(i, 0)
                Dim tableName As String = indexes(i, 1)
                Dim columnName As String = indexes(i, 2)
                Dim cmd = cn.CreateCommand
                If isSQLServer Then
                    ' This branch guards creation with a sys.indexes lookup scoped to the table,
                    ' while the SQLite branch uses IF NOT EXISTS.
                    cmd.CommandText = "IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = '" & indexName & "' AND object_id = OBJECT_ID('" & tableName & "')) CREATE INDEX [" & indexName & "] ON [" & tableName & "] ([" & columnName & "])"
                Else
                    cmd.CommandText = "CREATE INDEX IF NOT EXISTS [" & indexName & "] ON [" & tableName & "] ([" & columnName & "])"
                End If
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch
            End Try
        Next
        ' On SQLite, ANALYZE refreshes the planner statistics so the new indexes can be chosen.
        If Not isSQLServer Then
            Try
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = "ANALYZE"
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch
            End Try
        End If
    End Sub

End Module
