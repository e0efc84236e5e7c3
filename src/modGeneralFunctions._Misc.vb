Imports System.Web.SessionState
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module _Misc

    ''' <summary>
    ''' True when s (a name from a request) is a single file or folder name: not "." or "..", and no
    ''' path separator. "\" is refused as well, because Mono's invalid characters leave it out while
    ''' MONO_IOMAP treats it as a separator. Nothing counts as plain.
    ''' </summary>
    Public Function IsPlainName(s As String) As Boolean
        If s Is Nothing Then Return True
        Return s <> "." AndAlso s <> ".." AndAlso s.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso s.IndexOf("\"c) < 0
    End Function

    ''' <summary>True when sPath lies directly in the project's images folder, and that folder below sRoot.</summary>
    Public Function IsInImagesFolder(sRoot As String, sProjectName As String, sPath As String) As Boolean
        Dim sRootFull As String = Path.GetFullPath(sRoot)
        Dim sImagesFull As String = Path.GetFullPath(sRoot & sProjectName & "\images")
        Dim sDirFull As String = Path.GetDirectoryName(Path.GetFullPath(sPath))
        Return sImagesFull.StartsWith(sRootFull, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(sDirFull, sImagesFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The destination is created only when the source folder holds at least one file. Subfolders
    ''' still create their own target below.
    ''' </summary>
    Public Sub CopyDirectory(sFrom As String, sTo As String)
        If Directory.Exists(sFrom) Then
            Dim oFromDir As New DirectoryInfo(sFrom)
            Dim oFromFile As FileInfo
            Dim sbFiles() As FileInfo = oFromDir.GetFiles()
            For Each oFromFile In sbFiles
                If Directory.Exists(sTo) = False Then
                    Directory.CreateDirectory(sTo)
                End If
                Try
                    ' CopyTo does not overwrite, so a file already at the destination throws here
                    ' and the existing copy is kept.
                    oFromFile.CopyTo(Path.Combine(sTo, oFromFile.Name))
                Catch ex As IOException When File.Exists(Path.Combine(sTo, oFromFile.Name))
                End Try
            Next

            Dim oFromDirInfo As DirectoryInfo
            For Each oFromDirInfo In oFromDir.GetDirectories()
                Dim sNewTo As String = Path.Combine(sTo, oFromDirInfo.Name)
                Try
                    Directory.CreateDirectory(sNewTo)
                Catch ex As Exception
                End Try
                ' Recurses once per level of nesting, so deep trees use one stack frame per level.
                CopyDirectory(oFromDirInfo.FullName, sNewTo)
            Next

        End If
    End Sub

    Public Function ResolveSecurityGroupID(sStoredID As String, cn As Object) As String

        If sStoredID Is Nothing Then
            sStoredID = ""
        End If

        ' "[all]" maps to "admin" without touching the database.
        If LCase(Trim(sStoredID)) = "[all]" Then
            Return "admin"
        End If

        If Trim(sStoredID) <> "" Then
            Try
                Dim oComm1 As Object = cn.CreateCommand()
                ' The match is case-insensitive, but the id is returned in the casing stored in
                ' the table.
                oComm1.CommandText = "SELECT [SecurityGroup_id] FROM [_SecurityGroups] WHERE LOWER([SecurityGroup_id]) = LOWER(@groupid)"
                oComm1.Parameters.AddWithValue("@groupid", sStoredID)

                Dim result As Object = oComm1.ExecuteScalar()
                oComm1.Dispose()
                If Not result Is Nothing AndAlso Not TypeOf (result) Is DBNull Then
                    Return "" & result
                End If
            Catch
                ' If the lookup query fails, the stored id is returned unchanged rather than
                ' falling back to the staff group.
                Return sStoredID
            End Try
        End If

        ' Reached when the stored id is empty or matches no group: the lowest id among groups
        ' named "staff", in any casing, is used instead.
        Try
            Dim oComm1 As Object = cn.CreateCommand()
            oComm1.CommandText = "SELECT MIN([SecurityGroup_id]) FROM [_SecurityGroups] WHERE LOWER([Security Group]) = 'staff'"

            Dim result As Object = oComm1.ExecuteScalar()
            oComm1.Dispose()
            If Not result Is Nothing AndAlso Not TypeOf (result) Is DBNull Then
                Return "" & result
            End If
        Catch
        End Try

        ' Only reached when both queries fail or find nothing, so a Nothing input comes back as
        ' "".
        Return sStoredID
    End Function

    Public Sub GetUserPermissions(sProjectName As String, ByRef cn As Object, ByRef session As HttpSessionState)
        Dim sSql As String
        Dim rows As ArrayList = New ArrayList()
        Dim peopleperms As New Permissions()
        Dim peoplerules As New BookingRules
        Dim ogroup As String
        Dim user As String
        Dim perms As String

        ogroup = session(sProjectName & "_securitygroupid")

        ' Trim of Nothing gives "", so a missing session value also falls back to "public".
        If Trim(ogroup) = "" Then
            ogroup = "public"
        End If

        user = session(sProjectName & "_username")

        sSql = "Select * from [_SecurityGroups] where [SecurityGroup_id]=@securitygroupid"

        Dim oComm As Object = cn.CreateCommand()
        oComm.CommandText = sSql
        oComm.Parameters.AddWithValue("@securitygroupid", ogroup)

        Dim oReader As Object = oComm.ExecuteReader
        If oReader.Read = True Then
            perms = LCase("" & oReader.item("permissions"))
            If perms <> "" Then
                ' Entries are split on commas and not trimmed, so a list written as "a, b" yields
                ' " b", which matches no field name.
                rows.AddRange(Split(perms, ","))

                Dim fields As System.Reflection.FieldInfo() = GetType(Permissions).GetFields

                For f As Integer = 0 To fields.Count - 1
                    ' Every public field of Permissions whose lower-cased name appears in the list
                    ' is set. "[all]" as the whole value sets every field.
                    If (rows.IndexOf(fields(f).Name.ToLower) > -1) Or (perms = "[all]") Then
                        ' The field is assigned a Boolean, so every public field of Permissions
                        ' must be Boolean.
                        GetType(Permissions).GetField(fields(f).Name).SetValue(peopleperms, True)
                    End If
                Next
            End If

            ' Rules are copied one at a time. If a column is missing, the earlier rules keep their
            ' values and the rest keep their defaults.
            Try
                peoplerules.Booking_Allowed_Days = "" & oReader.Item("Booking_Allowed_Days")
                peoplerules.Booking_Max_Advance_Days = "" & oReader.Item("Booking_Max_Advance_Days")
                peoplerules.Booking_Max_Active = "" & oReader.Item("Booking_Max_Active")
            Catch ex As Exception

            End Try
        End If
        oReader.Close()
        oComm.Dispose()

        ' Session entries are always replaced. When no group row is found, default Permissions and
        ' BookingRules are stored.
        session(sProjectName & "_Permissions") = peopleperms
        session(sProjectName & "_BookingRules") = peoplerules

    End Sub

    Public Function GetPermissionValue(MyReader As Object, permName As String, sUserName As String, sSecurityGroupID As String) As Boolean
        Dim b As Boolean
        ' A DBNull column counts as not granted.
        If IsDBNull(MyReader.Item(permName)) Then
            b = False
        Else
            b = MyReader.Item(permName)
        End If

        ' A user name or group id of "admin" grants every permission, whatever the column holds.
        If LCase(sUserName) = "admin" Or LCase(sSecurityGroupID) = "admin" Then
            b = True
        End If
        Return b
    End Function

    Public Function GetProjectTimeZone(sProjectName As String, session As HttpSessionState) As TimeZoneInfo
        'RELIES ON SESSION SETTINGS, SO GOOD FOR PAGES, NOT FOR SERVICES.

        Dim sTimeZoneString As String = ""
        If session IsNot Nothing AndAlso Not IsNothing(session(sProjectName & "_Settings")) Then
            sTimeZoneString = Trim("" & session(sProjectName & "_Settings").timezone)
        End If

        If sTimeZoneString <> "" Then
            Try
                ' An unknown or malformed id throws here and falls through to the server's local
                ' zone.
                Return TimeZoneInfo.FindSystemTimeZoneById(sTimeZoneString)
            Catch
            End Try
        End If
        Return TimeZoneInfo.Local()
    End Function

    Public Function NormalizeSQLForSQLite(sSQL As String, cn As Object) As String
        If Not TypeOf cn Is SQLite.SQLiteConnection Then
            Return sSQL
        End If

        '--------------------------------------------------------
        ' Strip CAST(x AS datetime) — SQLite stores datetimes as TEXT,
        ' so CAST is unnecessary and x may itself be a function call
        ' whose return type can't be inferred, producing invalid SQL.
        ' e.g. CAST(DATEADD(day,-30,GETDATE()) AS datetime) → DATEADD(day,-30,GETDATE())
        '--------------------------------------------------------
        sSQL = Regex.Replace(sSQL, "CAST\s*\(\s*((?:[^()]+|\([^()]*\))+)\s+AS\s+datetime\s*\)", "$1", RegexOptions.IgnoreCase)

        '--------------------------------------------------------
        ' Normalize SQL posted here.
        ' Mostly to facilitate SQLite
        '--------------------------------------------------------
        sSQL = Regex.Replace(sSQL, "DATEADD\s*\(\s*day\s*,\s*(-?\d+)\s*,\s*GETDATE\s*\(\s*\)\s*\)", "datetime('now', 'localtime', '$1 day')", RegexOptions.IgnoreCase)
        ' The DATEADD forms must be rewritten before the generic GETDATE() replacement below, or
        ' their patterns would no longer match.
        sSQL = Regex.Replace(sSQL, "DATEADD\s*\(\s*month\s*,\s*(-?\d+)\s*,\s*GETDATE\s*\(\s*\)\s*\)", "datetime('now', 'localtime', '$1 month')", RegexOptions.IgnoreCase)
        sSQL = Regex.Replace(sSQL, "DATEADD\s*\(\s*year\s*,\s*(-?\d+)\s*,\s*GETDATE\s*\(\s*\)\s*\)", "datetime('now', 'localtime', '$1 year')", RegexOptions.IgnoreCase)
        ' These date-string builders use +, so they must run before + is turned into || further
        ' down.
        sSQL = Regex.Replace(sSQL, "LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*yyyy\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'-'\s*\+\s*LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*mm\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'-'\s*\+\s*LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*dd\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'\s*00:00:00\s*'", "date('now','localtime') || ' 00:00:00'", RegexOptions.IgnoreCase)
        sSQL = Regex.Replace(sSQL, "LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*yyyy\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'-'\s*\+\s*LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*mm\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'-'\s*\+\s*LTRIM\s*\(\s*STR\s*\(\s*DATEPART\s*\(\s*dd\s*,\s*GETDATE\s*\(\s*\)\s*\)\s*\)\s*\)\s*\+\s*'\s*23:59:00\s*'", "date('now','localtime') || ' 23:59:00'", RegexOptions.IgnoreCase)
        ' SQLServer to SQLite: Strip type names from CONVERT(); SQLite uses dynamic typing and CONVERT is not supported
        ' Handle CONVERT(DATETIME, expr, style) when args are comma-separated inside a function

        sSQL = Regex.Replace(sSQL, "CONVERT\s*\(\s*DATETIME\s*,\s*((?:[^(),]+|\([^()]*(?:\([^()]*\))?[^()]*\)|,(?!\s*\d+\s*\)))+)\s*,\s*\d+\s*\)", "$1", RegexOptions.IgnoreCase)
        ' Fall back to non-comma CONVERT() style for functions like dateadd() that don't comma-separate arguments.
        '(?:[^()]+|\([^()]*\))+ matches nested functions a la CONVERT(date,CONVERT(varchar, dateadd(dd, 1, getdate()), 23), 120)
        sSQL = Regex.Replace(sSQL, "CONVERT\s*\(\s*DATETIME\s*,\s*((?:[^()]+|\([^()]*(?:\([^()]*\))?[^()]*\))+)\s*\)", "$1", RegexOptions.IgnoreCase)

        ' SQLServer to SQLite: DATEDIFF buckets (paren-matching needed for nested function args)
        sSQL = RewriteDateDiffForSQLite(sSQL)

        ' SQLServer to SQLite: GETDATE() - mostly used for setting DM_Last_Update field
        sSQL = Replace(sSQL, "GETDATE()", "datetime('now', 'localtime')", , , CompareMethod.Text)

        ' SQLServer to SQLite: Right outer joins neutered to left outer joins with reverse table list
        sSQL = Regex.Replace(sSQL, "(\w+(?:\.\w+)?)\s+RIGHT\s+OUTER\s+JOIN\s+(\w+(?:\.\w+)?)", "$2 LEFT JOIN $1", RegexOptions.IgnoreCase)

        '--------------------------------------------------------
        ' Strip N prefix from string literals (N'...' → '...')
        ' SQL Server uses N'...' for Unicode literals; SQLite doesn't support this prefix.
        '--------------------------------------------------------
        sSQL = Regex.Replace(sSQL, "'[^']*'|\bN(?=')", Function(m As Match) If(m.Value = "N", "", m.Value))

        '--------------------------------------------------------
        ' Normalize string concatenation operator: + → ||
        ' SQLite and PostgreSQL use || for string concatenation; SQL Server uses +.
        ' Using + against non-SQL-Server engines causes addition with null/text coercion
        ' issues, so normalize here rather than in every caller.
        '--------------------------------------------------------
        sSQL = Regex.Replace(sSQL, "\+\s*'", "|| '")
        ' Only + next to a quoted literal is rewritten. Numeric + between columns stays addition.
        sSQL = Regex.Replace(sSQL, "'\s*\+", "' ||")

        '--------------------------------------------------------
        ' SELECT TOP n → appended LIMIT n (SQLite/PostgreSQL)
        ' SQL Server uses SELECT TOP n syntax; SQLite requires LIMIT at end of query.
        '--------------------------------------------------------
        ' A TOP inside a parenthesised subquery becomes that subquery's own LIMIT.
        sSQL = Regex.Replace(sSQL, "\(\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!)))\)", "(SELECT $2 LIMIT $1)", RegexOptions.IgnoreCase)
        Dim oMatch As Match = Regex.Match(sSQL, "SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
        If oMatch.Success Then
            ' Every other SELECT TOP is stripped, and the first one's count is appended as LIMIT
            ' at the very end of the statement, in place of any trailing semicolon.
            sSQL = Regex.Replace(sSQL, "SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", "SELECT ", RegexOptions.IgnoreCase)
            sSQL = sSQL.TrimEnd().TrimEnd(";"c).TrimEnd() & " LIMIT " & oMatch.Groups(1).Value
        End If

        Return sSQL
    End Function

    ' DATEDIFF(bucket, startExpr, endExpr) → SQLite date arithmetic.
    ' Uses paren-matching so nested function arguments (e.g. DATEADD(...)) are preserved.
    ' Handles the common SQL Server DATEDIFF buckets; unknown buckets are left unchanged.
    Private Function RewriteDateDiffForSQLite(sSQL As String) As String
        ' A regex alone can't match the nested parentheses in DATEDIFF arguments, so the closing
        ' parenthesis is found by scanning.
        Dim oRx As New Regex("\bDATEDIFF\s*\(", RegexOptions.IgnoreCase)
        Dim iSearchFrom As Integer = 0

        Do
            Dim mPre As Match = oRx.Match(sSQL, iSearchFrom)
            If Not mPre.Success Then Exit Do

            ' The match ends on "(", so the scan starts there and the depth becomes 1 on the first
            ' character.
            Dim iParenOpen As Integer = mPre.Index + mPre.Length - 1
            Dim iDepth As Integer = 0
            Dim bInString As Boolean = False
            Dim iParenClose As Integer = -1
            Dim aArgs As New List(Of String)
            Dim iArgStart As Integer = iParenOpen + 1

            For i As Integer = iParenOpen To sSQL.Length - 1
                Dim c As Char = sSQL(i)
                If bInString Then
                    ' A doubled quote ('') closes and then reopens the string, so escaped quotes
                    ' keep the scan inside the literal.
                    If c = "'"c Then bInString = False
                ElseIf c = "'"c Then
                    bInString = True
                ElseIf c = "("c Then
                    iDepth += 1
                ElseIf c = ")"c Then
                    iDepth -= 1
                    If iDepth = 0 Then
                        aArgs.Add(sSQL.Substring(iArgStart, i - iArgStart))
                        iParenClose = i
                        Exit For
                    End If
                ElseIf c = ","c AndAlso iDepth = 1 Then
                    aArgs.Add(sSQL.Substring(iArgStart, i - iArgStart))
                    iArgStart = i + 1
                End If
            Next

            ' Unbalanced parentheses stop all further rewriting. This DATEDIFF and any later ones
            ' are left as written.
            If iParenClose < 0 Then Exit Do

            Dim sReplacement As String = Nothing
            If aArgs.Count = 3 Then
                Dim sBucket As String = aArgs(0)
                Dim sStartDate As String = Nothing
                Dim sStartOffset As String = Nothing
                Dim sEndDate As String = Nothing
                Dim sEndOffset As String = Nothing

                ' Arguments are rewritten recursively, so a DATEDIFF nested inside another is
                ' converted too.
                SplitDayOffsetForSQLite(RewriteDateDiffForSQLite(aArgs(1)), sStartDate, sStartOffset)
                SplitDayOffsetForSQLite(RewriteDateDiffForSQLite(aArgs(2)), sEndDate, sEndOffset)

                Dim sStartExpr As String = sStartDate & sStartOffset
                Dim sEndExpr As String = sEndDate & sEndOffset

                Select Case sBucket.Trim().ToLower()

                    Case "day", "dd", "d", "dayofyear", "dy", "y"
                        ' Whole-day difference (integer), comparing just the date portion
                        ' so time-of-day never affects the result.
                        sReplacement = "CAST(julianday(date(" & sEndExpr & ")) - julianday(date(" & sStartExpr & ")) AS INTEGER)"

                    Case "week", "wk", "ww"
                        ' Week difference in whole weeks (integer).
                        ' date(x, '-6 days', 'weekday 0') snaps both dates to the Sunday on or before them.
                        sReplacement = "CAST((julianday(date(" & sEndExpr & ", '-6 days', 'weekday 0')) - " & _
                                             "julianday(date(" & sStartExpr & ", '-6 days', 'weekday 0'))) / 7 AS INTEGER)"

                    ' This counts month boundaries crossed, not elapsed months. For example, Dec
                    ' 31 2023 to Jan 1 2024 gives (2024-2023)*12 + 1 - 12 = 1.
                    Case "month", "mm", "m"
                        ' Whole-month count (integer).
                        sReplacement = "((CAST(strftime('%Y', " & sEndExpr & ") AS INTEGER) - CAST(strftime('%Y', " & sStartExpr & ") AS INTEGER)) * 12 + " & _
                                        "CAST(strftime('%m', " & sEndExpr & ") AS INTEGER) - CAST(strftime('%m', " & sStartExpr & ") AS INTEGER))"

                    ' (month+2)/3 maps months 1–3 to 1, 4–6 to 2, and so on. For example, Nov 2023
                    ' to Feb 2024 gives 1*4 + 1 - 4 = 1.
                    Case "quarter", "qq", "q"
                        ' Quarterly period count.
                        sReplacement = "((CAST(strftime('%Y', " & sEndExpr & ") AS INTEGER) - CAST(strftime('%Y', " & sStartExpr & ") AS INTEGER)) * 4 + " & _
                                        "(CAST(strftime('%m', " & sEndExpr & ") AS INTEGER) + 2) / 3 - " & _
                                        "(CAST(strftime('%m', " & sStartExpr & ") AS INTEGER) + 2) / 3)"

                    Case "year", "yy", "yyyy"
                        ' Calendar year difference.
                        sReplacement = "(CAST(strftime('%Y', " & sEndExpr & ") AS INTEGER) - CAST(strftime('%Y', " & sStartExpr & ") AS INTEGER))"

                    ' julianday returns days, so the difference is multiplied by 24 for hours and
                    ' by 1440 for minutes.
                    Case "hour", "hh"
                        ' Whole-hour difference (integer), truncating sub-hour precision.
                        ' Round after truncating seconds to avoid floating-point errors.
                        sReplacement = "CAST(ROUND((julianday(strftime('%Y-%m-%d %H:00:00', " & sEndExpr & ")) - " & _
                                                   "julianday(strftime('%Y-%m-%d %H:00:00', " & sStartExpr & "))) * 24) AS INTEGER)"

                    Case "minute", "mi", "n"
                        ' Whole-minute difference (integer), truncating sub-minute precision.
                        ' Round after truncating seconds to avoid floating-point errors.
                        sReplacement = "CAST(ROUND((julianday(strftime('%Y-%m-%d %H:%M:00', " & sEndExpr & ")) - " & _
                                                    "julianday(strftime('%Y-%m-%d %H:%M:00', " & sStartExpr & "))) * 1440) AS INTEGER)"

                End Select
            End If

            If sReplacement Is Nothing Then
                ' An unknown bucket or a wrong argument count leaves the call as written, and
                ' scanning resumes after it. Any DATEDIFF inside its arguments is then not
                ' rewritten.
                iSearchFrom = iParenClose + 1
            Else
                sSQL = sSQL.Substring(0, mPre.Index) & sReplacement & sSQL.Substring(iParenClose + 1)
                ' Scanning resumes after the inserted text so the replacement is never rescanned.
                iSearchFrom = mPre.Index + sReplacement.Length
            End If
        Loop

        Return sSQL
    End Function


End Module
