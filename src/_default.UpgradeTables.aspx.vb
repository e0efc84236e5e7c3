' Schema upgrade routines that take a connection typed as Object (SQLite, SQL Server or SQL Server
' CE) and add missing tables, columns, seed rows and form field definitions. Each step first
' checks for existing structure or rows (TableExists, FieldExists or a COUNT query), so running
' the upgrade again adds nothing twice. The four table upgrades swallow their own exceptions, so a
' failure in one leaves the caller free to run the next. UpdateEncryption has no handler: it reads
' every stored employee password, recovers the plain text through the current or legacy
' decryption, and rewrites it as a hash via UpdateEncryptedPassword.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Web.Script.Services
Imports System.Web.Optimization
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Collections.Generic

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Creates _Layers when absent, with column types chosen per provider, then seeds one
    ''' 'Bookings' layer. The seed is inserted only if no layer of that name exists, so reruns do
    ''' not duplicate it. Any error is swallowed.
    ''' </summary>
    Public Function UpgradeLayersTable(cn As Object) As String

        Try

            If Not TableExists("_Layers", cn) Then

                Dim sql As String
                If TypeOf cn Is SQLiteConnection Then
                    ' sqlite
                    sql = "CREATE TABLE [_Layers] ([layer_id] TEXT, [layertype] TEXT, [layername] TEXT, [layersql] TEXT, [applied] INTEGER, [layerorder] INTEGER)"
                Else
                    'sqlserver and sqlce
                    sql = "CREATE TABLE [_Layers] ([layer_id] NVARCHAR(255), [layertype] NVARCHAR(50), [layername] NVARCHAR(255), [layersql] NVARCHAR(MAX), [applied] INT, [layerorder] INT)"
                End If
                ' Because cn is Object, CreateCommand and every call on the command are late-bound
                ' and resolved at runtime against whichever provider's connection was passed in.
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Dispose()

            End If

            'add the bookings layer
            'check for bookings layer existing
            Dim cmd1 = cn.CreateCommand()
            ' LOWER makes the check case-insensitive, so an existing layer named 'BOOKINGS' or
            ' 'bookings' also prevents the seed insert.
            cmd1.CommandText = "SELECT COUNT(*) FROM [_Layers] WHERE LOWER([layername]) = 'bookings'"
            ' The late-bound scalar is converted to Integer on assignment, whatever numeric type
            ' the provider returns for COUNT(*).
            Dim count As Integer = cmd1.ExecuteScalar()
            cmd1.Dispose()
            If count = 0 Then
                'add the bookings layer
                Dim sql As String = "INSERT INTO [_Layers] ([layer_id],[layertype],[layername],[layersql],[applied], [layerorder]) VALUES (@id, 'booking', 'Bookings', 'SELECT booking_id FROM _Bookings', 1, 8)"
                Dim cmd2 = cn.CreateCommand()
                cmd2.CommandText = sql
                ' Only the id is parameterized and comes from GetUniqueID. The type, name, query,
                ' applied flag 1 and layer order 8 are literals in the statement.
                cmd2.Parameters.AddWithValue("@id", GetUniqueID())
                cmd2.ExecuteNonQuery()
                cmd2.Dispose()

            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Delegates to EnsureAuthTokensTable and returns "" on success. If an exception is caught,
    ''' execution falls off the end, so the caller receives Nothing instead of an empty string.
    ''' </summary>
    Public Function UpgradeAuthTokensTable(cn As Object) As String

        ' Ensure AuthTokens table exists with proper structure for current database provider
        Try
            EnsureAuthTokensTable(cn)

            Return ""

        Catch ex As Exception
            ' continue - don't break the upgrade process
        End Try

    End Function


    ''' <summary>
    ''' Creates _ServiceRequests if missing and registers seven "request" form fields in display
    ''' order 1 to 7. It then makes sure _Reports exists and seeds five request list reports.
    ''' </summary>
    Public Function UpgradeServiceRequestsTable(cn As Object) As String

        Dim sql As String
        Dim cmd As Object

        Try

            ' The CREATE below is one statement for every provider, unlike the per-provider
            ' branches used for _Layers and _Reports.
            If Not TableExists("_ServiceRequests", cn) Then


                sql = "CREATE TABLE [_ServiceRequests] (request_id nvarchar(255), category nvarchar(255), createdby nvarchar(255), employee_id nvarchar(255), requestdate datetime, assignedto nvarchar(255), requestrec nvarchar(255), description ntext, status nvarchar(255))"
                cmd = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Dispose()

            End If

            'add the service requests form fields
            'category logic has been changed to not use the CreatedBy value - it is determined by calling code, not the
            'table value. leave the field in for backwards compatibility with 2.1.2
            AddUpgradeFieldProp("Category", "", "list", False, "", "", "-blank-", False, False, False, False, "request", 1, cn)
            AddUpgradeFieldProp("request for", "Request For", "text", False, "", "", "", False, False, False, False, "request", 2, cn)
            AddUpgradeFieldProp("requested by", "Requested By", "text", False, "", "", "", False, False, False, False, "request", 3, cn)
            AddUpgradeFieldProp("requestdate", "Request Date", "date", False, "", "", "-blank-", False, False, False, False, "request", 4, cn)
            AddUpgradeFieldProp("assignedto", "Assigned To", "text", False, "", "", "", False, False, False, False, "request", 5, cn)
            AddUpgradeFieldProp("Description", "", "memo", False, "", "", "", False, False, False, False, "request", 6, cn)
            ' Status is the only field given a default value ("Pending") together with a
            ' comma-separated list of choices.
            AddUpgradeFieldProp("Status", "", "list", False, "Pending", "Pending, Assigned, Closed", "", False, False, False, True, "request", 7, cn)

            ' _Reports has to exist before the COUNT check and the report inserts below, which
            ' would otherwise throw and end the method through the empty Catch.
            If Not TableExists("_Reports", cn) Then
                Dim sql2 As String
                ' -- ensure _Reports table exists (for unattended upgrades on new deploys)
                If TypeOf cn Is SQLiteConnection Then
                    ' sqlite
                    sql2 = "CREATE TABLE [_Reports] ([id] TEXT, [name] TEXT, [type] TEXT, [description] TEXT, [sql] TEXT)"
                Else
                    ' sqlserver and sqlce
                    sql2 = "CREATE TABLE [_Reports] ([id] NVARCHAR(255), [name] NVARCHAR(255), [type] NVARCHAR(50), [description] NVARCHAR(500), [sql] NVARCHAR(MAX))"
                End If
                Dim cmd2 = cn.CreateCommand()
                cmd2.CommandText = sql2
                cmd2.ExecuteNonQuery()
                cmd2.Dispose()
            End If

            Dim sql1 As String

            Dim cmdr = cn.CreateCommand()
            ' This is all-or-nothing seeding. For example, if only 'openrequests' already exists,
            ' the count is 1 and none of the other four reports are added.
            cmdr.CommandText = "SELECT COUNT(*) FROM [_Reports] WHERE [id] IN ('openrequests', 'closedrequests', 'myassignedrequests', 'myrequests', 'myclosedrequests')"
            Dim reportCount As Integer = cmdr.ExecuteScalar()
            cmdr.Dispose()
            If reportCount = 0 Then


            ''add the requests list_requests report
            'list open requests
            Dim listsql As String = "SELECT _ServiceRequests.requestdate as [Date], _ServiceRequests.requestrec as [Request For], _Employees.FirstName + ' ' + _Employees.LastName AS [Requested By], _ServiceRequests.status as [Status] FROM  _ServiceRequests INNER JOIN  _Employees ON _ServiceRequests.employee_id = _Employees.Id  WHERE NOT _ServiceRequests.status = 'closed'"
            ' The report query travels as a parameter, so its quotes, brackets and '{empid}' text
            ' need no escaping inside the INSERT.
            sql1 = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('openrequests', 'Open Requests', 'list_requests', 'Open Requests', @listsql)"
            ' Each report gets a fresh command object, and the shared variable is reassigned after
            ' the previous one is disposed.
            cmd = cn.CreateCommand()
            cmd.CommandText = sql1
            cmd.Parameters.AddWithValue("@listsql", listsql)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'list closed requests
            listsql = "SELECT _ServiceRequests.requestdate as [Date], _ServiceRequests.requestrec as [Request For], _Employees.FirstName + ' ' + _Employees.LastName AS [Requested By] FROM  _ServiceRequests INNER JOIN  _Employees ON _ServiceRequests.employee_id = _Employees.Id  WHERE _ServiceRequests.status = 'closed'"
            sql1 = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('closedrequests', 'Closed Requests', 'list_requests', 'Closed Requests', @listsql)"
            cmd = cn.CreateCommand()
            cmd.CommandText = sql1
            cmd.Parameters.AddWithValue("@listsql", listsql)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'list my assigned requests
            listsql = "SELECT _ServiceRequests.requestdate as [Date], _ServiceRequests.requestrec as [Request For], _Employees.FirstName + ' ' + _Employees.LastName AS [Requested By], _ServiceRequests.status as [Status] FROM  _ServiceRequests INNER JOIN  _Employees ON _ServiceRequests.assignedto = _Employees.Id  WHERE NOT _ServiceRequests.status = 'closed' AND _ServiceRequests.assignedto = '{empid}'"
            ' This report joins _Employees on assignedto rather than employee_id, so the
            ' [Requested By] column shows the assignee's name. The literal '{empid}' is stored
            ' as-is in the query text.
            sql1 = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myassignedrequests', 'My Assigned Requests', 'list_requests', 'My Assigned Requests', @listsql)"
            cmd = cn.CreateCommand()
            cmd.CommandText = sql1
            cmd.Parameters.AddWithValue("@listsql", listsql)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'add the logged in user's requests report
            'list my open requests
            listsql = "SELECT _ServiceRequests.requestdate as [Date], _ServiceRequests.requestrec as [Request For], _ServiceRequests.status as [Status] FROM  _ServiceRequests INNER JOIN  _Employees ON _ServiceRequests.employee_id = _Employees.Id  WHERE NOT _ServiceRequests.status = 'closed' AND _ServiceRequests.employee_id = '{empid}'"
            sql1 = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myrequests', 'My Requests', 'list_requests', 'My Requests', @listsql)"
            cmd = cn.CreateCommand()
            cmd.CommandText = sql1
            cmd.Parameters.AddWithValue("@listsql", listsql)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'closed requests
            listsql = "SELECT _ServiceRequests.requestdate as [Date], _ServiceRequests.requestrec as [Request For] FROM  _ServiceRequests INNER JOIN  _Employees ON _ServiceRequests.employee_id = _Employees.Id WHERE _ServiceRequests.status = 'closed' AND _ServiceRequests.employee_id = '{empid}'"
            sql1 = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql]) VALUES ('myclosedrequests', 'My Closed Requests', 'list_requests', 'My Closed Requests', @listsql)"
            cmd = cn.CreateCommand()
            cmd.CommandText = sql1
            cmd.Parameters.AddWithValue("@listsql", listsql)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Adds the department column to _Employees only when FieldExists reports it missing. The
    ''' matching "employee" form field, order 99 with six list choices, is registered only in that
    ''' same case. If the ALTER fails, the catch skips the field registration too.
    ''' </summary>
    Public Function UpgradeEmployeesTable(cn As Object) As String

        Dim sql As String

        Try

            If Not FieldExists("department", "_employees", cn) Then
                'Add the department field to the employee table and upgrade form
                sql = "alter Table [_Employees] add [department] nvarchar(255)"
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                cmd = Nothing

                ' Because this call sits inside the FieldExists check, a database that already has
                ' the column never gets this form field added here.
                AddUpgradeFieldProp("Department", "", "list", False, "", "Accounting,IT,Human Resources,Marketing,Production,Research and Development", "", False, False, False, False, "employee", 99, cn)

            End If

        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Converts stored passwords to hashes. All rows are read into a list and the reader is closed
    ''' before any UPDATE, so no reader is open on the connection while the updates run. Exceptions
    ''' are not caught here and propagate to the caller.
    ''' </summary>
    Public Function UpdateEncryption(cn As Object) As String

        Dim result = ""
        ' NULL and empty passwords are excluded at the query, so every item in the loop has
        ' non-empty text.
        Dim sql = "SELECT Id, Password FROM _Employees WHERE Password IS NOT NULL AND Password <> ''"
        Dim employeePasswords As New List(Of KeyValuePair(Of String, String))()
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = sql
        Dim dr = cmd.ExecuteReader()
        While dr.Read()
            employeePasswords.Add(New KeyValuePair(Of String, String)(dr("Id").ToString(), dr("Password").ToString()))
        End While
        dr.Close()
        cmd.Dispose()

        For Each item In employeePasswords

            Dim userId As String = item.Key
            Dim encryptedPassword As String = item.Value

            ' Skip if password is already hashed (starts with ~PB~)
            If encryptedPassword.StartsWith("~PB~") Then
                Continue For
            End If

            ' Try to decrypt - first with DecryptSecure, then fall back to LegacyDecrypt
            Dim decryptedPass As String = ""
            ' Decryption is tried in order. DecryptSecure comes first, and a Nothing or empty
            ' result falls back to LegacyDecrypt. Nothing from either is normalized to "" so the
            ' comparisons below never see Nothing.
            decryptedPass = Crypto.DecryptSecure(encryptedPassword)
            If decryptedPass Is Nothing Then decryptedPass = ""
            If decryptedPass = "" Then
                decryptedPass = LegacyCrypto.LegacyDecrypt(encryptedPassword)
                If decryptedPass Is Nothing Then decryptedPass = ""
            End If

            ' Handle encoding from _Startup.PassEncode ("#" prefix)
            If decryptedPass <> "" AndAlso Left(decryptedPass, 1) = "#" Then
                ' Left and Mid are 1-based, so "#abc" becomes "abc" before PassDecode runs. A
                ' result of "#" alone becomes "" and is then skipped.
                decryptedPass = Mid(decryptedPass, 2)
                decryptedPass = _Startup.PassDecode(decryptedPass)
            End If

            ' A row that neither routine could decrypt keeps its stored value. It lacks the ~PB~
            ' prefix, so a later run tries it again.
            If decryptedPass <> "" Then

                Dim pass = Crypto.HashPassword(decryptedPass)

                Dim numberOfRowsAffected = UpdateEncryptedPassword(userId, pass, cn)

            End If

        Next

        ' result is never assigned after initialization, so a run that completes returns "".
        Return result

    End Function

    ''' <summary>
    ''' A parameterized update of one employee's Password by Id. It returns the provider's
    ''' rows-affected count, which is 0 when no employee has that Id.
    ''' </summary>
    Private Function UpdateEncryptedPassword(ByVal userId As String, ByVal encryptedPassword As String, cn As Object) As Integer

        Dim sql = "UPDATE _Employees SET Password = @encryptedPassword WHERE Id = @userId"

        Dim cmd = cn.CreateCommand()
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@encryptedPassword", encryptedPassword)
        cmd.Parameters.AddWithValue("@userId", userId)
        Dim rows As Integer = cmd.ExecuteNonQuery()
        cmd.Dispose()
        Return rows

    End Function

End Class
