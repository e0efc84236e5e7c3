Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.SQLite
Imports System.IO
Imports Microsoft.Win32
Public Class Tools_SQLServerSettings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load runs only when SessionOK accepts the posted project name. The Edit_Side_Menu flag
    ''' in that project's session permissions then gates every action. The action is lowercased
    ''' before matching, so "LoadForm" and "loadform" both dispatch. An unknown action matches
    ''' nothing, and the page renders as usual.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SessionOK(GetRoot_FromEngine(Request), Request.Form("projectname"), Page) Then
            If Session(Request.Form("projectname") & "_Permissions").Edit_Side_Menu = False Then
                ' Clearing before writing and then ending the response means the client receives
                ' only the plain "Access Denied" text, with no page markup.
                Response.Clear()
                Response.Write("Access Denied")
                Response.End()
                Exit Sub
            End If
            Select Case LCase(Request.Form("action"))
                Case "loadform" : LoadForm()
                Case "testsqlserverconnection" : TestSQLServerConnection()
                Case "savesqlserversettings" : SaveSQLServerSettings()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' LoadForm picks one of two modes by whether the project's data\sqlserver.txt exists. If it
    ''' exists, the saved settings are shown for editing. If not, local instances are listed and the
    ''' database name defaults to the project name.
    ''' </summary>
    Sub LoadForm()
        Dim sRootPath As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("Access Denied")
            Response.End()
            Exit Sub
        End If

        ' Paths here are built by plain concatenation, so the root path from GetRoot_FromEngine
        ' must already end with a separator.
        If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then
            LoadSQLServerSettings(sRootPath, sProjectName)
        Else
            PopulateSQLServerList()
            ' The target database name is carried on the save button as an attribute. For example,
            ' project "Sales" with no settings file proposes a database named "Sales".
            btnSaveSQLServerSettings.Attributes("sqldatabase") = sProjectName
        End If
    End Sub
    ''' <summary>
    ''' Five empty strings are passed to GetSQLSettings, and whatever it leaves in them is copied
    ''' into the form controls.
    ''' </summary>
    Sub LoadSQLServerSettings(sRootPath As String, sProjectName As String)
        Dim sqlserver As String = ""
        Dim sqldatabase As String = ""
        Dim sqlusername As String = ""
        Dim sqlpassword As String = ""
        Dim windowsauth As String = ""
        GetSQLSettings(sRootPath, sProjectName, sqlserver, sqldatabase, sqlusername, sqlpassword, windowsauth)
        txtSQLServer.Value = sqlserver

        ' The flag is compared case-insensitively because the save methods write a Boolean with
        ' WriteLine, which produces "True" or "False". Only in the SQL-login case is the
        ' credentials panel revealed and filled.
        If LCase(windowsauth) = "true" Then
            chkWindowsAuthentication.Checked = True
        Else
            chkWindowsAuthentication.Checked = False
            divSQLCredentials.Style("display") = ""
            txtSQLUsername.Value = sqlusername
            txtSQLPassword.Value = sqlpassword
        End If
        ' The "Save" label and the stored database name tell the client it is editing existing
        ' settings rather than setting up a new database.
        btnSaveSQLServerSettings.InnerHtml = "Save"
        btnSaveSQLServerSettings.Attributes("sqldatabase") = sqldatabase
    End Sub
    ''' <summary>
    ''' Each value name under the SQL Server "Instance Names\SQL" key becomes an option
    ''' "localhost\NAME", and the first one prefills the server box. For example, SQLEXPRESS and DEV
    ''' give two options, with localhost\SQLEXPRESS selected. If the key is absent, the list and box
    ''' are left unchanged.
    ''' </summary>
    Sub PopulateSQLServerList()
        Dim resultHTML As String = ""
        Dim first_instance As String = ""
        ' The 64-bit view is requested explicitly so a 32-bit process on a 64-bit system still
        ' reads the registry branch where 64-bit instances are recorded.
        Dim regKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Dim instances As RegistryKey = regKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL")
        If Not IsNothing(instances) Then
            For Each instance As String In instances.GetValueNames()
                resultHTML = resultHTML & "<option>localhost\" & instance & "</option>"
                If first_instance = "" Then first_instance = "localhost\" & instance
            Next
            instances.Close()
            sqlservers.InnerHtml = resultHTML
            If first_instance <> "" Then txtSQLServer.Value = first_instance
        End If
        regKey.Close()
    End Sub
    ''' <summary>
    ''' TestSQLServerConnection runs staged checks and writes an HTML fragment with a ✓ line for
    ''' each stage passed, or a red error. The stages are: connect to master, confirm the database
    ''' exists, then open it and check its tables. A later stage runs only if the earlier ones
    ''' passed, and any exception ends the sequence through the catch.
    ''' </summary>
    Sub TestSQLServerConnection()
        Dim errormsg As String = ""
        Dim hasError As Boolean = False
        Dim sRootPath = GetRoot_FromEngine(Request)
        Dim sqlserver As String = Request.Form("sqlserver")
        Dim sqldatabase As String = Request.Form("sqldatabase")
        Dim windowsauth As Boolean = Request.Form("windowsauth")
        Dim sqlusername As String = Request.Form("username")
        Dim sqlpassword As String = Request.Form("password")
        ' Only the password is URL-decoded, so the client must send it encoded. The other fields
        ' are used exactly as posted.
        sqlpassword = System.Web.HttpUtility.UrlDecode(sqlpassword)
        Dim sProjectName As String = Request.Form("projectname")
        ' The first connection targets master so a database that does not exist yet cannot make
        ' the login fail. The three-second timeout keeps the test quick when the server is
        ' unreachable.
        Dim strConn As String = "Connection Timeout=3; " & "Data Source=" & sqlserver & ";Database=master;"
        Dim cn_to As SqlClient.SqlConnection = Nothing
        If windowsauth Then
            strConn = strConn & "Trusted_Connection=True;"
        Else
            strConn = strConn & "User Id=" & sqlusername & ";Password=" & sqlpassword & ";"
        End If
        Try
            cn_to = New SqlClient.SqlConnection(strConn)
            cn_to.Open()
            errormsg = "✓ Connected to Server<br/>"
            Dim cmd As New SqlClient.SqlCommand
            cmd.Connection = cn_to
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT name FROM master.sys.databases where name = @name"
            ' The name is looked up through a parameter. If(…, "") turns a missing form value into
            ' an empty name, which simply matches no row and reports "not found".
            cmd.Parameters.AddWithValue("@name", If(sqldatabase, ""))
            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                errormsg = errormsg & "✓ Database found: " & sqldatabase & "<br/>"
            Else
                errormsg &= "<br/><span style='color:red'>Error: Database not found. Please add a database named '" & sqldatabase & "' on " & sqlserver & ".</span>"
                hasError = True
            End If
            dr.Close()
            cmd.Dispose()
            cn_to.Close()
            If Not hasError Then
                ' The second connection opens the named database itself, with the same
                ' authentication choice as the first.
                strConn = "Connection Timeout=3; " & "Data Source=" & sqlserver & ";Database=" & sqldatabase & ";"
                If windowsauth Then
                    strConn = strConn & "Trusted_Connection=True;"
                Else
                    strConn = strConn & "User Id=" & sqlusername & ";Password=" & sqlpassword & ";"
                End If
                cn_to = New SqlClient.SqlConnection(strConn)
                cn_to.Open()

                'check if the project is already set up on SQL Server
                Dim tablesearch As Boolean = False
                ' An existing settings file means the project was already moved to SQL Server, so
                ' tables are expected. Without it, the database must be empty to receive the
                ' migration.
                If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then tablesearch = True
                ' GetSchema("Tables") on SqlClient lists both tables and views, and a count of
                ' zero or one is treated as empty. For example, no settings file and a count of 3
                ' gives the "must be empty" error, while a settings file and a count of 0 gives
                ' "No tables found".
                Dim Table_Count As Integer = cn_to.GetSchema("Tables").Rows.Count
                If tablesearch = False And Table_Count <= 1 Then
                    errormsg &= "✓ Database is empty<br/>"
                ElseIf tablesearch = False And Table_Count > 1 Then
                    errormsg &= "<br/><span style='color:red'>Error: The database '" & sqldatabase & "' must be empty. Please remove all tables and try again.</span>"
                    hasError = True
                ElseIf tablesearch = True And Table_Count <= 1 Then
                    errormsg &= "<br/><span style='color:red'>Error: No tables found. The database '" & sqldatabase & "' must not be empty.</span>"
                    hasError = True
                ElseIf tablesearch = True And Table_Count > 1 Then
                    errormsg &= "✓ Tables found<br/>"
                End If
                cn_to.Close()
            End If
        Catch ex As Exception
            ' The exception text is appended, so any ✓ lines already earned, such as "Connected to
            ' Server", stay in the output above the error.
            errormsg &= "<br/><span style='color:red'>ERROR: " & ex.Message.ToString & "</span>"
            hasError = True
        Finally
            ' This covers a connection left open when an exception skipped the explicit Close.
            ' Closing an already closed SqlConnection does nothing.
            If cn_to IsNot Nothing Then cn_to.Close()
        End Try
        ' The client learns the outcome only from this text. hasError is used solely to decide
        ' whether the second stage runs.
        Response.Clear()
        Response.Write(errormsg)
        Response.End()
    End Sub
    Sub SaveSQLServerSettings()
        Dim sRootPath As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        ' When GetLockMsg returns any text, the method returns without writing a response of its
        ' own.
        If GetLockMsg(sRootPath, sProjectName) <> "" Then Exit Sub
        ' The settings file decides the path. An existing file means only the connection details
        ' change, while no file means the local data must first be copied to the server.
        If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then
            'Existing Database
            UpdateSQLServerSettings(sRootPath, sProjectName)
        Else
            'New Database
            ConvertDBToSQLServer(sRootPath, sProjectName)
        End If
    End Sub
    ''' <summary>
    ''' UpdateSQLServerSettings copies no data. It rewrites the settings file as five lines in the
    ''' same order ConvertDBToSQLServer uses: server, database, "True"/"False", username and
    ''' encrypted password. An empty response body signals success.
    ''' </summary>
    Sub UpdateSQLServerSettings(sRootPath As String, sProjectName As String)
        Dim sqldatabase As String = Request.Form("sqldatabase")
        Dim sqlserver As String = Request.Form("sqlserver")
        Dim windowsauth As Boolean = Request.Form("windowsauth")
        Dim sqlusername As String = Request.Form("username")
        Dim sqlpassword As String = Request.Form("password")
        ' Decoding happens before EncryptSQL, so the stored value is the plain password encrypted
        ' rather than its URL-encoded form.
        sqlpassword = System.Web.HttpUtility.UrlDecode(sqlpassword)
        sqlpassword = Crypto.EncryptSQL(sqlpassword)
        If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then File.Delete(sRootPath & sProjectName & "\data\sqlserver.txt")
        Dim objWriter As New StreamWriter(sRootPath & sProjectName & "\data\sqlserver.txt")
        objWriter.WriteLine(sqlserver)
        objWriter.WriteLine(sqldatabase)
        objWriter.WriteLine(windowsauth)
        objWriter.WriteLine(sqlusername)
        objWriter.WriteLine(sqlpassword)
        objWriter.Close()
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

    'Existing Project Database
    Sub ConvertDBToSQLServer(sRootPath As String, sProjectName As String)
        ' ConvertDBToSQLServer copies the local project database into the chosen SQL Server
        ' database, writes the settings file, then renames the local file. errormsg doubles as the
        ' result: empty means success and triggers the rename, and anything else is sent back as
        ' the error.
        Dim errormsg As String = ""
        Dim cn_from As SqlServerCe.SqlCeConnection = Nothing
        Dim cn_to As SqlClient.SqlConnection = Nothing
        Dim cn As SQLiteConnection = Nothing
        Dim sqldatabase As String = Request.Form("sqldatabase")
        Dim sqlserver As String = Request.Form("sqlserver")
        Dim windowsauth As Boolean = Request.Form("windowsauth")
        Dim sqlusername As String = Request.Form("username")
        Dim sqlpassword As String = Request.Form("password")
        sqlpassword = System.Web.HttpUtility.UrlDecode(sqlpassword)
        Try
            Dim strConn As String = "Data Source=" & sqlserver & ";Database=" & sqldatabase & ";"
            If windowsauth Then
                strConn = strConn & "Trusted_Connection=True"
            Else
                strConn = strConn & "User Id=" & sqlusername & ";Password=" & sqlpassword & ";"
            End If
            Dim sqlitepath As String = sRootPath & sProjectName & "\data\project.db"
            Dim isSQLite As Boolean = False
            ' SQLite is chosen only when project.db exists and has at least one byte. A
            ' zero-length project.db falls through to the SQL Server CE file project.sdf.
            If File.Exists(sqlitepath) Then
                Dim fileInfo As New FileInfo(sqlitepath)
                If fileInfo.Length > 0 Then isSQLite = True
            End If
            If isSQLite Then
                cn = New SQLiteConnection("Data Source=" & sRootPath & sProjectName & "\data\project.db;Version=3;")
                cn.Open()
                cn_to = New SqlClient.SqlConnection(strConn)
                cn_to.Open()
                ' This copier always returns an empty string, so failures on this path surface
                ' only as exceptions caught below.
                errormsg = CopyTablesFromSQLiteToSQLServer(cn, cn_to)
                cn.Close()
                cn_to.Close()
            Else
                cn_from = New SqlServerCe.SqlCeConnection("Data Source = " & sRootPath & sProjectName & "\data\project.sdf")
                cn_from.Open()
                cn_to = New SqlClient.SqlConnection(strConn)
                cn_to.Open()
                errormsg = CopyTablestoSQLServer(cn_from, cn_to)
                cn_from.Close()
                cn_to.Close()
            End If
            ' The settings file is written inside the same Try after the copy. It is therefore
            ' created only when copying finished without an exception.
            sqlpassword = Crypto.EncryptSQL(sqlpassword)

            Dim objWriter As New StreamWriter(sRootPath & sProjectName & "\data\sqlserver.txt")
            objWriter.WriteLine(sqlserver)
            objWriter.WriteLine(sqldatabase)
            objWriter.WriteLine(windowsauth)
            objWriter.WriteLine(sqlusername)
            objWriter.WriteLine(sqlpassword)
            objWriter.Close()
        Catch ex As Exception
            errormsg = "ERROR: " & ex.Message.ToString
        Finally
            ' These closes handle partial failures, such as the source opening but the target
            ' connection throwing.
            If cn IsNot Nothing Then cn.Close()
            If cn_from IsNot Nothing Then cn_from.Close()
            If cn_to IsNot Nothing Then cn_to.Close()
        End Try
        ' Local files are renamed, not deleted, and only after a clean conversion. If an earlier
        ' "(moved to sql server).db" already exists, the SQLite file gets a 14-digit timestamp in
        ' its new name instead. Rename errors are swallowed, so the response still reports
        ' success.
        If errormsg = "" Then
            Try
                If IO.File.Exists(sRootPath & sProjectName & "\data\project.sdf") = True Then
                    IO.File.Move(sRootPath & sProjectName & "\data\project.sdf", sRootPath & sProjectName & "\data\project(moved to sql server).sdf")
                End If
                If IO.File.Exists(sRootPath & sProjectName & "\data\project.db") = True Then
                    Dim sqlitemovepath As String = sRootPath & sProjectName & "\data\project(moved to sql server).db"
                    If IO.File.Exists(sqlitemovepath) Then
                        sqlitemovepath = sRootPath & sProjectName & "\data\project(moved to sql server " & DateTime.Now.ToString("yyyyMMddHHmmss") & ").db"
                    End If
                    IO.File.Move(sRootPath & sProjectName & "\data\project.db", sqlitemovepath)
                End If
            Catch ex As Exception
            End Try
        End If

        Response.Clear()
        Response.Write(errormsg)
        Response.End()
    End Sub

    ''' <summary>
    ''' CopyTablesFromSQLiteToSQLServer recreates each user table on SQL Server with mapped column
    ''' types and then bulk copies its rows. SQLite has no Boolean type, so columns whose lowercased
    ''' name is in this list become BIT in every table. The list holds six fixed names plus fields
    ''' marked as type "check" in _FieldProperties.
    ''' </summary>
    Public Function CopyTablesFromSQLiteToSQLServer(ByVal cn_from As SQLiteConnection, ByVal cn_to As SqlClient.SqlConnection) As String

        Dim tables As New ArrayList
        'Create List of Field Types that are boolean
        Dim fieldnames As New List(Of String)
        fieldnames.Add("editprofile")
        fieldnames.Add("adminonly")
        fieldnames.Add("locked")
        fieldnames.Add("required")
        fieldnames.Add("namepanelclass")
        fieldnames.Add("bookable")

        ' The empty catch lets a database without _FieldProperties still convert, using only the
        ' six fixed names.
        Try
            Dim cm_from_properties = cn_from.CreateCommand
            cm_from_properties.CommandText = "SELECT [fieldname] FROM [_FieldProperties] WHERE LOWER([fieldtype]) = 'check'"
            Dim rd_from_properties = cm_from_properties.ExecuteReader
            Dim fieldname As String
            While rd_from_properties.Read
                fieldname = LCase("" & rd_from_properties.Item(0))
                If fieldname <> "" Then
                    If fieldnames.Contains(fieldname) = False Then fieldnames.Add(fieldname)
                End If
            End While
            rd_from_properties.Close()
            cm_from_properties.Dispose()

        Catch ex As Exception
        End Try

        Dim cm_from = cn_from.CreateCommand
        ' Names starting with "sqlite_" are excluded to leave out SQLite's internal tables such as
        ' sqlite_sequence.
        cm_from.CommandText = "SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%'"
        Dim rd_from = cm_from.ExecuteReader
        While rd_from.Read
            tables.Add("" & rd_from.Item(0))
        End While
        rd_from.Close()
        cm_from.Dispose()


        For t = 0 To tables.Count - 1
            Dim sCreateSQL As String = "CREATE TABLE [" & tables(t) & "] ("

            Dim iFieldCount As Integer = 0
            Dim checkfields As New List(Of String)
            Dim cm_from2 = cn_from.CreateCommand
            cm_from2.CommandText = "PRAGMA table_info([" & tables(t) & "])"
            Dim rd_from2 = cm_from2.ExecuteReader
            While rd_from2.Read
                'Get field name
                Dim sFieldName As String = "" & rd_from2.Item("name")
                Dim fieldtype As String = LCase("" & rd_from2.Item("type"))
                Dim sSQLServerDataType As String
                If fieldnames.Contains(LCase(sFieldName)) Then
                    sSQLServerDataType = "BIT"
                    checkfields.Add(sFieldName)
                Else
                    ' Declared types are matched by substring in this order. INTEGER, BIGINT and
                    ' TINYINT all become INT. REAL, FLOAT, DOUBLE, NUMERIC and DECIMAL become
                    ' FLOAT, and BLOB or binary types become VARBINARY(MAX). Everything else,
                    ' including TEXT, VARCHAR(50) or an empty declared type, becomes
                    ' NVARCHAR(MAX).
                    If fieldtype.Contains("int") Then
                        sSQLServerDataType = "INT"
                    ElseIf fieldtype.Contains("real") OrElse fieldtype.Contains("floa") OrElse fieldtype.Contains("doub") OrElse fieldtype.Contains("numeric") OrElse fieldtype.Contains("decimal") Then
                        sSQLServerDataType = "FLOAT"
                    ElseIf fieldtype.Contains("blob") OrElse fieldtype.Contains("binary") Then
                        sSQLServerDataType = "VARBINARY(MAX)"
                    Else
                        sSQLServerDataType = "NVARCHAR(MAX)"
                    End If
                End If
                sCreateSQL &= "[" & sFieldName & "] " & sSQLServerDataType & ", "
                iFieldCount = iFieldCount + 1
            End While
            rd_from2.Close()
            cm_from2.Dispose()

            ' A table that reports no columns is skipped, with neither CREATE nor copy.
            If iFieldCount <> 0 Then
                ' The trailing separator is trimmed. For example, "CREATE TABLE [T] ([a] INT, [b]
                ' BIT, " becomes "CREATE TABLE [T] ([a] INT, [b] BIT)".
                If Right(sCreateSQL, 2) = ", " Then sCreateSQL = Left(sCreateSQL, Len(sCreateSQL) - 2)
                sCreateSQL &= ")"
                Dim cm_to = cn_to.CreateCommand
                cm_to.CommandText = sCreateSQL
                cm_to.ExecuteNonQuery()
                cm_to.Dispose()


                ' The whole table is read into memory before being sent to the server.
                Dim sqliteAdapter As SQLite.SQLiteDataAdapter = New SQLiteDataAdapter("SELECT * FROM [" & tables(t) & "]", cn_from)
                Dim dt As DataTable = New DataTable()
                sqliteAdapter.Fill(dt)

                ' Convert any checkbox columns to boolean
                For Each colName In checkfields
                    If dt.Columns.Contains(colName) Then
                        Dim tempColumn As New DataColumn(colName & "__bit_tmp", GetType(Boolean))
                        dt.Columns.Add(tempColumn)
                        For Each rw As DataRow In dt.Rows
                            ' Rows marked Deleted cannot be read, so they are skipped. Rows
                            ' freshly filled from an adapter are normally in the Unchanged state.
                            If rw.RowState = DataRowState.Deleted Then Continue For
                            Dim rawValue = rw.Item(colName)
                            If rawValue Is DBNull.Value OrElse rawValue Is Nothing Then
                                rw.Item(tempColumn) = DBNull.Value
                            Else
                                Dim strBitValue As String = LCase(Trim("" & rawValue.ToString))
                                rw.Item(tempColumn) = (strBitValue = "true" OrElse strBitValue = "1")
                            End If
                        Next
                        dt.Columns.Remove(colName)
                        tempColumn.ColumnName = colName
                    End If
                Next

                ' Columns are mapped by name, so moving the converted columns to the end of the
                ' DataTable does not misalign them. The 300-second timeout allows for large
                ' tables.
                Dim bulkCopy As New SqlClient.SqlBulkCopy(cn_to)
                bulkCopy.DestinationTableName = "" & tables(t)
                bulkCopy.BulkCopyTimeout = 300
                For Each column As DataColumn In dt.Columns
                    bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                Next
                bulkCopy.WriteToServer(dt)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' CopyTablestoSQLServer reads the table names from the third column (TABLE_NAME) of the SQL
    ''' Server CE schema. Each table is recreated using the CE type names verbatim as SQL Server
    ''' types.
    ''' </summary>
    Public Function CopyTablestoSQLServer(ByVal cn_from As SqlServerCe.SqlCeConnection, ByVal cn_to As SqlClient.SqlConnection) As String
        Dim dt_from_schema = cn_from.GetSchema("Tables")

        Dim tables As New ArrayList
        For Each dr As DataRow In dt_from_schema.Rows
            tables.Add(dr.ItemArray(2))
        Next
        For t = 0 To tables.Count - 1
            Dim sCreateSQL As String = "CREATE Table [" & tables(t) & "] ("
            ' get columns in table
            Dim cm_from = New SqlServerCe.SqlCeCommand("Select * from [" & tables(t) & "]", cn_from)
            ' This reader is used only for column metadata: names, type names and sizes.
            Dim rd_from = cm_from.ExecuteReader
            For i = 0 To rd_from.FieldCount - 1
                Dim sFieldName As String = rd_from.GetDataTypeName(i)
                ' Only varchar and nvarchar get a length, taken from column 2 (ColumnSize) of the
                ' schema table row for that column. For example, nvarchar with size 100 becomes
                ' "nvarchar(100)".
                If LCase(sFieldName) = "varchar" Or LCase(sFieldName) = "nvarchar" Then
                    sFieldName &= "(" & rd_from.GetSchemaTable.Rows(i).ItemArray(2) & ")"
                End If
                sCreateSQL &= "[" & rd_from.GetName(i) & "] " & sFieldName & ", "
            Next
            If Right(sCreateSQL, 2) = ", " Then sCreateSQL = Left(sCreateSQL, Len(sCreateSQL) - 2)
            sCreateSQL &= ")"
            Dim cm_to = cn_to.CreateCommand
            cm_to.CommandText = sCreateSQL
            cm_to.ExecuteNonQuery()
            cm_to.Dispose()
            rd_from.Close()
            cm_from.Dispose()

            ' The rows are loaded into memory and bulk copied with name-to-name mappings. No value
            ' conversion is done, because the target columns were created with the source's own
            ' types.
            Dim cm_from_driver = New SqlServerCe.SqlCeDataAdapter("SELECT * from [" & tables(t) & "]", cn_from)
            Dim dt_from As New DataTable()
            cm_from_driver.Fill(dt_from)

            Dim bulkCopy As New SqlClient.SqlBulkCopy(cn_to)
            bulkCopy.DestinationTableName = tables(t)

            For Each column In dt_from.Columns
                bulkCopy.ColumnMappings.Add(column.ToString(), column.ToString())
            Next
            bulkCopy.WriteToServer(dt_from)
        Next
    End Function
End Class
