' Helpers that let the program work against either SQL Server or SQLite. They cover a one-way copy
' of a project's SQL Server database into a new SQLite file, a bulk upsert of a DataTable into
' SQLite, small builders that choose SQL syntax by connection type, username lookups in
' [_employees], and path parsing of the current request. Connections are passed as Object and used
' late-bound, so CreateCommand, Parameters and ExecuteReader resolve at run time for whichever
' provider is given. The conversion gets its settings from GetSQLSettings, then, for each table,
' reads the schema, creates the table and copies the rows in a transaction.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports System.Collections.Generic
Imports Microsoft.Identity.Client
Imports ErikEJ
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Text
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Web.Hosting

Partial Module _Misc
	''' <summary>
	''' Matching ignores case. Dates and any unlisted type fall to TEXT, so "DateTime" gives TEXT
	''' and "money" gives NUMERIC.
	''' </summary>
	Private Function MapCeTypeToSQLite(sCeType As String) As String
		Dim sLCaseType = LCase(sCeType)
		Select Case sLCaseType
			Case "nvarchar", "nchar", "varchar", "char", "ntext", "text", "uniqueidentifier", "xml"
				Return "TEXT"
			Case "int", "smallint", "tinyint", "bigint", "bit"
				Return "INTEGER"
			Case "float", "real"
				Return "REAL"
			Case "numeric", "decimal", "money", "smallmoney"
				Return "NUMERIC"
			Case "datetime", "date", "time", "datetime2", "datetimeoffset", "smalldatetime"
				Return "TEXT"
			Case "image", "binary", "varbinary", "timestamp"
				Return "BLOB"
			Case Else
				Return "TEXT"
		End Select
	End Function

	Public Sub ConvertSQLServerToSQLite(sRootPath As String, sProjectName As String)
		Dim sDataSource As String = ""
		Dim sDatabase As String = ""
		Dim sUserId As String = ""
		Dim sPassword As String = ""
		Dim sTrusted as String = ""
		' sRootPath is joined as is, so it must end in a separator: "C:\site\" and "proj" give
		' "C:\site\proj\data\project.db".
		Dim sSQLiteFile As String = sRootPath & sProjectName & "\data\project.db"

		' Fills the five settings by reference.
		GetSQLSettings(sRootPath, sProjectName, sDataSource, sDatabase, sUserId, sPassword, sTrusted)

		' --- Build SQL Server connection string ---
		Dim sSqlServerCS As String = "Data Source=" & sDataSource & ";Database=" & sDatabase & ";Connection Timeout=30;"
		' Any sTrusted value other than "true", in any case, uses the user id and password login.
		If LCase(sTrusted) = "true" Then
			sSqlServerCS = sSqlServerCS & "Trusted_Connection=True"
		Else
			sSqlServerCS = sSqlServerCS & "User Id=" & sUserId & ";Password=" & sPassword & ";"		
		End If
		
		' Any error ends the copy and is thrown on to the caller. The SQLite file may then hold
		' only the tables copied so far.
		Dim cnSql As SqlClient.SqlConnection = Nothing
		Dim cnLite As SQLiteConnection = Nothing
		Try
			' --- Open SQL Server connection ---
			cnSql = New SqlClient.SqlConnection(sSqlServerCS)
			cnSql.Open()

			' --- Delete SQLite file if it exists ---
			If File.Exists(sSQLiteFile) Then File.Delete(sSQLiteFile)

			' --- Create SQLite file ---
			SQLiteConnection.CreateFile(sSQLiteFile)
			cnLite = New SQLiteConnection("Data Source=" & sSQLiteFile & ";Version=3;")
			cnLite.Open()

			' Get list of tables from the SQL Server database
			For Each drTable As DataRow In cnSql.GetSchema("Tables").Rows
				' ItemArray(2) is the TABLE_NAME column of the Tables schema collection.
				Dim sTable As String = drTable.ItemArray(2).ToString
				CopySqlServerTableToSQLite(cnSql, cnLite, sTable)
			Next

			cnSql.Close()
			cnLite.Close()
		Catch ex As Exception
			' Rethrows with the original stack trace; Finally still disposes both connections.
			Throw
		Finally
			If cnLite IsNot Nothing Then cnLite.Dispose()
			If cnSql IsNot Nothing Then cnSql.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Reads the table's column layout without rows, creates a matching SQLite table, then loads
	''' every row into memory and inserts it.
	''' </summary>
	Private Sub CopySqlServerTableToSQLite(cnFrom As SqlClient.SqlConnection, cnTo As SQLiteConnection, sTable As String)
		' --- Get schema from SQL Server ---
		Dim cmdSchema As New SqlClient.SqlCommand("SELECT * FROM [" & sTable & "]", cnFrom)
		' SchemaOnly returns column metadata only, so no rows are fetched here.
		Dim rdrSchema As SqlClient.SqlDataReader = cmdSchema.ExecuteReader(CommandBehavior.SchemaOnly)
		Dim dt As DataTable = rdrSchema.GetSchemaTable()
		rdrSchema.Close()
		cmdSchema.Dispose()

		' --- Create table ---
		Dim sbCreate As New StringBuilder("CREATE TABLE IF NOT EXISTS [" & sTable & "] (")
		Dim lstCols As New List(Of String)

		For Each dr As DataRow In dt.Rows
			Dim sCol As String = dr("ColumnName").ToString
			' DataTypeName is the SQL Server type name, for example "nvarchar", which maps to
			' TEXT.
			Dim sType As String = MapCeTypeToSQLite(dr("DataTypeName").ToString)
			Dim sOption As String = ""
			' With UNIQUE on these three columns, an INSERT OR REPLACE from BulkInsertToSQLite
			' replaces the row that has the same key instead of adding a second one. No primary
			' key or other constraint is copied.
			If LCase(sTable) = "_employees" And LCase(sCol) = "id" Then sOption = " UNIQUE"
			If LCase(sTable) = "_assets" And LCase(sCol) = "asset_id" Then sOption = " UNIQUE"
			If LCase(sTable) = "_desks" And LCase(sCol) = "desk_id" Then sOption = " UNIQUE"
			lstCols.Add("[" & sCol & "] " & sType & sOption)
		Next

		sbCreate.Append(String.Join(", ", lstCols))
		sbCreate.Append(")")

		Dim cmdCreate As SQLiteCommand = cnTo.CreateCommand()
		cmdCreate.CommandText = sbCreate.ToString()
		cmdCreate.ExecuteNonQuery()
		cmdCreate.Dispose()

		' --- Load data into DataTable ---
		Dim daFrom As New SqlClient.SqlDataAdapter("SELECT * FROM [" & sTable & "]", cnFrom)
		Dim dtData As New DataTable()
		' Fill holds the whole table in memory before any insert.
		daFrom.Fill(dtData)

		' --- Prepare insert statement ---
		If dtData.Rows.Count = 0 Then Exit Sub
		Dim lstNames As New List(Of String)
		Dim lstPlaceholders As New List(Of String)
		For Each col As DataColumn In dtData.Columns
			lstNames.Add("[" & col.ColumnName & "]")
			' Parameters are named by ordinal (@p0, @p1, …), so column names never appear in
			' parameter names.
			lstPlaceholders.Add("@p" & col.Ordinal)
		Next

		Dim sInsertSql As String = "INSERT INTO [" & sTable & "] (" & String.Join(", ", lstNames) & ") VALUES (" & String.Join(", ", lstPlaceholders) & ")"

		' One transaction per table means SQLite does not commit each row separately. If an insert
		' throws, disposing the uncommitted transaction rolls back that table's rows.
		Using tx = cnTo.BeginTransaction()
			For Each dr As DataRow In dtData.Rows
				Dim cmdInsert As SQLiteCommand = cnTo.CreateCommand()
				cmdInsert.Transaction = tx
				cmdInsert.CommandText = sInsertSql
				For Each col As DataColumn In dtData.Columns
					' Both branches of the If give the same value; DBNull is passed through and
					' stored as NULL.
					cmdInsert.Parameters.AddWithValue("@p" & col.Ordinal, If(dr(col) Is DBNull.Value, DBNull.Value, dr(col)))
				Next
				cmdInsert.ExecuteNonQuery()
				cmdInsert.Dispose()
			Next
			tx.Commit()
		End Using

	End Sub


	''' <summary>
	''' Generic bulk insert for DataTable into an SQLite table.
	''' </summary>
	Public Sub BulkInsertToSQLite(cn As Object, sTable As String, dt As DataTable)
		' For Nothing or an empty table, the connection is not touched and ANALYZE is skipped.
		If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

		' Build column names and placeholders
		Dim cnLite As SQLiteConnection = cn
		Dim lstCols As New List(Of String)
		Dim lstParams As New List(Of String)
		For Each col As DataColumn In dt.Columns
			lstCols.Add("[" & col.ColumnName & "]")
			lstParams.Add("@p" & col.Ordinal)
		Next

		' A row that collides on a UNIQUE or primary key column replaces the stored row. Without
		' such a constraint, every row is appended.
		Dim sInsertSql As String = "INSERT OR REPLACE INTO [" & sTable & "] (" & String.Join(", ", lstCols) & ") VALUES (" & String.Join(", ", lstParams) & ")"

		' --- Insert data in transaction ---
		Using tx = cnLite.BeginTransaction()
			For Each dr As DataRow In dt.Rows
				' Rows marked Deleted are skipped, because reading their current values would
				' throw.
				If dr.RowState = DataRowState.Deleted Then Continue For
				Dim cmdInsert As SQLiteCommand = cnLite.CreateCommand()
				cmdInsert.Transaction = tx
				cmdInsert.CommandText = sInsertSql
				For Each col As DataColumn In dt.Columns
					cmdInsert.Parameters.AddWithValue("@p" & col.Ordinal, If(dr(col) Is DBNull.Value, DBNull.Value, dr(col)))
				Next
				cmdInsert.ExecuteNonQuery()
				cmdInsert.Dispose()
			Next
			tx.Commit()
		End Using

		' An ANALYZE failure is ignored; the rows are already committed by then.
		Try
			' --- Update statistics for query optimization ---
			Dim cmdAnalyze As SQLiteCommand = cnLite.CreateCommand()
			cmdAnalyze.CommandText = "ANALYZE [" & sTable & "]"
			cmdAnalyze.ExecuteNonQuery()
			cmdAnalyze.Dispose()
		Catch
		End Try
	End Sub

	''' <summary>Inserts a where filter into a SQL statement. Supports ORDER BY.</summary>
	Public Function AddSqlFilter(sSQL As String, sWhere As String) As String
		' The keyword needs whitespace on both sides, and sWhere must bring its own " where …".
		' For example, "select * from t where a=1" with " where b=2" becomes "select * from t
		' where b=2 and a=1".
		Dim oMatch As Match = Regex.Match(sSQL, "\swhere\s", Text.RegularExpressions.RegexOptions.IgnoreCase)
		If oMatch.Success Then
			Return sSQL.Substring(0, oMatch.Index) & sWhere & " and " & sSQL.Substring(oMatch.Index + oMatch.Length)
		Else
			' With no WHERE, the filter goes before ORDER BY: "select * from t order by a" becomes
			' "select * from t  where b=2 order by a".
			oMatch = Regex.Match(sSQL, "\border\s+by\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
			If oMatch.Success Then
				Return sSQL.Substring(0, oMatch.Index) & sWhere & " " & sSQL.Substring(oMatch.Index)
			Else
				' With neither keyword, the filter is simply appended.
				Return sSQL & sWhere
			End If
		End If

	End Function

	''' <summary>
	''' String concatenation operator: || for SQLite, + for any other connection.
	''' </summary>
	Public Function StrConcatOp(cn As Object) As String
		If TypeOf(cn) Is SQLiteConnection Then
			Return "||"
		Else
			Return "+"
		End If
	End Function

	''' <summary>Runs one statement that returns no rows; its command is disposed also when the statement throws.</summary>
	Public Sub ExecuteStatement(cn As Object, sSQL As String)
		Dim cmd = cn.CreateCommand()
		Try
			cmd.CommandText = sSQL
			cmd.ExecuteNonQuery()
		Finally
			cmd.Dispose()
		End Try
	End Sub

	''' <summary>
	''' SQLite needs ADD COLUMN while SQL Server takes ADD, and the caller supplies the type for
	''' each.
	''' </summary>
	Public Function AlterAddColumnSQL(cn As Object, tableName As String, colName As String, sqliteType As String, sqlServerType As String) As String
		If TypeOf(cn) Is SQLiteConnection Then
			Return "ALTER TABLE [" & tableName & "] ADD COLUMN [" & colName & "] " & sqliteType
		Else
			Return "ALTER TABLE [" & tableName & "] ADD [" & colName & "] " & sqlServerType
		End If
	End Function

	''' <summary>
	''' SQLite's plain = is case-sensitive, so NOCASE makes username matches ignore ASCII case. On
	''' SQL Server the column's own collation decides.
	''' </summary>
	Public Function CollateNoCase(cn As Object) As String
		If TypeOf(cn) Is SqlClient.SqlConnection Then
			Return ""
		Else
			Return " COLLATE NOCASE"
		End If
	End Function

	Public Function UserExists(sUsername As String, cn As Object) As Boolean
		Dim sql As String = "Select * from [_employees] where [username]=@username" & CollateNoCase(cn)
		Dim cmdUser = cn.CreateCommand
		cmdUser.CommandText = sql
		cmdUser.Parameters.AddWithValue("@username", sUsername)
		Dim rdr = cmdUser.ExecuteReader
		' True when at least one row matches; only the first row is read.
		If rdr.Read = True Then UserExists = True Else UserExists = False
		rdr.Close()
		cmdUser.Dispose()
	End Function

	Public Function GetWindowsAuthUser(page As Page, cn As Object) As String
		Dim sUser As String = page.User.Identity.Name
		Dim sAD As String = ""
		If InStr(sUser, "\") > 0 Then
			sAD = LCase(Left(sUser, InStr(sUser, "\") - 1))
			sUser = Mid(sUser, InStr(sUser, "\") + 1)
		End If
		' An empty identity, as for an anonymous request, returns "".
		If sUser = "" Then Return ""
		Dim s as String = GetStoredUsername(sUser, cn)
		If s <> "" Then Return s
		If sAD <> "" Then
			s = GetStoredUsername(sUser & "@" & sAD & ".com", cn)
			If s <> "" Then Return s
		End If

		Return ""
	End Function

	Public Function GetStoredUsername(sUsername As String, cn As Object) As String
		Dim s As String = ""
		' Any error, such as a missing table, gives the empty result.
		Try
			Dim cmdUser = cn.CreateCommand
			cmdUser.CommandText = "SELECT [username] FROM [_employees] WHERE [username]=@username" & CollateNoCase(cn)
			cmdUser.Parameters.AddWithValue("@username", sUsername)
			Dim rdr = cmdUser.ExecuteReader
			If rdr.Read Then
				' Concatenating with "" turns a DBNull value into "".
				s = "" & rdr.Item("username")
			End If
			rdr.Close()
			cmdUser.Dispose()
		Catch
		End Try

		Return s
	End Function

	Public Function GetRoot_FromEngine(request As HttpRequest) As String
		'Get the root folder
		Dim sRoot As String = request.PhysicalPath.Substring(0, request.PhysicalPath.LastIndexOfAny("\/".ToCharArray) + 1)

		'If this is coming from Admin_Reports, shorten it by 14 characters.
		If UCase(Right(sRoot, 14)) = "ADMIN REPORTS\" Or UCase(Right(sRoot, 14)) = "ADMIN REPORTS/" Then sRoot = Left(sRoot, Len(sRoot) - 14)

		'Get rid of the _engine\
		Return Left(sRoot, Len(sRoot) - Len("_engine\"))
	End Function

	Public Function GetRoot_FromProject(request As HttpRequest) As String
		'Get the root folder
		Dim sRoot As String = request.PhysicalPath
		' The path is cut just after its last "\api": "C:\site\proj\api\x" becomes
		' "C:\site\proj\", and the two steps below then give "C:\site\", the same root as for
		' "C:\site\proj\page.aspx".
		If InStr(sRoot.Replace("/", "\"), "\api\", CompareMethod.Text) > 0 Then sRoot = sRoot.Substring(0, sRoot.Replace("/", "\").LastIndexOf("\api") + 1)
		Dim sPath As String = sRoot.Substring(0, sRoot.LastIndexOfAny("\/".ToCharArray))
		Return sPath.Substring(0, sPath.LastIndexOfAny("\/".ToCharArray) + 1)
	End Function

	Public Function GetProjectName(request As HttpRequest) As String
		'Get the root folder
		Dim sPath As String = request.PhysicalPath.Substring(0, request.PhysicalPath.LastIndexOfAny("\/".ToCharArray))
		' Returns the folder holding the requested file: "C:\site\proj\page.aspx" gives "proj".
		Return sPath.Substring(sPath.LastIndexOfAny("\/".ToCharArray) + 1)
	End Function

	Public Function GetMapKey(cn As Object) As String
		Dim sAPIKey As String = ""
		Dim sSQL As String = "Select * from [_Properties] where property = 'mapkey'"
		Dim cmdKey = cn.CreateCommand
		cmdKey.CommandText = sSQL
		Dim rd = cmdKey.ExecuteReader
		' Returns the value of the first mapkey row, or "" when there is no row or the value is
		' NULL.
		If rd.Read = True Then
			sAPIKey = "" & rd.Item("value")
		End If
		rd.Close()
		cmdKey.Dispose()

		Return sAPIKey
	End Function

	Public Sub ShowNoViewMsg(Response As HttpResponse)
		Response.Clear()
		Response.Write("<span style=""color:red;font-family:arial"">You do not have permission to view this form.</span>")
		' Response.End stops the page after the message, so the caller's later code does not run.
		Response.End()
	End Sub

End Module
