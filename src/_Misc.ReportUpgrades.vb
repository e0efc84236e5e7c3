' Runs database migrations that rewrite stored booking-report definitions in the _Reports table,
' the 'contents' JSON tree, and the _Employees columns. Every routine takes the connection as a
' late-bound Object and builds its own commands on it. Each SELECT reader is read to the end and
' closed before any UPDATE is issued on the same connection. Matching reports to upgrade works on
' a normalized form of their SQL, so one stored text matches in both its original and its
' already-upgraded spelling. Errors are caught and ignored, so a failing step stops that routine
' without raising.
Imports System.Text.RegularExpressions

Partial Module _Misc
    ''' <summary>
    ''' Upgrades the sql for the list_bookings report so that a missing _employees record (e.g. an anonymous booking) is handled without crashing
    ''' </summary>
    Public Sub UpgradeBookingListReports(cn As Object)
        Try
            ' Has this upgrade already been done?
            Dim cmd = cn.CreateCommand
            ' Idempotence guard: the underscore is escaped because _ is a LIKE wildcard. If any
            ' single list_bookings report already mentions employee_name, the whole upgrade is
            ' skipped for every report.
            cmd.CommandText = "SELECT COUNT(*) FROM [_Reports] WHERE [type] = 'list_bookings' AND [sql] LIKE '%employee\_name%' ESCAPE '\'"
            Dim iCount As Integer = cmd.ExecuteScalar()
            cmd.Dispose()
            If iCount > 0 Then
                ' Already done, exit
                Return
            End If
            ' Retrieve report sql for all list_bookings reports
            cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [id], [sql] FROM [_Reports] WHERE [type] = 'list_bookings'"
            ' Changes are gathered in listUpdates as {id, sql} pairs. They are written only after
            ' this reader is closed, because the same connection is reused for the UPDATEs.
            Dim cursor = cmd.ExecuteReader
            Dim listUpdates As New List(Of String())
            While cursor.Read
                Dim sID As String = "" & cursor("id")
                Dim sSQL As String = "" & cursor("sql")
                ' Only reports joining _Employees with INNER JOIN are rewritten. Any other report
                ' keeps its SQL unchanged.
                If sSQL.IndexOf("INNER JOIN _Employees", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' Change INNER JOIN to LEFT JOIN for _Employees
                    sSQL = Regex.Replace(sSQL, "INNER\s+JOIN\s+_Employees", "LEFT JOIN _Employees", RegexOptions.IgnoreCase)
                    ' Make name columns return _Bookings.employee_name if no employee record exists (e.g. the booking is anonymous)
                    sSQL = sSQL.Replace(
                        "_Employees.FirstName + ' ' + _Employees.LastName",
                        "COALESCE(NULLIF(_Employees.FirstName + ' ' + _Employees.LastName, ' '), _Bookings.employee_name)"
                    )
                    ' Handles the || concatenation spelling of the same expression as well as the
                    ' + one. Both Replace calls match exact, case-sensitive text. With a LEFT JOIN
                    ' and no employee row, a NULL name leads COALESCE to fall back to
                    ' _Bookings.employee_name. Two empty names give ' ', which NULLIF turns into
                    ' NULL, so the same fallback applies.
                    sSQL = sSQL.Replace(
                        "_Employees.FirstName || ' ' || _Employees.LastName",
                        "COALESCE(NULLIF(_Employees.FirstName || ' ' || _Employees.LastName, ' '), _Bookings.employee_name)"
                    )
                    ' Add to updates list
                    listUpdates.Add(New String() {sID, sSQL})
                End If
            End While
            ' The reader must be closed here, before the loop below runs commands on cn.
            cursor.Close()
            cmd.Dispose()
            ' Update report sql where necessary
            For Each update As String() In listUpdates
                cmd = cn.CreateCommand
                cmd.CommandText = "UPDATE [_Reports] SET [sql] = @sql WHERE [id] = @id"
                cmd.Parameters.AddWithValue("@sql", update(1))
                cmd.Parameters.AddWithValue("@id", update(0))
                cmd.ExecuteNonQuery()
                ' Each update gets a fresh command, so parameters from the previous row are not
                ' carried over.
                cmd.Dispose()
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Merges 'My Recurring Bookings' and 'My Weekly Bookings' into one old-style list report called 'My Bookings'
    ''' and also merges 'Recurring Bookings' and 'Weekly Bookings' into 'All Bookings'
    ''' </summary>
    Public Sub MergeRecurringBookingLists(cn As Object)
        Try
            ' Set whenever the contents tree is edited, so the tree is serialized and saved once,
            ' at the end.
            Dim bDirty As Boolean = False
            ' Get the contents
            Dim sJSON As String = GetContentsJSON(cn)
            Dim serializer As New Web.Script.Serialization.JavaScriptSerializer()
            ' Lifts the serializer's default length limit, so a large contents document can still
            ' be deserialized and serialized.
            serializer.MaxJsonLength = Integer.MaxValue
            Dim objContents As Dictionary(Of String, Object) = Nothing
            If Not String.IsNullOrEmpty(sJSON) Then
                objContents = serializer.Deserialize(Of Dictionary(Of String, Object))(sJSON)
            End If
            ' When there is no contents JSON or it has no "children" key, children stays Nothing
            ' and all contents-node edits below are skipped.
            Dim children = If(objContents Is Nothing OrElse Not objContents.ContainsKey("children"), Nothing, objContents("children"))
            ' Merge/update reports

            Dim lists As String()() = {
                New String() {"mybookings", "myweeklybookings", "My Weekly Bookings", "My Recurring Bookings", MERGED_MYBOOKINGS_SQL, "select_bookings.starttime,_desks.desknamefrom_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwherecast(_bookings.endtimeasdatetime)>cast(getdate()asdatetime)and_employees.username='{username}'and(not(_bookings.bookingtype='recurrence'))orderby_bookings.starttime", "select_desks.deskname,_bookings.recurrencefrom_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwhere_employees.username='{username}'and(_bookings.bookingtype='recurrence')orderby_desks.deskname"},
                New String() {"allbookings", "weeklybookings", "Weekly Bookings", "Recurring Bookings", MERGED_ALLBOOKINGS_SQL, "select_bookings.starttimeasstart,_desks.desknameasdesk,coalesce(nullif(_employees.firstname+''+_employees.lastname,''),_bookings.employee_name)as[bookedfor]from_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwherecast(_bookings.endtimeasdatetime)>cast(getdate()asdatetime)and(not(_bookings.bookingtype='recurrence'))orderbystart", "select_employees.firstname+''+_employees.lastnameas[employee],_desks.deskname,_bookings.recurrencefrom_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwhere(_bookings.bookingtype='recurrence')orderby_employees.firstname"}
                    }
            ' Each row is {report kept, report renamed, old title, new title, merged SQL, expected
            ' normalized SQL of the first report, expected normalized SQL of the second}.
            For i As Integer = 0 To lists.Length - 1
                Dim sID1 As String = lists(i)(0)
                Dim sID2 As String = lists(i)(1)
                Dim sTitle1 As String = lists(i)(2)
                Dim sTitle2 As String = lists(i)(3)
                Dim sSQL1 As String = GetReportSQL(cn, sID1)
                Dim sSQL2 As String = GetReportSQL(cn, sID2)
                ' The merge happens only when both reports exist and both still normalize to the
                ' stock SQL in this row. This leaves customized reports untouched.
                If sSQL1 IsNot Nothing AndAlso sSQL2 IsNot Nothing AndAlso NormalizeReportSQLForCompare(sSQL1) = lists(i)(5) AndAlso NormalizeReportSQLForCompare(sSQL2) = lists(i)(6) Then
                    ' Update first report to summary version
                    Dim cmd = cn.CreateCommand
                    cmd.CommandText = "UPDATE [_Reports] SET [sql] = @sql WHERE [id] = @id"
                    cmd.Parameters.AddWithValue("@sql", lists(i)(4))
                    cmd.Parameters.AddWithValue("@id", sID1)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    ' Remove second report from contents
                    If children IsNot Nothing AndAlso ContentsRemoveNode(children, "list_" & sID2) IsNot Nothing Then
                        bDirty = True
                    End If
                End If
                ' Update contents node
                If children IsNot Nothing Then
                    ' This rename runs whether or not the merge happened, but only while the node
                    ' still carries the old title.
                    Dim objNode = ContentsFindNode(children, "list_" & sID2)
                    If objNode IsNot Nothing AndAlso objNode.ContainsKey("title") AndAlso ("" & objNode("title")) = sTitle1 Then
                        objNode("title") = sTitle2
                        bDirty = True
                    End If
                End If
                ' Maybe update report title
                If sSQL2 IsNot Nothing Then
                    Dim cmd = cn.CreateCommand
                    ' The [name] = @old condition means a report whose name was changed by hand
                    ' keeps its name and description.
                    cmd.CommandText = "UPDATE [_Reports] SET [name] = @new, [description] = @new WHERE [id] = @id AND [name] = @old"
                    cmd.Parameters.AddWithValue("@new", sTitle2)
                    cmd.Parameters.AddWithValue("@id", sID2)
                    cmd.Parameters.AddWithValue("@old", sTitle1)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If
            Next
            ' Update list reports &c. to use superior SQLs
            Dim listSQL As String() = {"select_bookings.starttimeasstart,_desks.desknameasdesk,coalesce(nullif(_employees.firstname+''+_employees.lastname,''),_bookings.employee_name)as[bookedfor]from_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwhere(cast(_bookings.endtimeasdatetime)<cast(getdate()asdatetime))and(not(_bookings.bookingtype='recurrence'))orderbystart", "select_bookings.starttimeasstart,_desks.desknameasdesk,coalesce(nullif(_employees.firstname+''+_employees.lastname,''),_bookings.employee_name)as[bookedfor]from_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwherecast(_bookings.endtimeasdatetime)<cast(getdate()asdatetime)orderbystart", "select_bookings.starttime,coalesce(nullif(_employees.firstname+''+_employees.lastname,''),_bookings.employee_name)asemployeefrom_bookingsleftjoin_employeeson_bookings.employee_id=_employees.idinnerjoin_deskson_bookings.desk_id=_desks.desk_idwhere(cast(_bookings.endtimeasdatetime)<cast(getdate()asdatetime))orderby_bookings.starttime"}
            Dim lReportIDs As New List(Of String)
            Dim cmd1 = cn.CreateCommand
            cmd1.CommandText = "SELECT [id], [sql] FROM [_Reports] WHERE [type] = 'list_bookings'"
            Dim cursor = cmd1.ExecuteReader
            While cursor.Read
                ' The match is exact on the normalized string, so any other edit to a report's SQL
                ' excludes it.
                If Array.IndexOf(listSQL, NormalizeReportSQLForCompare("" & cursor("sql"))) > -1 Then
                    lReportIDs.Add("" & cursor("id"))
                End If
            End While
            ' Closed before the UPDATE loop, for the same reason as in UpgradeBookingListReports.
            cursor.Close()
            cmd1.Dispose()
            For Each sReportID As String In lReportIDs
                Dim cmd = cn.CreateCommand
                cmd.CommandText = "UPDATE [_Reports] SET [sql] = @sql WHERE [id] = @id"
                cmd.Parameters.AddWithValue("@sql", MERGED_PASTBOOKINGS_SQL)
                cmd.Parameters.AddWithValue("@id", sReportID)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next
            ' If required, write 'contents'
            If bDirty Then
                Dim cmd = cn.CreateCommand
                cmd.CommandText = "UPDATE [_contents] SET [value] = @json WHERE [name] = 'contents'"
                ' The whole deserialized tree is written back, including the removed nodes and
                ' retitled nodes.
                cmd.Parameters.AddWithValue("@json", serializer.Serialize(objContents))
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has this id or when its sql column is NULL. Otherwise it returns
    ''' the value as a string. Callers treat Nothing as "report absent".
    ''' </summary>
    Private Function GetReportSQL(cn As Object, sID As String) As String
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [sql] FROM [_Reports] WHERE [id] = @id"
        cmd.Parameters.AddWithValue("@id", sID)
        Dim value = cmd.ExecuteScalar
        cmd.Dispose()
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Return "" & value
    End Function

    Private Function NormalizeReportSQLForCompare(sSQL As String) As String
        ' Lowercases the text, strips all whitespace (inside quoted literals too), maps || to +,
        ' and maps innerjoin_employees to leftjoin_employees. For example, "SELECT a || ' ' || b
        ' FROM x INNER JOIN _Employees" becomes "selecta+''+bfromxleftjoin_employees". This is why
        ' the stock strings compare against '' and leftjoin.
        Return Regex.Replace(LCase(sSQL), "\s+", "").Replace("||", "+").Replace("innerjoin_employees", "leftjoin_employees")
    End Function

    ''' <summary>
    ''' Azure photos: add _Employees columns set by Microsoft sign-in if not already present
    ''' </summary>
    Public Sub EnsureAzurePhotoColumns(cn As Object)
        ' Each column gets its own Try, so a failure on sys_azureid still lets sys_adimagebytes be
        ' attempted.
        Dim listColumns As New List(Of String) From {"sys_azureid", "sys_adimagebytes"}
        For Each sColumn As String In listColumns
            Try
                ' Two alternative column definitions are passed, TEXT DEFAULT '' and NVARCHAR(MAX)
                ' DEFAULT ''.
                Dim sSQL As String = AlterAddColumnSQL(cn, "_Employees", sColumn, "TEXT DEFAULT ''", "NVARCHAR(MAX) DEFAULT ''")
                ExecuteStatement(cn, sSQL)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Presence service: add _Employees column sys_presence if not already there
    ''' </summary>
    Public Sub EnsurePresenceColumn(cn As Object)
        ' Any error from building or running the ALTER statement is ignored, so repeated calls do
        ' not raise.
        Try
            Dim sSQL As String = AlterAddColumnSQL(cn, "_Employees", "sys_presence", "TEXT DEFAULT ''", "NVARCHAR(MAX) DEFAULT ''")
            ExecuteStatement(cn, sSQL)
        Catch ex As Exception
        End Try
    End Sub

End Module
