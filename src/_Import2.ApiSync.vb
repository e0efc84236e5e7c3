' Synchronizes one project table with a JSON array of records posted in the request, either
' reporting what would change (preview) or rewriting the table. API_Sync reads the posted records,
' checks the lookup key and duplicate keys, loads the current rows into a DataTable, and walks
' them. Each row is marked as kept, updated or deleted, and then the source records that are new
' are appended. For a real run it takes a per-project lock from SyncScheduler, renames the old
' rows' IDs with a random prefix, bulk writes the DataTable, and then recycles and deletes the
' rows still carrying that prefix. Changes are collected as action/key/details dictionaries and
' returned with the counts, image updates and a map-import flag, or as a one-element error array.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports Newtonsoft.Json


Partial Module _Import2

#Region "Syncronize"


    ''' <summary>
    ''' On success this returns a list of four entries; on failure it returns a one-element JSON
    ''' array holding the error. When GetLockMsg reports a lock, nothing runs and the function
    ''' returns Nothing. With bPreview set, every decision and count is computed, but the sync lock
    ''' is not taken and no write statement in this method runs.
    ''' </summary>
    Public Function API_Sync(sProjectName As String, sTable As String, sIDField As String, sLabel As String, request As System.Web.HttpRequest, Optional bPreview As Boolean = False, Optional sRootPath As String = "")
        Dim sRoot As String
        Dim sPostData As String
        Dim dBResult As Object
        Dim sResult As String = ""
        Dim sMessage As String = ""
        Dim cmd As Object
        Dim sSQL As String
        Dim sLookUpCol As String = ""
        Dim field_names As New List(Of String)
        Dim uniqueIDs_Current_map As New List(Of String)
        ' uniqueIDs_sync_source and rows_current_map are used as parallel lists. Index i of the
        ' first is a source key, and index i of the second holds that record's values joined by
        ' "|" in field_names order, with the ID field last.
        Dim uniqueIDs_sync_source As New List(Of String)
        Dim rows_current_map As New List(Of String)
        Dim idx_lookup As Integer
        Dim idx_lookup_current_map As Integer
        Dim iCol As Integer
        Dim icount_added As Integer = 0
        Dim icount_updated As Integer = 0
        Dim icount_deleted As Integer = 0
        Dim value_now As String
        Dim value_source As String
        Dim table_current_map As DataTable
        Dim row As List(Of String)
        Dim uname_sync_source As String
        Dim IMGList As New StringBuilder
        ' Stays -1, which turns off AD image handling, unless both "id" and "username" are among
        ' the source fields.
        Dim idx_lookup_imageid As Integer = -1
        Dim idx_lookup_UserName As Integer = -1
        Dim idx_lookup_ADUserName As Integer = -1
        ' Each entry has the keys "action", "key" and "details", and the list is returned as the
        ' "changes" result.
        Dim syncChanges As New List(Of Dictionary(Of String, String))
        Dim countskipped As Integer = 0
        Dim countNotSyncSourceKept As Integer = 0
        Dim sSyncPrefix As String = ""
        ' Set only after TryEnterProjectSyncLock succeeds, so the Finally block releases the lock
        ' only if this call took it, and at most once.
        Dim lockAcquiredForThisSync As Boolean = False
        ' Set only for _employees, and only when at least one source record carries a floor_id
        ' property.
        Dim b_import_TOMAP As Boolean

        ' SyncScheduler.RunSync passes the root: its request has no physical path.
        sRoot = If(sRootPath <> "", sRootPath, GetRoot_FromProject(request))

        'Exit sync if project is locked
        If GetLockMsg(sRoot, sProjectName) = "" Then
            Dim db As Object
            opendb(db, sRoot, sProjectName)

            If request.Form("jsonrecords") <> "" Then
                sPostData = request.Form("jsonrecords")
            End If
            ' The query string is read after the form, so when both carry jsonrecords the query
            ' string value is used.
            If request.QueryString("jsonrecords") <> "" Then
                sPostData = request.QueryString("jsonrecords")
            End If

            Try

                ' Untyped deserialization gives Newtonsoft tokens. A JSON array is indexed by
                ' position, each object is indexed by property name, and a missing property yields
                ' Nothing.
                dBResult = JsonConvert.DeserializeObject(sPostData)

                ' An empty array stops the run before any lock or write, so a source that returns
                ' nothing cannot empty the table.
                If dBResult Is Nothing OrElse dBResult.Count = 0 Then

                    sMessage = "Error: The sync source returned 0 records — nothing was changed. Check the sync filter, credentials, and connectivity."

                    db.Close()

                Else

                    Dim iFieldCount As Integer = dBResult(0).count

                    ' isMapped picks the engine for the rest of the run: SqlDataAdapter or
                    ' SQLiteDataAdapter, the "+" or "||" concatenation, SUBSTRING or SUBSTR, and
                    ' SqlBulkCopy or BulkInsertToSQLite.
                    Dim isMapped As Boolean = File.Exists(sRoot & sProjectName & "\data\sqlserver.txt")

                    ' Only the first record is checked for the lookup property. Tables other than
                    ' _employees, _assets and _desks leave sLookUpCol empty.
                    If LCase(sTable) = "_employees" Then
                        sLookUpCol = "username"
                        If IsNothing(dBResult(0)("username")) Then
                            sMessage = "Error: The username field must be matched with a unique identifier in the CSV file."
                        End If

                    ElseIf LCase(sTable) = "_assets" Or LCase(sTable) = "_desks" Then
                        sLookUpCol = "key"
                        If IsNothing(dBResult(0)("key")) Then
                            sMessage = "Error: The Key field must be matched with a unique identifier in the CSV file."
                        End If
                    End If

                    ' This file check is separate from GetLockMsg above and only sets the error,
                    ' so the rest of this block is skipped.
                    If File.Exists(sRoot & sProjectName & "\data\locked.txt") Then
                        sMessage = "Error: The project is locked."
                    End If

                    If LCase(sTable) = "_employees" Then
                        For Each obj In dBResult
                            If Not IsNothing(obj("floor_id")) Then
                                b_import_TOMAP = True
                                Exit For
                            End If
                        Next
                    End If

                    If sMessage = "" Then

                        'get a list of all field names in our JSON object

                        For Each obj In dBResult
                            ' Field names are the union of properties across all records in
                            ' first-seen order, with "image file" excluded. A record that lacks a
                            ' property still has a slot at that position.
                            For Each [property] In obj.Properties

                                If [property].name <> "image file" Then
                                    If field_names.IndexOf([property].Name) = -1 Then
                                        field_names.Add([property].Name)
                                    End If
                                End If

                            Next
                        Next

                        'Move the ID field to the end of the list

                        idx_lookup = field_names.FindIndex(Function(i) i = sIDField)

                        ' This moves the ID field to the end. Example: [id, username, name] with
                        ' sIDField "id" becomes [username, name, id], so the loops that stop at
                        ' Count - 2 skip the ID. If sIDField is not found, nothing moves and the
                        ' last field is the one left out of comparisons.
                        If idx_lookup > -1 Then
                            If idx_lookup < field_names.Count - 1 Then
                                Dim temp As String = field_names(idx_lookup)

                                field_names.RemoveAt(idx_lookup)

                                field_names.Add(temp)
                            End If
                        End If

                        ' The lock is taken before the table is read, so the data read below
                        ' cannot be changed by another sync. If another sync holds it, nothing
                        ' is written. Preview never takes the lock.
                        If Not bPreview Then
                            ' When another sync holds the lock, Exit Try jumps to Finally with
                            ' lockAcquiredForThisSync still False, so the other sync's lock is not
                            ' released.
                            If Not SyncScheduler.TryEnterProjectSyncLock(sProjectName) Then
                                sMessage = "Error: A sync is already running for this project — nothing was changed. Wait for it to finish and try again."
                                db.Close()
                                Exit Try
                            End If

                            lockAcquiredForThisSync = True
                        End If

                        ' GetSyncKeysLists fills the key lists and the joined rows. Everything
                        ' below indexes rows_current_map by field_names position.
                        GetSyncKeysLists(db, dBResult, uniqueIDs_Current_map, uniqueIDs_sync_source, rows_current_map, field_names, sTable, sLookUpCol)

                        ' Duplicate keys are looked for among the rows already in the table. Only
                        ' the first 200 characters of the key list go into the message.
                        Dim crossover_keys_sourcedata = uniqueIDs_Current_map.GroupBy(Function(i) i).Where(Function(g) g.Count > 1).Select(Function(g) g.Key)

                        If crossover_keys_sourcedata.Count > 0 Then

                            sMessage = "Error: " & crossover_keys_sourcedata.Count & " duplicate keys found in the " & sTable & " table. Remove duplicates and try again: " & Left(String.Join(",", crossover_keys_sourcedata), 200)

                        End If

                        Dim duplicate_keys_sourcedata = uniqueIDs_sync_source.GroupBy(Function(i) i).Where(Function(g) g.Count > 1).Select(Function(g) g.Key)

                        ' If both duplicate checks fail, this message replaces the one for the
                        ' current table.
                        If duplicate_keys_sourcedata.Count > 0 Then

                            sMessage = "Error: " & duplicate_keys_sourcedata.Count & " duplicate keys found in the import records. Remove duplicates and try again: " & Left(String.Join(",", duplicate_keys_sourcedata), 200)

                        End If

                    End If

                    ' This block can be reached with the lock held. An error set above skips it,
                    ' db is closed below, and Finally releases the lock.
                    If sMessage = "" Then

                        idx_lookup_ADUserName = field_names.IndexOf("id")
                        idx_lookup_UserName = field_names.IndexOf("username")

                        If idx_lookup_ADUserName > -1 And idx_lookup_UserName > -1 Then
                            idx_lookup_imageid = field_names.IndexOf("sys_adimagebytes")
                        End If

                        Dim idx_sys_azureid As Integer = field_names.IndexOf("sys_azureid")

                        table_current_map = New DataTable()

                        ' Only rows with a non-empty lookup key are loaded. The prefix rename
                        ' below uses the same WHERE clause, so rows with an empty key are never
                        ' renamed, rewritten or deleted by the sync.
                        sSQL = "SELECT * from [" & Replace(sTable, "]", "]]") & "] WHERE (NOT ([" & sLookUpCol & "] IS NULL)) AND (NOT ([" & sLookUpCol & "] = ''))"

                        If isMapped Then
                            Dim da As New SqlDataAdapter()
                            da.SelectCommand = New SqlCommand(sSQL, db)
                            da.Fill(table_current_map)
                        Else
                            Dim da As New SQLite.SQLiteDataAdapter()
                            da.SelectCommand = db.CreateCommand
                            da.SelectCommand.CommandText = sSQL

                            da.Fill(table_current_map)
                        End If

                        ' Protected groups are consulted only for _employees; other tables get an
                        ' empty list.
                        Dim syncProtectedGroupIDs As List(Of String) = If(LCase(sTable) = "_employees",
                                GetSyncProtectedGroupIDs(db), New List(Of String)())

                        ' Holds the IDs of rows that stay in the table untouched. They are
                        ' excluded from the prefix rename, so neither the bulk write nor the final
                        ' DELETE affects them.
                        Dim IDs_ToBeDeleted As New List(Of String)

                        ' Rows loaded by Fill are in the Unchanged state, so Delete() only marks
                        ' them Deleted. Row indexes stay stable during this loop, and the RowState
                        ' test skips rows already marked.
                        For iCurRow_curtable = 0 To table_current_map.Rows.Count - 1
                            If Not table_current_map.Rows(iCurRow_curtable).RowState = DataRowState.Deleted Then

                                ' The stored key is lowercased before it is looked up among the
                                ' source keys.
                                idx_lookup_current_map = uniqueIDs_sync_source.IndexOf(LCase(table_current_map.Rows(iCurRow_curtable)(sLookUpCol)))

                                ' Keys "admin" and "user", and keys starting with "$" (for example
                                ' "$svc"), are kept whether or not the source has them. They are
                                ' dropped from the in-memory table and their IDs are shielded from
                                ' the rename.
                                If LCase(table_current_map.Rows(iCurRow_curtable)(sLookUpCol)) = "admin" Or LCase(table_current_map.Rows(iCurRow_curtable)(sLookUpCol)) = "user" Or Left(table_current_map.Rows(iCurRow_curtable)(sLookUpCol), 1) = "$" Then

                                    IDs_ToBeDeleted.Add("" & table_current_map.Rows(iCurRow_curtable)(sIDField))

                                    table_current_map.Rows(iCurRow_curtable).Delete()

                                ElseIf idx_lookup_current_map = -1 AndAlso IsSyncProtected(table_current_map, iCurRow_curtable, syncProtectedGroupIDs) Then

                                    ' Preserve protected accounts that are absent from the sync source.
                                    Dim newdict As New Dictionary(Of String, String)
                                    newdict.Add("action", "Protected")
                                    newdict.Add("key", "" & table_current_map.Rows(iCurRow_curtable)(sLookUpCol))
                                    newdict.Add("details", "Not in sync source — kept (protected account)")
                                    syncChanges.Add(newdict)

                                    ' The ID joins the kept set, so the row keeps its ID in the
                                    ' database and survives the final prefix DELETE.
                                    IDs_ToBeDeleted.Add("" & table_current_map.Rows(iCurRow_curtable)(sIDField))

                                    table_current_map.Rows(iCurRow_curtable).Delete()

                                    countskipped += 1

                                ElseIf idx_lookup_current_map = -1 AndAlso LCase(sTable) = "_employees" AndAlso Not IsSyncSourced(table_current_map, iCurRow_curtable) Then

                                    ' An employee account that was not created by sync is left alone.
                                    Dim newdict As New Dictionary(Of String, String)
                                    ' Reached only for _employees rows that are absent from the
                                    ' source, not protected, and not marked as sync-sourced.
                                    newdict.Add("action", "Kept")
                                    newdict.Add("key", "" & table_current_map.Rows(iCurRow_curtable)(sLookUpCol))
                                    newdict.Add("details", "Not in sync source — kept (account was not created by sync)")
                                    syncChanges.Add(newdict)

                                    IDs_ToBeDeleted.Add("" & table_current_map.Rows(iCurRow_curtable)(sIDField))

                                    table_current_map.Rows(iCurRow_curtable).Delete()

                                    countNotSyncSourceKept += 1

                                ElseIf idx_lookup_current_map > -1 Then

                                    'if the record is present, check if all the fields match. If not, update it

                                    If table_current_map.Columns.Contains("sys_syncsource") Then
                                        ' This flag is set on every matched row before the
                                        ' comparison. The bulk write below rewrites every row left
                                        ' in the table, whether or not a field changed.
                                        table_current_map.Rows(iCurRow_curtable)("sys_syncsource") = "true"
                                    End If

                                    value_now = ""

                                    ' This joins the current values of every field except the last
                                    ' one (the ID). Example: username "jdoe", name "Jo" gives
                                    ' "jdoe|Jo", and a DBNull value joins as an empty string.
                                    For iCol = 0 To field_names.Count - 2
                                        value_now &= table_current_map.Rows(iCurRow_curtable)(field_names(iCol))
                                        If iCol < field_names.Count - 2 Then
                                            value_now &= "|"
                                        End If
                                    Next

                                    uname_sync_source = ""

                                    ' This cuts the final "|" segment (the source ID). Example:
                                    ' "jdoe|Jo|17" becomes "jdoe|Jo", so a different ID in the
                                    ' source never counts as an update.
                                    value_source = rows_current_map(idx_lookup_current_map).Substring(0, rows_current_map(idx_lookup_current_map).LastIndexOf("|"))

                                    ' The split values line up with field_names, so row(i) is the
                                    ' source value for field_names(i).
                                    row = value_source.Split("|"c).ToList()


                                    'get uname which corresponds to ID

                                    If idx_sys_azureid > -1 AndAlso idx_sys_azureid < row.Count Then
                                        uname_sync_source = row(idx_sys_azureid)
                                    End If

                                    'See if there are any pictures added to AD.

                                    If idx_lookup_imageid > -1 Then
                                        ' The stored image value is blanked when images\<id>.jpg
                                        ' is missing, so AddtoADImgList treats the image as
                                        ' absent.
                                        Dim img_id As String = table_current_map.Rows(iCurRow_curtable)("id").ToString
                                        Dim img_adname As String = table_current_map.Rows(iCurRow_curtable)(field_names(idx_lookup_imageid)).ToString

                                        If img_adname <> "" Then
                                            If Not File.Exists(sRoot & sProjectName & "\images\" & img_id & ".jpg") Then
                                                img_adname = ""
                                            End If
                                        End If
                                        AddtoADImgList(IMGList, img_adname, row(idx_lookup_imageid), row(idx_lookup_UserName), img_id, uname_sync_source)
                                    End If

                                    ' When any compared field differs, every field except the ID
                                    ' is overwritten from the source. The details list only the
                                    ' changed fields, for example "name: Jo → Joanne".
                                    If value_now <> value_source Then
                                        Dim oldValues As New List(Of String)
                                        Dim newdict As New Dictionary(Of String, String)
                                        For iCol = 0 To field_names.Count - 2
                                            Dim oldVal As String = "" & table_current_map.Rows(iCurRow_curtable)(field_names(iCol))
                                            Dim newVal As String = row(iCol)
                                            If oldVal <> newVal Then
                                                oldValues.Add(field_names(iCol) & ": " & oldVal & " → " & newVal)
                                            End If
                                            table_current_map.Rows(iCurRow_curtable)(field_names(iCol)) = row(iCol)
                                        Next
                                        icount_updated += 1

                                        newdict.Add("action", "Updated")
                                        newdict.Add("key", "" & table_current_map.Rows(iCurRow_curtable)(sLookUpCol))
                                        newdict.Add("details", String.Join(", ", oldValues))
                                        syncChanges.Add(newdict)
                                    End If


                                Else

                                    ' This is the last case: the row is absent from the source and
                                    ' is neither reserved, protected nor a kept employee. The
                                    ' details show a readable name, and any error while reading
                                    ' the name is swallowed, leaving the details empty.
                                    Dim newdict As New Dictionary(Of String, String)
                                    newdict.Add("action", "Deleted")
                                    newdict.Add("key", "" & table_current_map.Rows(iCurRow_curtable)(sLookUpCol))
                                    newdict.Add("details", "")

                                    Try
                                        If table_current_map.Columns.Contains("firstname") AndAlso table_current_map.Columns.Contains("lastname") Then
                                            newdict("details") = ("" & table_current_map.Rows(iCurRow_curtable)("firstname") & " " & table_current_map.Rows(iCurRow_curtable)("lastname")).Trim()
                                        ElseIf table_current_map.Columns.Contains("deskname") Then
                                            newdict("details") = "" & table_current_map.Rows(iCurRow_curtable)("deskname")
                                        ElseIf table_current_map.Columns.Contains("name") Then
                                            newdict("details") = "" & table_current_map.Rows(iCurRow_curtable)("name")
                                        End If
                                    Catch
                                    End Try

                                    syncChanges.Add(newdict)

                                    ' The row is marked Deleted and so is not among the rows
                                    ' written back. Its old copy keeps the temp prefix and is
                                    ' removed by the final DELETE.
                                    table_current_map.Rows(iCurRow_curtable).Delete()

                                    icount_deleted += 1

                                End If

                            End If

                        Next

                        ' These are source keys with no matching current key. The comparison uses
                        ' the keys as stored, without the lowercasing used in the loop above.
                        For iCurrentRow = 0 To uniqueIDs_sync_source.Count - 1

                            If uniqueIDs_Current_map.IndexOf(uniqueIDs_sync_source(iCurrentRow)) = -1 Then
                                Dim dr As DataRow = table_current_map.NewRow()
                                ' The full entry is split here, trailing ID included. The loop
                                ' below runs to Count - 1, so a new row takes its ID from the
                                ' source.
                                row = rows_current_map(iCurrentRow).Split("|"c).ToList()

                                Dim uname As String = ""

                                If idx_sys_azureid > -1 AndAlso idx_sys_azureid < row.Count Then
                                    uname = row(idx_sys_azureid)
                                End If

                                'See if there are any images in project\image folder which reference this record.

                                If idx_lookup_imageid > -1 Then
                                    ' dr is a fresh row, so the stored image value passed here is
                                    ' the column default. The source "id" value stands in for the
                                    ' row's id.
                                    AddtoADImgList(IMGList, dr(field_names(idx_lookup_imageid)).ToString, row(idx_lookup_imageid), row(idx_lookup_UserName), row(idx_lookup_ADUserName), uname)
                                End If

                                For iCol = 0 To field_names.Count - 1
                                    dr(field_names(iCol)) = row(iCol)
                                Next

                                ' Only added employees are marked as sync-sourced; other tables
                                ' get no flag on insert.
                                If LCase(sTable) = "_employees" AndAlso table_current_map.Columns.Contains("sys_syncsource") Then
                                    dr("sys_syncsource") = "true"
                                End If

                                table_current_map.Rows.Add(dr)

                                icount_added += 1

                                Dim newdict As New Dictionary(Of String, String)
                                newdict.Add("action", "Added")
                                newdict.Add("key", uniqueIDs_sync_source(iCurrentRow))
                                newdict.Add("details", "")

                                Try
                                    Dim idxFirst As Integer = field_names.IndexOf("firstname")
                                    Dim idxLast As Integer = field_names.IndexOf("lastname")
                                    If idxFirst > -1 AndAlso idxLast > -1 Then
                                        newdict("details") = (row(idxFirst) & " " & row(idxLast)).Trim()
                                    ElseIf field_names.IndexOf("deskname") > -1 Then
                                        newdict("details") = row(field_names.IndexOf("deskname"))
                                    ElseIf field_names.IndexOf("name") > -1 Then
                                        newdict("details") = row(field_names.IndexOf("name"))
                                    End If
                                Catch
                                End Try

                                syncChanges.Add(newdict)

                            End If
                        Next

                        ' Employees whose desk_id was displaced: the desk was given to a
                        ' different employee during this sync. Their desk_id is cleared after the
                        ' bulk insert so every desk has at most one occupant.
                        Dim displaced As New List(Of Dictionary(Of String, String))

                        ' Displaced desk occupants are only looked for when employees are synced
                        ' and desk_id is one of the source fields.
                        If LCase(sTable) = "_employees" AndAlso field_names.Contains("desk_id") Then

                            For Each occ In GetDisplacedDeskOccupants(db, dBResult, uniqueIDs_sync_source)

                                ' Occupants with an empty username, or in the kept set, sit
                                ' outside the bulk rewrite, so their desk_id has to be cleared
                                ' separately after the insert. The change key falls back to the
                                ' occupant's name.
                                If occ("username") = "" OrElse IDs_ToBeDeleted.Contains(occ("id")) Then

                                    displaced.Add(occ)

                                    Dim uDict As New Dictionary(Of String, String)
                                    uDict.Add("action", "Updated")
                                    uDict.Add("key", If(occ("username") <> "", occ("username"), occ("name")))
                                    uDict.Add("details", "desk_id: " & occ("desk_id") & " → (unassigned — desk given to another employee in this sync)")
                                    syncChanges.Add(uDict)

                                    icount_updated += 1

                                End If

                            Next

                        End If

                        ' Preview stops here with the counts and changes fully worked out. db is
                        ' closed, and Finally finds no lock to release.
                        If bPreview Then
                            db.Close()
                            Exit Try
                        End If

                        ' The prefix is the last five characters of GetUniqueID. Example: prefix
                        ' "k3x9q" turns ID "42" into "k3x9q_42".
                        sSyncPrefix = Right(GetUniqueID(), 5)

                        cmd = db.CreateCommand()

                        Dim sConcat As String = If(isMapped, " + ", " || ")

                        ' The table name is checked against a fixed list before it is concatenated
                        ' into the SQL below. The exception is caught by the outer Catch, and
                        ' Finally releases the lock.
                        If Not {"_employees", "_assets", "_desks", "_bookings", "_moves", "_floors", "_securitygroups"}.Contains(LCase(sTable)) Then
                            Throw New Exception("Invalid table name")
                        End If

                        Dim sIDFieldQuoted As String = Replace(sIDField, "]", "]]")

                        ' Mark the existing records with the temp prefix. The records in
                        ' IDs_ToBeDeleted are the protected set and are left untouched.
                        sSQL = "update [" & sTable & "] set [" & sIDFieldQuoted & "] = '" & sSyncPrefix & "_'" & sConcat & "[" & sIDFieldQuoted & "]" & " WHERE (NOT ([" & sLookUpCol & "] IS NULL)) AND (NOT ([" & sLookUpCol & "] = ''))"

                        ' Each kept ID becomes a parameter (@keepid0, @keepid1, …) in a NOT IN
                        ' clause, so those rows keep their real IDs.
                        If IDs_ToBeDeleted.Count > 0 Then

                            Dim idParams As New List(Of String)

                            For iDel = 0 To IDs_ToBeDeleted.Count - 1
                                idParams.Add("@keepid" & iDel)
                            Next

                            sSQL &= " AND [" & sIDFieldQuoted & "] NOT IN (" & String.Join(",", idParams) & ")"

                            For iDel = 0 To IDs_ToBeDeleted.Count - 1
                                cmd.Parameters.AddWithValue("@keepid" & iDel, IDs_ToBeDeleted(iDel))
                            Next

                        End If

                        cmd.CommandText = sSQL
                        ' After this statement the old rows carry prefixed IDs. The DataTable
                        ' rows, which hold the original IDs, can then be inserted without
                        ' colliding with them.
                        cmd.ExecuteNonQuery()
                        cmd.Dispose()

                        ' A failed bulk write gives the renamed rows their ids back before the error
                        ' goes on, so the table is left as it was.
                        Try
                            ' SQL Server writes through a second connection. Columns are mapped by
                            ' identical name, so every DataTable column must exist in the
                            ' destination table.
                            If isMapped Then
                                Dim cmdBulkCopy As SqlBulkCopy
                                Dim dbBulk As SqlConnection
                                opendb(dbBulk, sRoot, sProjectName)
                                cmdBulkCopy = New SqlBulkCopy(dbBulk)
                                cmdBulkCopy.DestinationTableName = sTable
                                cmdBulkCopy.BulkCopyTimeout = 300

                                For Each column As DataColumn In table_current_map.Columns
                                    cmdBulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                                Next

                                ' Finally closes the bulk copy and its connection even when the
                                ' write throws, before the outer Catch restores the IDs.
                                Try
                                    cmdBulkCopy.WriteToServer(table_current_map)
                                Finally
                                    cmdBulkCopy.Close()
                                    dbBulk.Close()
                                End Try
                            Else

                                ' Write it to the db
                                Dim db2 As Object = Nothing

                                opendb(db2, sRoot, sProjectName)
                                Try
                                    BulkInsertToSQLite(db2, sTable, table_current_map)
                                Finally
                                    db2.Close
                                End Try

                            End If
                        Catch
                            ' This restores the IDs after a failed write. The start position is
                            ' Len(prefix) + 2 = 7, so "k3x9q_42" becomes "42". The underscore is
                            ' escaped because "_" is a LIKE wildcard. The error is then rethrown
                            ' to the outer Catch.
                            cmd = db.CreateCommand()
                            cmd.CommandText = "update [" & sTable & "] set [" & sIDFieldQuoted & "] = " & If(isMapped, "SUBSTRING([" & sIDFieldQuoted & "], " & (Len(sSyncPrefix) + 2) & ", 4000)", "SUBSTR([" & sIDFieldQuoted & "], " & (Len(sSyncPrefix) + 2) & ")") & " WHERE ([" & sIDFieldQuoted & "] LIKE '" & sSyncPrefix & "\_%' ESCAPE '\')"
                            cmd.ExecuteNonQuery()
                            cmd.Dispose()
                            Throw
                        End Try

                        ' Retire the rows superseded by this sync into the delete recycle bin.
                        Try
                            ' A recycle failure is ignored, and the prefixed rows are still
                            ' deleted below.
                            SyncScheduler.RecycleSyncDeletes(db, sTable, sIDField, sSyncPrefix, sRoot, sProjectName)
                        Catch
                        End Try

                        ' Clean up the bookings of employees removed by this sync.
                        If LCase(sTable) = "_employees" Then
                            ' This runs before the DELETE, while the removed employees' rows still
                            ' exist under their prefixed IDs.
                            CleanUpSyncDeletedEmployeeBookings(db, sTable, sIDField, sSyncPrefix)
                        End If

                        ' Remove the old rows that still carry the temp prefix.
                        cmd = db.CreateCommand()
                        ' This removes every row still carrying the prefix: deleted records, and
                        ' the old copies of records that the bulk write inserted again.
                        sSQL = "DELETE FROM [" & sTable & "] WHERE ([" & sIDFieldQuoted & "] LIKE '" & sSyncPrefix & "\_%' ESCAPE '\')"
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                        cmd.Dispose()

                        ' Now that every desk has a single occupant, clear the employees whose
                        ' desk was displaced above.
                        ClearDisplacedDeskOccupants(db, displaced)

                        Try
                            ' A failure to write the audit entry does not turn a completed sync
                            ' into an error.
                            RecordAction(sProjectName, db, "Manual Sync", "Sync Complete (" & sLabel & "). " & icount_added & " added. " & icount_updated & " updated. " & icount_deleted & " deleted.", request, Nothing)
                        Catch
                        End Try

                        ' The lock is released on success and the flag is cleared, so Finally does
                        ' not release it a second time.
                        SyncScheduler.ExitProjectSyncLock(sProjectName)
                        lockAcquiredForThisSync = False

                    End If

                    db.Close()

                End If

            Catch ex As Exception

                ' Any exception, including the rethrown bulk-write error and the table-name check,
                ' becomes the returned error message.
                sMessage = ex.Message

                db.Close()

            Finally

                ' Release the sync lock if it was taken but not released (e.g. after an exception).
                If lockAcquiredForThisSync Then
                    ' This covers exits by exception after the lock was taken, and the
                    ' duplicate-key errors that skip the write block.
                    SyncScheduler.ExitProjectSyncLock(sProjectName)
                    lockAcquiredForThisSync = False
                End If

            End Try

            Dim imported_to_map As String = ""

            ' Supervisors are resolved only after a successful, non-preview employee sync whose
            ' records carry a sys_supervisor_key field. The returned text is appended to the
            ' result.
            If sMessage = "" AndAlso bPreview = False AndAlso LCase(sTable) = "_employees" Then

                If field_names.Any(Function(f) LCase(f) = "sys_supervisor_key") Then
                    imported_to_map = ResolveSupervisorsForProject(sRoot, sProjectName)
                End If

            End If


            If sMessage = "" Then
                If bPreview Then
                    sResult = "Preview: " & icount_added & " to add. " & icount_updated & " to update. " & icount_deleted & " to delete."
                Else
                    sResult = "Sync Complete. " & icount_added & " added. " & icount_updated & " updated. " & icount_deleted & " deleted."
                End If
                If countskipped > 0 Then
                    sResult &= " " & countskipped & " protected account(s) kept."
                End If
                If countNotSyncSourceKept > 0 Then
                    sResult &= " " & countNotSyncSourceKept & " account(s) not created by sync kept."
                End If
                sResult &= imported_to_map

                ' The results are returned in a fixed order: result text, importtomap flag,
                ' adimgupdates array, changes list.
                Dim results As New List(Of Object)

                results.Add(New Dictionary(Of String, Object) From {
                    {"result", sResult}
                })


                results.Add(New Dictionary(Of String, Object) From {
                    {"importtomap", b_import_TOMAP}
                })


                Dim s As String = IMGList.ToString()

                ' IMGList is joined with commas, so the trailing comma is removed for the wrapped
                ' array to parse as JSON.
                If s.EndsWith(",") Then
                    s = s.Substring(0, s.Length - 1) ' removes the last comma
                End If

                Dim json As Object

                json = JsonConvert.DeserializeObject("{""adimgupdates"":[" & s & "]}")

                results.Add(json)

                results.Add(New Dictionary(Of String, Object) From {
                    {"changes", syncChanges}
                })

                Return results

            Else
                ' JsonConvert.ToString yields a quoted, escaped JSON string, so quotes or
                ' backslashes in the message keep the array valid.
                Return JsonConvert.DeserializeObject("[{""error"":" & JsonConvert.ToString(sMessage) & "}]")
            End If
        End If

    End Function

#End Region

End Module
