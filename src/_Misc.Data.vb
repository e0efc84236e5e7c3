Imports System.IO
Imports System.Data.SQLite
Imports System.Data.SqlClient

Partial Module _Misc

    ' Stock report SQL (SQL Server dialect, rewritten by NormalizeSQLForSQLite) that
    ' MergeRecurringBookingLists puts in place of the split one-off/recurring booking lists.
    Public Const MERGED_MYBOOKINGS_SQL As String = "SELECT _Bookings.StartTime AS [Start], _Desks.DeskName AS [Desk], COALESCE(NULLIF(_Employees.FirstName + ' ' + _Employees.LastName, ' '), _Bookings.employee_name) AS [Booked For], _Bookings.recurrence AS [Recurrence] FROM _Bookings LEFT JOIN _Employees ON _Bookings.employee_id = _Employees.id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id WHERE _Employees.username = '{username}' AND (CAST(_Bookings.EndTime AS datetime) > CAST(GETDATE() AS datetime) OR _Bookings.BookingType = 'recurrence') ORDER BY _Bookings.StartTime"
    Public Const MERGED_ALLBOOKINGS_SQL As String = "SELECT _Bookings.StartTime AS [Start], _Desks.DeskName AS [Desk], COALESCE(NULLIF(_Employees.FirstName + ' ' + _Employees.LastName, ' '), _Bookings.employee_name) AS [Booked For], _Bookings.recurrence AS [Recurrence] FROM _Bookings LEFT JOIN _Employees ON _Bookings.employee_id = _Employees.id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id WHERE (CAST(_Bookings.EndTime AS datetime) > CAST(GETDATE() AS datetime) OR _Bookings.BookingType = 'recurrence') ORDER BY _Bookings.StartTime"
    Public Const MERGED_PASTBOOKINGS_SQL As String = "SELECT _Bookings.StartTime AS [Start], _Desks.DeskName AS [Desk], COALESCE(NULLIF(_Employees.FirstName + ' ' + _Employees.LastName, ' '), _Bookings.employee_name) AS [Booked For] FROM _Bookings LEFT JOIN _Employees ON _Bookings.employee_id = _Employees.id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id WHERE (CAST(_Bookings.EndTime AS datetime) < CAST(GETDATE() AS datetime)) AND (NOT (_Bookings.BookingType = 'recurrence')) ORDER BY _Bookings.StartTime DESC"

    Private sProductVersion As String = ""

    ''' <summary>
    ''' The native SQLite library does not see MONO_IOMAP, so a path handed to it uses the
    ''' system's separator.
    ''' </summary>
    Private Function NativePath(sPath As String) As String
        Return sPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Opens the project database: SQL Server when data\sqlserver.txt exists, else the
    ''' project's SQLite file data\project.db. cn comes back open. Pooled SQLite connections
    ''' reset the statements of readers left open when they close (without pooling, System.Data.SQLite
    ''' 2.0 keeps their read lock and later writes fail with "database is locked").
    ''' </summary>
    Public Sub opendb(ByRef cn As Object, sRootPath As String, sProjectName As String)
        If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then
            Dim sServer As String = "", sDatabase As String = "", sUsername As String = "", sPassword As String = "", sTrusted As String = ""
            GetSQLSettings(sRootPath, sProjectName, sServer, sDatabase, sUsername, sPassword, sTrusted)
            Dim sConnection As String = "Data Source=" & sServer & ";Database=" & sDatabase & ";Connection Timeout=30;"
            If LCase(sTrusted) = "true" Then
                sConnection &= "Trusted_Connection=True"
            Else
                sConnection &= "User Id=" & sUsername & ";Password=" & sPassword & ";"
            End If
            cn = New SqlConnection(sConnection)
        Else
            cn = New SQLiteConnection("Data Source=" & NativePath(sRootPath & sProjectName & "\data\project.db") & ";Version=3;Pooling=True;")
        End If
        cn.Open()
    End Sub

    ''' <summary>
    ''' Reads data\sqlserver.txt as Tools_SQLServerSettings writes it: server, database,
    ''' windowsauth, username, password (EncryptSQL).
    ''' </summary>
    Public Sub GetSQLSettings(sRootPath As String, sProjectName As String, ByRef sServer As String, ByRef sDatabase As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sTrusted As String)
        Dim sLines As New List(Of String)(File.ReadAllLines(sRootPath & sProjectName & "\data\sqlserver.txt"))
        Do While sLines.Count < 5
            sLines.Add("")
        Loop
        sServer = Trim(sLines(0))
        sDatabase = Trim(sLines(1))
        sTrusted = Trim(sLines(2))
        sUsername = Trim(sLines(3))
        sPassword = Crypto.DecryptSQL(Trim(sLines(4)))
    End Sub

    ''' <summary>
    ''' Opens the application database _engine\application.db, making the file and its tables
    ''' when they are missing.
    ''' </summary>
    Public Function OpenAppDb(sRootPath As String) As SQLiteConnection
        Dim cn As New SQLiteConnection("Data Source=" & NativePath(sRootPath & "_engine\application.db") & ";Version=3;Pooling=True;")
        cn.Open()
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "CREATE TABLE IF NOT EXISTS [_ApplicationProperties] ([name] TEXT, [value] TEXT);" &
            "CREATE TABLE IF NOT EXISTS [_Accounts] ([id] TEXT, [AccountName] TEXT, [password] TEXT, [full name] TEXT, [company] TEXT, [hosted edition] TEXT, [hosted trial start] TEXT, [payment] TEXT, [code] TEXT, [hosted_token] TEXT)"
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Return cn
    End Function

    ''' <summary>
    ''' True when the session holds the project's settings, permissions, user name and security
    ''' group. A lost session is rebuilt with ReloadSession first. A restricted project is not OK
    ''' for a public session.
    ''' </summary>
    Public Function SessionOK(sRootPath As String, sProjectName As String, page As Page) As Boolean
        If Trim("" & sProjectName) = "" Then Return False
        Dim session = page.Session
        If session(sProjectName & "_Settings") Is Nothing OrElse session(sProjectName & "_Permissions") Is Nothing OrElse "" & session(sProjectName & "_username") = "" Then
            If Not File.Exists(sRootPath & sProjectName & "\data\project.db") AndAlso Not File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then Return False
            Try
                ReloadSession(sRootPath, sProjectName, page)
            Catch ex As Exception
                Return False
            End Try
        End If
        If session(sProjectName & "_Settings") Is Nothing OrElse session(sProjectName & "_Permissions") Is Nothing Then Return False
        If "" & session(sProjectName & "_username") = "" OrElse "" & session(sProjectName & "_securitygroupid") = "" Then Return False
        If LCase("" & session(sProjectName & "_Settings").restricted) = "true" AndAlso LCase(session(sProjectName & "_username")) = "public" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Fills the session for a project: application variables and edition, project settings,
    ''' the user (public when nobody has signed in), permissions, booking rules and CSRF token.
    ''' The schema migrations run here too, on every project start, and Teams presence tracking
    ''' starts when the project turns it on.
    ''' </summary>
    Public Sub ReloadSession(sRootPath As String, sProjectName As String, page As Page)
        Dim session = page.Session
        If "" & page.Application("AppName") = "" Then
            Dim cnApp = OpenAppDb(sRootPath)
            _Startup.GetAppVariables(sRootPath, page.Application, cnApp, page)
            cnApp.Close()
        End If
        If "" & session("appedition") = "" Then _Startup.ValidateKey(page.Application("key"), session)

        Dim cn As Object = Nothing
        opendb(cn, sRootPath, sProjectName)
        Try
            RunProjectMigrations(cn)
            GetProjectSettings(sProjectName, cn, session)
            If LCase("" & session(sProjectName & "_Settings").teamspresence) = "true" Then _Presence.InitializePresence(sProjectName, sRootPath)
            If "" & session(sProjectName & "_username") = "" Then
                _Startup.ValidLogin(sProjectName, "", "", "", "", page, cn)
            End If
            GetUserPermissions(sProjectName, cn, session)
            EnsureCSRFToken(session, page.Request, page.Response, sProjectName & "_CSRFToken")
        Finally
            cn.Close()
        End Try
    End Sub

    ' The Ensure*/Normalize*/Upgrade* helpers are written to run on every start; each one
    ' absorbs or logs its own failure.
    Private Sub RunProjectMigrations(cn As Object)
        EnsureRecycleBinTable(cn)
        EnsureNotificationsTable(cn)
        EnsureAuthTokensTable(cn)
        EnsureLayerOpacityColumn(cn)
        EnsureLayerScopeColumns(cn)
        EnsureBookingRulesColumns(cn)
        EnsureBookingRecurrenceColumns(cn)
        EnsureBookingEmployeeNameColumn(cn)
        EnsureFloorNamingRulesColumn(cn)
        EnsureAzurePhotoColumns(cn)
        EnsurePresenceColumn(cn)
        EnsureSuppressNotificationsColumn(cn)
        EnsureProjectIndexes(cn)
        NormalizeBookingDates(cn)
        NormalizeRecurrenceDates(cn)
        RepairRecurrenceNullTimes(cn)
        UpgradeBookingListReports(cn)
        MergeRecurringBookingLists(cn)
        EnsureContentsPages(cn)
    End Sub

    Public Function GetProductVersionCached() As String
        If sProductVersion = "" Then
            sProductVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).ProductVersion
        End If
        Return sProductVersion
    End Function

    ''' <summary>
    ''' In-app notification for the events the project turns on (notificationevents), and the
    ''' e-mail for those in emailnotificationevents. Failures are swallowed.
    ''' </summary>
    Public Sub CreateNotification(sProjectName As String, cn As Object, session As HttpSessionState, sEmpID As String, sEventType As String, sTitle As String, sMessage As String, sLinkEntity As String, sLinkID As String)
        Try
            Dim settings As ProjectSettings = session(sProjectName & "_Settings")
            If settings Is Nothing OrElse "" & sEmpID = "" Then Return
            If LCase("" & settings.notificationevents).Split("|"c).Contains(LCase(sEventType)) Then
                InsertInAppNotification(cn, sEmpID, sEventType, sTitle, sMessage, sLinkEntity, sLinkID)
            End If
            SendNotificationEmail(sProjectName, cn, session, sEmpID, sTitle, sMessage, settings, sEventType)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub EnsureNotificationsTable(cn As Object)
        Try
            If Not TableExists("_Notifications", cn) Then
                Dim sType As String = If(TypeOf cn Is SQLiteConnection, "TEXT", "NVARCHAR(255)")
                Dim cmd = cn.CreateCommand
                cmd.CommandText = "CREATE TABLE [_Notifications] (notification_id " & sType & ", employee_id " & sType & ", event_type " & sType & ", title " & sType & ", message " & If(TypeOf cn Is SQLiteConnection, "TEXT", "NVARCHAR(MAX)") & ", link_entity " & sType & ", link_id " & sType & ", is_read " & sType & ", created_date " & sType & ")"
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Catch ex As Exception
            LogMigrationFailure(cn, "EnsureNotificationsTable", ex)
        End Try
    End Sub

End Module

''' <summary>A JSON item {"value": ...} for the pickers of the detail form.</summary>
Public Class aa(Of T)
    Public value As T
    Public Sub New(v As T)
        value = v
    End Sub
End Class
