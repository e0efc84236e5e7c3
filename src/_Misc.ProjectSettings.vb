Imports HtmlAgilityPack
Imports System.Data.Common
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Drawing.Color
Imports System.DirectoryServices
Imports System.Text
Imports Newtonsoft.Json

Partial Module _Misc

    Private Sub SplitDayOffsetForSQLite(ByVal sArg As String, ByRef sExpr As String,
        ByRef sModifier As String)
        ' Split a date expression like "[d1] - 90" into an expression and a modifier.
        ' Also handles N-ary ops, e.g. "[d1] + 7 - 90" -- produces "[d1] + 7" and ", '-90 day'".
        ' If the argument contains no trailing day offset, returns it trimmed.
        sExpr = sArg.Trim()
        ' Every path that does not split leaves the modifier empty, so callers can append it
        ' unconditionally.
        sModifier = ""

        ' Only the last +/- number at the very end is taken. For example, "[d1] + 1.5" gives the
        ' sign "+" and "1.5". A trailing column or parenthesis means no match and no split.
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            sExpr, "([+-])\s*(\d+(?:\.\d+)?)$")

        ' Don't split if operator was at position 0 (unary minus/plus on first operand)
        If Not m.Success OrElse m.Index = 0 Then
            ' A match at index 0 means the whole argument is one signed number such as "-5". It
            ' stays as the expression, with an empty modifier.
            Exit Sub
        End If

        ' Determine open parenthesis depth at match location
        Dim nDepth As Integer = 0
        Dim bInString As Boolean = False
        Dim i As Integer
        ' Only the text left of the operator is scanned. A quote toggles the string state, so
        ' brackets inside literals are ignored. A doubled quote '' toggles twice and leaves the
        ' state unchanged.
        For i = 0 To m.Index - 1
            Select Case sExpr.Chars(i)
                Case "'"c
                    If bInString Then bInString = False Else bInString = True
                Case "("c
                    If Not bInString Then nDepth += 1
                Case ")"c
                    If Not bInString Then nDepth -= 1
            End Select
        Next

        ' Operator within a parenthetical or unbalanced: don't split
        If nDepth <> 0 OrElse bInString Then
            ' For example, "(a - 3" is left whole, because an operator inside an open parenthesis
            ' belongs to the inner expression.
            Exit Sub
        End If

        Dim sExprLeft As String = sExpr.Substring(0, m.Index).Trim()

        ' Check that there was an expression to the left of the operator
        If Not sExprLeft = "" Then
            ' The sign is kept only for minus, so "- 90" becomes ", '-90 day'" and "+ 7" becomes
            ' ", '7 day'". The leading comma lets the caller append it straight after the date
            ' argument.
            sModifier = ", '" & If(m.Groups(1).Value = "-", "-", "") & m.Groups(2).Value & " day'"
            sExpr = sExprLeft
        End If
    End Sub

    ''' <summary>
    ''' Any connection other than SqlConnection gets the SQL back unchanged. Rule 1 handles only =
    ''' and &lt;&gt; against a literal, plain or N'', including '' escapes. The lookbehind stops a
    ''' match from starting mid-identifier or after ")" or "]". So "[b].[status] = 'x'" becomes
    ''' "CAST([b].[status] AS nvarchar(4000)) = 'x'", which compares only the first 4000 characters.
    ''' Rule 2 uses style 120, the yyyy-mm-dd hh:mi:ss form, so the text parses the same whatever
    ''' the server's language and date settings.
    ''' </summary>
    Public Function NormalizeSQLForSQLServer(ByVal sSQL As String, ByVal cn As Object) As String
        ' Normalize SQL fragments that produce different results between SQLite and SQL Server.
        If TypeOf cn IsNot SqlClient.SqlConnection Then Return sSQL

        ' 1. String column = 'value' → CAST(col AS nvarchar(4000)) = 'value'
        '    Match column references compared with string literals.
        sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL,
            "(?<![\w\)\]])(\[?\w+\]?(?:\.\[?\w+\]?)?)\s*(=|<>)\s*(N?'(?:[^']|'')*')",
            "CAST($1 AS nvarchar(4000)) $2 $3",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' 2. CAST(recurrence column AS datetime) → CONVERT(datetime, col, 120)
        sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL,
            "CAST\s*\(\s*((?:\[?\w+\]?\.)?\[?recurrence_(?:start|end)\]?)\s+AS\s+datetime\s*\)",
            "CONVERT(datetime, $1, 120)",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Return sSQL
    End Function


    Public Function GetProjectDatePattern(ByVal sProjectName As String,
        ByVal session As System.Web.SessionState.HttpSessionState,
        ByVal request As System.Web.HttpRequest) As String

        Dim sPattern As String
        Dim sNotationCode As String = ""
        If Not IsNothing(session(sProjectName & "_Settings")) Then
            sNotationCode = Trim("" & session(sProjectName & "_Settings").dateformat)
        End If
        Select Case sNotationCode
            Case "MDY12"
                sPattern = "M/d/yyyy"
            Case "DMY12"
                sPattern = "d/M/yyyy"
            Case "MDY24"
                ' The time part comes from GetProjectTimeFmt, so the 12- and 24-hour month-first
                ' codes share this date pattern.
                sPattern = "M/d/yyyy"       'no time here
            Case "DMY24"
                sPattern = "dd/MM/yyyy"     'no time here
            Case "ISO24"
                sPattern = "yyyy-MM-dd"     'no time here
            ' Missing settings and unrecognised codes both land here and use the browser culture.
            Case Else
                ' Browser locale from Accept-Language header — use the short date
                ' pattern of the browser's culture
                If Not request Is Nothing AndAlso
                   request.UserLanguages IsNot Nothing AndAlso
                   request.UserLanguages.Length > 0 Then
                    ' An unknown or malformed culture name makes CultureInfo throw, which falls
                    ' back to M/d/yyyy.
                    Try
                        ' Accept-Language format: "en-US", "fr-CA", "he-IL", etc.
                        sPattern = New System.Globalization.CultureInfo(request.UserLanguages(0)).DateTimeFormat.ShortDatePattern
                    Catch
                        sPattern = "M/d/yyyy"  'fallback default
                    End Try
                Else
                    sPattern = "M/d/yyyy"  'fallback default
                End If
        End Select

        Return sPattern
    End Function


    Public Function GetProjectTimeFmt(ByVal sProjectName As String,
        ByVal session As System.Web.SessionState.HttpSessionState) As String

        Dim sTimeFormat As String
        Dim sNotationCode As String = ""
        If Not IsNothing(session(sProjectName & "_Settings")) Then
            sNotationCode = Trim("" & session(sProjectName & "_Settings").dateformat)
        End If
        Select Case sNotationCode
            Case "MDY24", "DMY24", "ISO24"
                sTimeFormat = "HH:mm"
            Case Else
                ' Any code other than the three 24-hour ones, including no settings at all, yields
                ' 12-hour time such as "9:05PM", with no space before the marker.
                sTimeFormat = "h:mmtt"
        End Select

        Return sTimeFormat
    End Function

    Sub GetProjectSettings(ByVal sProjectName As String, ByRef cn As Object,
        ByRef session As System.Web.SessionState.HttpSessionState)
        ' Read the table _Properties into a new instance of class ProjectSettings.

        Dim projSettings As New ProjectSettings
        Dim rs As Object, cmd As Object

        Dim sSQL As String = "Select * from [_Properties]"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        rs = cmd.ExecuteReader
        Do While rs.Read
            ' Property names are lowercased and matched with GetField, which is case-sensitive, so
            ' only lowercase public fields of ProjectSettings are filled. Unknown rows are
            ' skipped, a later duplicate row overwrites an earlier one, and NULL becomes "".
            Dim sProp As String = LCase("" & rs.Item("property"))
            Dim sPropVal As String = "" & rs.Item("value")
            If Not IsNothing(GetType(ProjectSettings).GetField(sProp)) Then
                ' Values are always set as String, so each mapped field must be String-typed.
                GetType(ProjectSettings).GetField(sProp).SetValue(projSettings, sPropVal)
            End If
        Loop
        rs.Close()
        cmd.Dispose()

        ' The session entry is replaced with a fresh instance, so fields absent from _Properties
        ' revert to their defaults.
        session(sProjectName & "_Settings") = projSettings

    End Sub

    Function GetProjectLayers(ByVal sProjectName As String, ByVal cn As Object,
                              ByVal page As Page) As List(Of String)
        ' Read the layers for this project from _Layers. Returns the requested layers,
        ' or the applied layers if none were requested.

        Dim allprojectlayers As New List(Of String)
        Dim showprojectlayers As New List(Of String)
        Dim layers As New List(Of String)
        Dim selectedlayers As New List(Of String)
        Dim rsLayers As Object, cmd As Object

        Dim sSQL As String = "Select * from _Layers order by layername"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        rsLayers = cmd.ExecuteReader
        Do While rsLayers.Read
            allprojectlayers.Add(LCase("" & rsLayers.Item("layername")))
            If Not IsDBNull(rsLayers.Item("applied")) Then
                If rsLayers.item("applied") Then
                    showprojectlayers.Add(LCase("" & rsLayers.Item("layername")))
                End If
            End If
        Loop
        rsLayers.Close()
        cmd.Dispose()

        ' Read from the querystring which layers to display,
        ' wait to filter for viewing rights until query time.

        If Not (page.Request.QueryString("layers") = "") Then
            ' Given on querystring, these layers will be further filtered for viewing rights
            layers = page.Request.QueryString("layers").Split(","c).ToList
            For i As Integer = 0 To layers.Count - 1
                ' Names are matched case-insensitively and unknown ones are dropped. A name
                ' repeated on the querystring is added again.
                If allprojectlayers.IndexOf(LCase(layers(i))) > -1 Then
                    selectedlayers.Add(LCase(layers(i)))
                End If
            Next
        End If

        ' If the querystring named no known layer, the applied layers are used instead. That list
        ' is empty when none are applied.
        If selectedlayers.Count = 0 Then
            selectedlayers = showprojectlayers
        End If

        Return selectedlayers

    End Function

    Function FieldExists(ByVal sFieldName As String, ByVal sTableName As String,
        ByVal cn As Object) As Boolean

        Dim bReturnVal As Boolean = False
        If sFieldName = "" Or sTableName = "" Then
            bReturnVal = False
        Else

            Dim rs As Object, cmd As Object
            ' Doubling "]" keeps the table name a single bracketed identifier in both SQLite and
            ' SQL Server.
            Dim sSQL As String = "Select * from [" & sTableName.Replace("]", "]]") & "]"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            rs = cmd.ExecuteReader

            ' Column names come from the reader's schema without reading any row, so this also
            ' works on an empty table.
            For i = 0 To rs.FieldCount - 1
                If LCase(rs.GetName(i)) = LCase(sFieldName) Then
                    bReturnVal = True
                    Exit For
                End If
            Next
            rs.Close()
            cmd.Dispose()
        End If

        Return bReturnVal

    End Function

    Function TableExists(ByVal sTableName As String, ByVal cn As Object) As Boolean
        Dim bRetVal As Boolean = False
        If Not sTableName = "" Then
            Dim sSQL As String
            If TypeOf cn Is System.Data.SqlClient.SqlConnection Then
                ' This matches the table name in any schema, not just dbo.
                sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @tablename"
            Else
                ' Any connection that is not a SqlConnection is queried as SQLite. type='table'
                ' excludes views.
                sSQL = "SELECT name FROM sqlite_master WHERE type='table' AND name=@tablename"
            End If
            Dim cmd As Object = cn.CreateCommand
            cmd.Parameters.AddWithValue("@tablename", sTableName)
            cmd.CommandText = sSQL
            Dim rs As Object = cmd.ExecuteReader
            If rs.read = True Then bRetVal = True
            rs.Close()
            cmd.Dispose()
        End If

        Return bRetVal
    End Function

    Public Sub LogMigrationFailure(ByVal cn As Object, ByVal sMigration As String, ByVal ex As Exception)
        ' Log a schema migration failure so the site operator can see it in the Activity Log.
        Try
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "INSERT INTO [_ActivityLog] ([id],[time],[user],[action],[description]) " &
                "VALUES (@id, @time, 'system', 'Schema Migration Failed', @desc)"
            cmd.Parameters.AddWithValue("@id", GetUniqueID())
            ' The time is stored as sortable text in server local time.
            cmd.Parameters.AddWithValue("@time", Format(Now(), "yyyy-MM-dd HH:mm:ss"))
            cmd.Parameters.AddWithValue("@desc", sMigration & ": " & ex.Message)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch
            ' Can't log the error if logging itself fails — silently absorb
        End Try
    End Sub

    Public Sub EnsureAuthTokensTable(ByVal cn As Object)
        ' Create _AuthTokens table if it doesn't exist (for API token auth)
        Try
            If Not TableExists("_AuthTokens", cn) Then
                Dim sSQL As String
                If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
                    ' IF NOT EXISTS covers a table created between the check and this statement.
                    ' On SQL Server that case throws and is logged below.
                    sSQL = "CREATE TABLE IF NOT EXISTS [_AuthTokens] (token_id TEXT, username TEXT, expires TEXT)"
                Else
                    sSQL = "CREATE TABLE [_AuthTokens] (token_id NVARCHAR(255), username NVARCHAR(255), expires NVARCHAR(255))"
                End If
                Dim cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Catch ex As Exception
            LogMigrationFailure(cn, "EnsureAuthTokensTable", ex)
        End Try
    End Sub

    Public Sub EnsureBookingRulesColumns(ByVal cn As Object)
        ' Add booking rule columns to _SecurityGroups table if not already present
        Dim columns As String() = {"Booking_Allowed_Days", "Booking_Max_Advance_Days", "Booking_Max_Active"}
        For Each sColumn As String In columns
            ' Each column has its own Try, so one that already exists does not stop the rest.
            ' Every error here is swallowed and not logged.
            Try
                Dim sSQL As String = AlterAddColumnSQL(cn, "_SecurityGroups", sColumn, "TEXT", "NVARCHAR(MAX)")
                ExecuteStatement(cn, sSQL)
            Catch ex As Exception
                ' Column already exists - ignore error
            End Try
        Next
    End Sub

    Public Sub EnsureBookingRecurrenceColumns(ByVal cn As Object)
        ' Add recurrence columns to _Bookings table if not already present
        Dim columns As String() = {"recurrence_type", "recurrence_start", "recurrence_end",
                                   "recurrence_exceptions", "recurrence_parent_id"}
        For Each sColumn As String In columns
            Try
                Dim sSQL As String = AlterAddColumnSQL(cn, "_Bookings", sColumn, "TEXT DEFAULT ''", "NVARCHAR(MAX) DEFAULT ''")
                ExecuteStatement(cn, sSQL)
            Catch ex As Exception
                ' Column already exists - ignore error
            End Try
        Next
    End Sub

    Public Sub EnsureFloorNamingRulesColumn(ByVal cn As Object)
        ' Add namingrules column to _Floors table if not already present
        Try
            Dim sSQL As String = AlterAddColumnSQL(cn, "_Floors", "namingrules", "TEXT DEFAULT ''", "NVARCHAR(MAX) DEFAULT ''")
            ExecuteStatement(cn, sSQL)
        Catch ex As Exception
            ' Column already exists - ignore error
        End Try
    End Sub

    Public Sub EnsureBookingEmployeeNameColumn(ByVal cn As Object)
        ' Add employee_name column to _Bookings table if not already present
        Try
            Dim sSQL As String = AlterAddColumnSQL(cn, "_Bookings", "employee_name", "TEXT DEFAULT ''", "NVARCHAR(MAX) DEFAULT ''")
            ExecuteStatement(cn, sSQL)
        Catch ex As Exception
            ' Column already exists - ignore error
        End Try
    End Sub

End Module
