''' <summary>
''' Keeps deleted entities recoverable. MoveToRecycleBin reads an entity's row and selected
''' dependent rows, stores them as one JSON snapshot in the _RecycleBin table, and renames the
''' entity's image and data files with a .recycled suffix; the caller deletes the live rows
''' afterwards. RestoreFromRecycleBin reverses this by type: it deserializes the snapshot, inserts
''' the main row, re-inserts, re-links or updates the dependants, renames the listed files back and
''' deletes the bin row. The image_files column is a comma-joined list of the renamed paths, and the
''' rename, restore and purge paths all rely on it; each purge reads it before deleting rows and
''' then deletes those files. Every database call goes through the late-bound connection cn, and
''' each reader is closed before the next command runs on it.
''' </summary>
Module _RecycleBin

    ''' <summary>
    ''' Snapshots an entity to the _RecycleBin table and marks associated files with .recycled extension.
    ''' Does NOT delete the original record -- the caller handles deletion separately.
    ''' </summary>
    Public Sub MoveToRecycleBin(sRootPath As String, sProjectName As String, sEntityType As String, sEntityId As String, cn As Object, request As System.Web.HttpRequest, session As System.Web.SessionState.HttpSessionState)
        ' Exceptions raised anywhere in the body land in the empty catch at the end, so no bin row
        ' is written for that call. That includes errors from SnapshotRecord, which has no handler
        ' of its own.
        Try
            ' This GUID string is the recycle_id that RestoreFromRecycleBin and
            ' PurgeFromRecycleBin later use to find this row.
            Dim sRecycleId As String = Guid.NewGuid().ToString()
            Dim sEntityName As String = ""
            Dim sDeletedBy As String = ""
            ' Prefixing with "" turns a missing session value (Nothing) into an empty string. The
            ' key is the project name plus "_username", so project Main reads Main_username.
            If session IsNot Nothing Then sDeletedBy = "" & session(sProjectName & "_username")
            ' Fallback order: the session user name first, then "API" when a request exists but no
            ' user name was found. With neither a session nor a request, deleted_by is stored
            ' empty.
            If sDeletedBy = "" AndAlso request IsNot Nothing Then sDeletedBy = "API"
            ' Stored as fixed-width UTC text. PurgeExpiredItems builds its cutoff in the same
            ' format and zone, so its less-than comparison orders entries by deletion time.
            Dim sDeletedDate As String = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")

            ' Collect file paths to mark with .recycled extension
            Dim imageFiles As New List(Of String)

            ' Build snapshot based on entity type
            Dim snapshot As New Dictionary(Of String, Object)()
            ' Holds dependent rows under fixed keys, each key mapping to a list of row
            ' dictionaries. The restore branches look up these same key names, so a key renamed
            ' here must be renamed there too.
            Dim cascade As New Dictionary(Of String, Object)()

            ' Type matching ignores case, but the original sEntityType text is stored and
            ' lowercased again on restore. An unknown type exits before anything is written or
            ' renamed.
            Select Case LCase(sEntityType)

                Case "employee"
                    ' A missing main row ends the call before any dependent snapshot or file
                    ' rename, so an id that does not exist changes nothing in the bin or on disk.
                    Dim rec = SnapshotRecord(cn, "_Employees", "id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    ' Example: firstname "Ann" with an empty lastname gives "Ann ", which Trim
                    ' reduces to "Ann". Both names empty give an empty entity name.
                    sEntityName = (GetDictValue(rec, "firstname") & " " & GetDictValue(rec, "lastname")).Trim()
                    ' The employee's bookings and moves are copied so restore can re-insert the
                    ' ones the delete removed. Rows that still exist at restore time are skipped,
                    ' or re-linked in the case of bookings.
                    cascade("bookings") = SnapshotMultipleRecords(cn, "_Bookings", "employee_id", sEntityId)
                    cascade("moves") = SnapshotMultipleRecords(cn, "_Moves", "employee_id", sEntityId)
                    ' Mark profile images
                    RenameFileToRecycled(sRootPath & sProjectName & "\images\" & sEntityId & ".jpg", imageFiles)
                    ' The calendar file sits in the project folder itself, not in images. Like
                    ' every rename, it is listed only if the file existed and the move succeeded.
                    RenameFileToRecycled(sRootPath & sProjectName & "\" & sEntityId & ".ics", imageFiles)

                Case "desk"
                    Dim rec = SnapshotRecord(cn, "_Desks", "desk_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "deskname") & ""
                    ' Falls back to the id so the bin listing shows a non-empty name for a desk
                    ' without a deskname.
                    If sEntityName = "" Then sEntityName = GetDictValue(rec, "desk_id") & ""
                    cascade("bookings") = SnapshotMultipleRecords(cn, "_Bookings", "desk_id", sEntityId)
                    ' Employees pointing at this desk are captured so restore can set their
                    ' desk_id back. Restore reads only their id and desk_id.
                    cascade("assigned_employees") = SnapshotMultipleRecords(cn, "_Employees", "desk_id", sEntityId)
                    ' Mark desk image
                    RenameFileToRecycled(sRootPath & sProjectName & "\images\desk" & sEntityId & ".png", imageFiles)

                Case "asset"
                    Dim rec = SnapshotRecord(cn, "_Assets", "asset_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "name") & ""
                    If sEntityName = "" Then sEntityName = GetDictValue(rec, "asset_id") & ""
                    ' Mark asset image
                    RenameFileToRecycled(sRootPath & sProjectName & "\images\asset" & sEntityId & ".png", imageFiles)

                Case "floor"
                    Dim rec = SnapshotRecord(cn, "_Floors", "floor_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "floorname") & ""
                    ' Each child row keeps its floor_id and position columns, which
                    ' RestoreFloorChildren later writes back by id.
                    cascade("employees_on_floor") = SnapshotMultipleRecords(cn, "_Employees", "floor_id", sEntityId)
                    cascade("desks_on_floor") = SnapshotMultipleRecords(cn, "_Desks", "floor_id", sEntityId)
                    cascade("assets_on_floor") = SnapshotMultipleRecords(cn, "_Assets", "floor_id", sEntityId)
                    ' Mark floor image
                    Dim sFloorUrl As String = GetDictValue(rec, "floorurl") & ""
                    If sFloorUrl <> "" Then
                        ' floorurl holds a slash-separated relative path, so slashes become
                        ' backslashes to join it with the project path. Example: images/plan.png
                        ' becomes images\plan.png.
                        sFloorUrl = sFloorUrl.Replace("/", "\")
                        RenameFileToRecycled(sRootPath & sProjectName & "\" & sFloorUrl, imageFiles)
                    End If
                    ' Mark annotation images and data files
                    RenameAnnotationFilesToRecycled(sRootPath & sProjectName & "\images\", sEntityId, imageFiles)

                Case "booking"
                    Dim rec = SnapshotRecord(cn, "_Bookings", "booking_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "bookingtitle") & ""
                    ' Example: an untitled booking with id 42 is listed as "Booking 42".
                    If sEntityName = "" Then sEntityName = "Booking " & sEntityId

                Case "move"
                    Dim rec = SnapshotRecord(cn, "_Moves", "move_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    ' Moves use no column for their label; the name is built from the id alone.
                    sEntityName = "Move " & sEntityId

                Case "request"
                    Dim rec = SnapshotRecord(cn, "_ServiceRequests", "request_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "description") & ""
                    If sEntityName = "" Then sEntityName = "Request " & sEntityId

                Case "securitygroup"
                    ' GetDictValue compares keys without regard to case, so the "Security Group"
                    ' column, space included, is found whatever case the reader reports.
                    Dim rec = SnapshotRecord(cn, "_SecurityGroups", "SecurityGroup_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "Security Group") & ""

                Case "report"
                    Dim rec = SnapshotRecord(cn, "_Reports", "id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "name") & ""

                Case "layer"
                    Dim rec = SnapshotRecord(cn, "_Layers", "layer_id", sEntityId)
                    If rec Is Nothing Then Exit Sub
                    snapshot("record") = rec
                    sEntityName = GetDictValue(rec, "layername") & ""
                    ' Mark annotation images and data files
                    RenameAnnotationFilesToRecycled(sRootPath & sProjectName & "\images\", sEntityId, imageFiles)

                Case Else
                    Exit Sub

            End Select

            ' Attach cascade data to snapshot
            snapshot("cascade") = cascade

            ' Serialize to JSON
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            ' Columns that were DBNull are already Nothing and serialize as JSON null.
            ' InsertRecordFromSnapshot turns them back into DBNull on restore.
            Dim sSnapshotJSON As String = serializer.Serialize(snapshot)
            ' Example: two renamed files give "<path>.jpg.recycled,<path>.ics.recycled" with full
            ' paths. An empty list stores an empty string, which restore and purge skip.
            Dim sImageFiles As String = String.Join(",", imageFiles)

            ' Insert recycle bin record
            Dim sql As String = "INSERT INTO [_RecycleBin] (recycle_id, entity_type, entity_id, entity_name, snapshot_json, deleted_by, deleted_date, image_files) VALUES (@recycle_id, @entity_type, @entity_id, @entity_name, @snapshot_json, @deleted_by, @deleted_date, @image_files)"
            ' cn is late-bound, so CreateCommand and Parameters.AddWithValue are resolved at run
            ' time against whatever connection type the caller passes.
            Dim SQLcommand1 = cn.CreateCommand()
            SQLcommand1.CommandText = sql
            SQLcommand1.Parameters.AddWithValue("@recycle_id", sRecycleId)
            SQLcommand1.Parameters.AddWithValue("@entity_type", sEntityType)
            SQLcommand1.Parameters.AddWithValue("@entity_id", sEntityId)
            SQLcommand1.Parameters.AddWithValue("@entity_name", sEntityName)
            SQLcommand1.Parameters.AddWithValue("@snapshot_json", sSnapshotJSON)
            SQLcommand1.Parameters.AddWithValue("@deleted_by", sDeletedBy)
            SQLcommand1.Parameters.AddWithValue("@deleted_date", sDeletedDate)
            SQLcommand1.Parameters.AddWithValue("@image_files", sImageFiles)
            SQLcommand1.ExecuteNonQuery()
            SQLcommand1.Dispose()

        Catch ex As Exception
            ' Silently fail -- MoveToRecycleBin errors should not prevent the delete from proceeding
        End Try
    End Sub

    ''' <summary>Creates a dictionary snapshot of a single record.</summary>
    Public Function SnapshotRecord(cn As Object, sTable As String, sIdColumn As String, sId As String) As Dictionary(Of String, Object)
        ' Table and id column names are joined into the SQL text inside brackets, while only the
        ' id value goes in as a parameter. Every caller here passes fixed names.
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = "SELECT * FROM [" & sTable & "] WHERE [" & sIdColumn & "] = @id"
        cmd.Parameters.AddWithValue("@id", sId)
        ' There is no handler here, so a query error propagates to MoveToRecycleBin, whose catch
        ' then skips the whole entry.
        Dim reader = cmd.ExecuteReader()
        Dim result As Dictionary(Of String, Object) = Nothing
        ' Only the first matching row is read. No match returns Nothing, which MoveToRecycleBin
        ' treats as nothing to recycle.
        If reader.Read() Then
            result = ReaderToDict(reader)
        End If
        reader.Close()
        cmd.Dispose()
        Return result
    End Function

    ''' <summary>Creates a list of dictionaries for cascaded multi-record entities.</summary>
    Public Function SnapshotMultipleRecords(cn As Object, sTable As String, sWhereColumn As String, sWhereValue As String) As List(Of Dictionary(Of String, Object))
        Dim list As New List(Of Dictionary(Of String, Object))
        ' Unlike SnapshotRecord, this swallows errors. A failed query yields an empty or partial
        ' list, and the recycle continues with whatever cascade data it has.
        Try
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT * FROM [" & sTable & "] WHERE [" & sWhereColumn & "] = @val"
            cmd.Parameters.AddWithValue("@val", sWhereValue)
            Dim reader = cmd.ExecuteReader()
            Do While reader.Read()
                list.Add(ReaderToDict(reader))
            Loop
            reader.Close()
            cmd.Dispose()
        Catch ex As Exception
            ' Return whatever was collected so far
        End Try
        Return list
    End Function

    ''' <summary>Converts the current row of a DataReader to a Dictionary.</summary>
    Private Function ReaderToDict(reader As Object) As Dictionary(Of String, Object)
        Dim dict As New Dictionary(Of String, Object)()
        ' A FieldCount of 0 gives an empty dictionary. If a result has duplicate column names, the
        ' indexer keeps only the last value.
        For i As Integer = 0 To reader.FieldCount - 1
            Dim colName As String = reader.GetName(i)
            Dim val As Object = reader.GetValue(i)
            ' DBNull becomes Nothing so the JSON serializer writes null and GetDictValue's
            ' concatenation yields an empty string.
            If TypeOf val Is DBNull Then val = Nothing
            dict(colName) = val
        Next
        Return dict
    End Function

    ''' <summary>Gets a string value from a dictionary, case-insensitively. Returns empty string if not found.</summary>
    Private Function GetDictValue(dict As Dictionary(Of String, Object), key As String) As String
        If dict Is Nothing Then Return ""
        ' A linear scan is used because the dictionary's keys are case-sensitive; the first key
        ' that matches in any case wins. Example: "FloorName" finds a stored "floorname".
        For Each k In dict.Keys
            If LCase(k) = LCase(key) Then
                ' Concatenating with "" turns Nothing into an empty string and other values into
                ' their string form, so callers never receive Nothing.
                Return "" & dict(k)
            End If
        Next
        Return ""
    End Function

    ''' <summary>Renames a physical file by appending .recycled extension.</summary>
    Private Sub RenameFileToRecycled(sFilePath As String, imageFiles As List(Of String))
        ' A missing file is skipped and not listed, so image_files only names files that were
        ' actually renamed.
        If IO.File.Exists(sFilePath) Then
            Try
                ' File.Move throws if the target already exists, for example a .recycled file left
                ' by an earlier recycle of the same id. In that case the source file stays as is
                ' and is not listed.
                IO.File.Move(sFilePath, sFilePath & ".recycled")
                imageFiles.Add(sFilePath & ".recycled")
            Catch ex As Exception
                ' Continue if file rename fails
            End Try
        End If
    End Sub

    ''' <summary>Marks annotation-related files (layer PNGs and data files) with .recycled extension.</summary>
    Private Sub RenameAnnotationFilesToRecycled(sImagesDir As String, sId As String, imageFiles As List(Of String))
        Try
            ' A missing images folder means there is nothing to mark.
            If Not IO.Directory.Exists(sImagesDir) Then Exit Sub
            Dim dirInfo As New IO.DirectoryInfo(sImagesDir)
            ' Find layer PNG files for this entity
            Dim layerPatterns() As String = {"layer_*.png", "layer_*.json"}
            For Each pattern In layerPatterns
                For Each fileInfo As IO.FileInfo In dirInfo.GetFiles(pattern)
                    ' Mid is 1-based and LastIndexOf is 0-based, hence +2. Example: for
                    ' "layer_3_17.png" the last underscore is at index 7, so Mid starts at
                    ' position 9 and yields "17.png".
                    Dim sNameOnly As String = Mid(fileInfo.Name, fileInfo.Name.LastIndexOf("_") + 2)
                    ' Continuing the example: the extension ".png" is 4 characters long, so Left
                    ' keeps "17", which must equal sId exactly. "layer_3_17.json" matches the same
                    ' way.
                    If Left(sNameOnly, sNameOnly.Length - fileInfo.Extension.Length) = sId Then
                        ' The path is rebuilt from the folder string, so that string needs its
                        ' trailing backslash, which both callers supply.
                        RenameFileToRecycled(sImagesDir & fileInfo.Name, imageFiles)
                    End If
                Next
            Next
        Catch ex As Exception
            ' Continue if file operations fail
        End Try
    End Sub

    ''' <summary>Restores the entity from the _RecycleBin, removing the snapshot and renaming files.</summary>
    Public Function RestoreFromRecycleBin(sRootPath As String, sProjectName As String, sRecycleId As String, cn As Object, request As System.Web.HttpRequest, session As System.Web.SessionState.HttpSessionState) As String
        ' An empty string means success. Any other value is a message for the caller, and it can
        ' be set even when most of the restore succeeded.
        Dim sError As String = ""
        Try
            ' Load recycle bin entry
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT * FROM [_RecycleBin] WHERE [recycle_id] = @id"
            cmd.Parameters.AddWithValue("@id", sRecycleId)
            Dim reader = cmd.ExecuteReader()
            ' An unknown or already purged recycle_id returns a message without touching any rows
            ' or files.
            If Not reader.Read() Then
                reader.Close() : cmd.Dispose()
                Return "Item not found in Recycle Bin."
            End If
            Dim sEntityType As String = "" & reader("entity_type")
            Dim sEntityName As String = "" & reader("entity_name")
            Dim sSnapshotJSON As String = "" & reader("snapshot_json")
            Dim sImageFiles As String = "" & reader("image_files")
            reader.Close()
            cmd.Dispose()

            ' Deserialize snapshot
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            ' Nested JSON objects come back as dictionaries, so record and cascade can be cast. A
            ' snapshot without a "record" key throws here and is reported through the catch at the
            ' end.
            Dim snapshot = serializer.Deserialize(Of Dictionary(Of String, Object))(sSnapshotJSON)
            Dim record = ConvertToStringDict(snapshot("record"))
            Dim cascade As Dictionary(Of String, Object) = Nothing
            ' cascade stays Nothing when the key is absent. RestoreCascadeList,
            ' RestoreFloorChildren and the desk branch all check for Nothing.
            If snapshot.ContainsKey("cascade") Then
                cascade = CType(snapshot("cascade"), Dictionary(Of String, Object))
            End If

            ' Restore based on entity type
            Select Case LCase(sEntityType)

                Case "employee"
                    ' The main row goes first. If it can neither be inserted nor found, the method
                    ' returns at once, so dependants are never restored without their parent.
                    If Not RestoreMainRecord(cn, "_Employees", record, sError, "id") Then Return sError
                    ' Each branch passes its own id column, which RestoreCascadeList uses to test
                    ' whether a dependent row still exists before inserting it.
                    RestoreCascadeList(cn, "_Bookings", cascade, "bookings", sError, "booking_id")
                    RestoreCascadeList(cn, "_Moves", cascade, "moves", sError, "move_id")

                Case "desk"
                    If Not RestoreMainRecord(cn, "_Desks", record, sError, "desk_id") Then Return sError
                    RestoreCascadeList(cn, "_Bookings", cascade, "bookings", sError, "booking_id")
                    ' Re-assign employees to the desk
                    If cascade IsNot Nothing AndAlso cascade.ContainsKey("assigned_employees") Then
                        ' The cast expects the deserializer to hand back the JSON array as an
                        ' ArrayList, matching the casts in RestoreCascadeList and
                        ' RestoreFloorChildren.
                        Dim empList As ArrayList = cascade("assigned_employees")
                        For Each item In empList
                            Dim empDict = ConvertToStringDict(item)
                            Dim sEmpId As String = GetDictValue(empDict, "id")
                            Dim sDeskId As String = GetDictValue(empDict, "desk_id")
                            ' Each employee is pointed back at the desk_id saved in the snapshot,
                            ' which is the restored desk's id. An employee whose row is gone makes
                            ' the update affect no rows.
                            If sEmpId <> "" AndAlso sDeskId <> "" Then
                                Try
                                    Dim cmdUpd = cn.CreateCommand()
                                    cmdUpd.CommandText = "UPDATE [_Employees] SET [desk_id] = @deskid WHERE [id] = @empid"
                                    cmdUpd.Parameters.AddWithValue("@deskid", sDeskId)
                                    cmdUpd.Parameters.AddWithValue("@empid", sEmpId)
                                    cmdUpd.ExecuteNonQuery()
                                    cmdUpd.Dispose()
                                Catch ex As Exception
                                    ' Continue if desk was already deleted
                                End Try
                            End If
                        Next
                    End If

                Case "asset"
                    If Not RestoreMainRecord(cn, "_Assets", record, sError, "asset_id") Then Return sError

                Case "floor"
                    If Not RestoreMainRecord(cn, "_Floors", record, sError, "floor_id") Then Return sError
                    ' Restore children
                    RestoreFloorChildren(cn, cascade, "employees_on_floor", "_Employees", "id")
                    RestoreFloorChildren(cn, cascade, "desks_on_floor", "_Desks", "desk_id")
                    RestoreFloorChildren(cn, cascade, "assets_on_floor", "_Assets", "asset_id")
                    ' Restore contents tree
                    Dim sKey As String
                    ' Example: floor_id 12 with floorurl "map" in any case gives map_12; any other
                    ' floorurl gives floor_12. This key names the node restored in the contents
                    ' tree.
                    If LCase(GetDictValue(record, "floorurl") & "") = "map" Then
                        sKey = "map_" & GetDictValue(record, "floor_id")
                    Else
                        sKey = "floor_" & GetDictValue(record, "floor_id")
                    End If
                    RestoreContentsNode(cn, sKey)

                Case "booking"
                    ' Check for overlapping bookings before restoring
                    Dim sConflict As String = CheckRestoredBookingConflict(cn, record)
                    If sConflict <> "" Then
                        ' Returning here keeps the bin row and the .recycled files, so the booking
                        ' can be restored later once the clash is gone.
                        Return "Cannot restore booking — " & sConflict
                    End If
                    If Not RestoreMainRecord(cn, "_Bookings", record, sError, "booking_id") Then Return sError

                Case "move"
                    If Not RestoreMainRecord(cn, "_Moves", record, sError, "move_id") Then Return sError

                Case "request"
                    If Not RestoreMainRecord(cn, "_ServiceRequests", record, sError, "request_id") Then Return sError

                Case "securitygroup"
                    If Not RestoreMainRecord(cn, "_SecurityGroups", record, sError, "SecurityGroup_id") Then Return sError

                Case "report"
                    If Not RestoreMainRecord(cn, "_Reports", record, sError, "id") Then Return sError
                    Dim sKey As String
                    ' Example: report id 5 with type "List" gives list_5; any other type gives
                    ' report_5.
                    If LCase(GetDictValue(record, "type") & "") = "list" Then
                        sKey = "list_" & GetDictValue(record, "id")
                    Else
                        sKey = "report_" & GetDictValue(record, "id")
                    End If
                    RestoreContentsNode(cn, sKey)

                Case "layer"
                    If Not RestoreMainRecord(cn, "_Layers", record, sError, "layer_id") Then Return sError

            End Select

            ' Remove .recycled extension from image files
            If sImageFiles <> "" Then
                ' Files are renamed back even when some dependant inserts failed.
                For Each sFilePath In sImageFiles.Split(",")
                    ' Only files still on disk are moved back; a file deleted in the meantime is
                    ' skipped.
                    If sFilePath <> "" AndAlso IO.File.Exists(sFilePath) Then
                        Try
                            ' Removing the suffix restores the path used before the rename.
                            ' Example: images\7.jpg.recycled becomes images\7.jpg.
                            Dim sOriginal As String = sFilePath.Replace(".recycled", "")
                            IO.File.Move(sFilePath, sOriginal)
                        Catch ex As Exception
                            ' Continue if file rename fails
                        End Try
                    End If
                Next
            End If

            ' Remove recycle bin record
            Dim cmdDel = cn.CreateCommand()
            ' This row is removed even when sError already holds a partial-restore message from
            ' the inserts. Only an exception before this point, or a main record that could not be
            ' inserted, leaves the item in the bin.
            cmdDel.CommandText = "DELETE FROM [_RecycleBin] WHERE [recycle_id] = @id"
            cmdDel.Parameters.AddWithValue("@id", sRecycleId)
            cmdDel.ExecuteNonQuery()
            cmdDel.Dispose()

            ' Record action
            RecordAction(sProjectName, cn, "Restore from Recycle Bin", "Restored " & sEntityType & ": '" & sEntityName & "'", request, session)

        Catch ex As Exception
            ' This message replaces any partial-restore text. The bin row remains only if the
            ' exception came before the delete ran.
            sError = "Error restoring item: " & ex.Message
        End Try

        Return sError
    End Function

    ''' <summary>Restores child records (employees, desks, assets) for a floor from cascade data.</summary>
    Private Sub RestoreFloorChildren(cn As Object, cascade As Dictionary(Of String, Object), sCascadeKey As String, sTable As String, sIdColumn As String)
        ' A missing cascade or key means there are no children to move back.
        If cascade Is Nothing OrElse Not cascade.ContainsKey(sCascadeKey) Then Exit Sub
        Dim list As ArrayList = cascade(sCascadeKey)
        For Each item In list
            Dim rec = ConvertToStringDict(item)
            Dim id As String = GetDictValue(rec, sIdColumn)
            If id = "" Then Continue For
            ' Update the record to move it back to this floor
            Try
                Dim cmd = cn.CreateCommand()
                ' Every position value is passed as a string from GetDictValue, so a column that
                ' was null in the snapshot is written as an empty string.
                cmd.CommandText = "UPDATE [" & sTable & "] SET [floor_id] = @floorid, [top] = @top, [left] = @left, [width] = @width, [height] = @height WHERE [" & sIdColumn & "] = @id"
                cmd.Parameters.AddWithValue("@floorid", GetDictValue(rec, "floor_id"))
                cmd.Parameters.AddWithValue("@top", GetDictValue(rec, "top"))
                cmd.Parameters.AddWithValue("@left", GetDictValue(rec, "left"))
                cmd.Parameters.AddWithValue("@width", GetDictValue(rec, "width"))
                cmd.Parameters.AddWithValue("@height", GetDictValue(rec, "height"))
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch ex As Exception
                ' Continue if record was deleted or doesn't exist
            End Try
        Next
    End Sub

    ''' <summary>Restores a list of items from cascade data, skipping items that already exist.</summary>
    Private Sub RestoreCascadeList(cn As Object, sTable As String, cascade As Dictionary(Of String, Object), sCascadeKey As String, ByRef sErr As String, sIdColumn As String)
        If cascade Is Nothing OrElse Not cascade.ContainsKey(sCascadeKey) Then Exit Sub
        Dim list As ArrayList = cascade(sCascadeKey)
        For Each item In list
            Dim rec = ConvertToStringDict(item)
            Dim sId As String = GetDictValue(rec, sIdColumn)
            ' Skip if record already exists
            If sId <> "" AndAlso RecordExists(cn, sTable, sIdColumn, sId) Then
                ' For bookings that already exist (partial restore), re-link by updating employee_id if NULL
                If LCase(sTable) = "_bookings" Then
                    ' The comparison with "_bookings" is lowercase, so only the bookings table
                    ' triggers re-linking, whatever casing the caller used.
                    RelinkExistingBooking(cn, rec)
                End If
                Continue For
            End If
            ' No id column is passed, so InsertRecordFromSnapshot does not repeat the existence
            ' check. A failed insert sets the shared error text only if it is still empty.
            InsertRecordFromSnapshot(cn, sTable, rec, sErr)
        Next
    End Sub

    ''' <summary>Re-links a partially-deleted booking by updating employee_id if it became NULL.</summary>
    Private Sub RelinkExistingBooking(cn As Object, item As Dictionary(Of String, Object))
        Try
            Dim sBookingId As String = GetDictValue(item, "booking_id")
            Dim sEmployeeId As String = GetDictValue(item, "employee_id")
            ' Both ids are required. The WHERE clause changes only a booking whose employee_id is
            ' NULL or empty, so a booking now owned by someone else is left alone.
            If sBookingId = "" OrElse sEmployeeId = "" Then Exit Sub
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "UPDATE [_Bookings] SET [employee_id] = @empid WHERE [booking_id] = @bid AND ([employee_id] IS NULL OR [employee_id] = '')"
            cmd.Parameters.AddWithValue("@empid", sEmployeeId)
            cmd.Parameters.AddWithValue("@bid", sBookingId)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            ' Continue if record was deleted or doesn't exist
        End Try
    End Sub

    ''' <summary>Checks whether a record with the given ID exists.</summary>
    ''' <summary>Inserts the item's own record; False when that failed and the record is not in the table.</summary>
    Private Function RestoreMainRecord(cn As Object, sTable As String, record As Dictionary(Of String, Object), ByRef sError As String, sIdColumn As String) As Boolean
        ' Because the id column is given, a row that already exists is skipped and reported
        ' through sError rather than inserted again.
        InsertRecordFromSnapshot(cn, sTable, record, sError, sIdColumn)
        ' Example: the row already exists, so sError holds the "already exist" text, yet
        ' RecordExists returns True and the restore continues. An insert that threw and left no
        ' row returns False.
        Return sError = "" OrElse RecordExists(cn, sTable, sIdColumn, GetDictValue(record, sIdColumn))
    End Function

    Public Function RecordExists(cn As Object, sTable As String, sIdColumn As String, sId As String) As Boolean
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = "SELECT COUNT(*) FROM [" & sTable & "] WHERE [" & sIdColumn & "] = @id"
        cmd.Parameters.AddWithValue("@id", sId)
        ' Convert.ToInt32 accepts the count whether the provider returns it as Int32 or Int64.
        Dim count As Integer = Convert.ToInt32(cmd.ExecuteScalar())
        cmd.Dispose()
        Return count > 0
    End Function

    ''' <summary>Converts an object (from JSON deserialization) to a Dictionary(Of String, Object) if possible.</summary>
    Private Function ConvertToStringDict(obj As Object) As Dictionary(Of String, Object)
        ' Nothing and any non-dictionary value both give an empty dictionary, so callers can look
        ' up keys without null checks.
        If obj Is Nothing Then Return New Dictionary(Of String, Object)()
        If TypeOf obj Is Dictionary(Of String, Object) Then
            Dim dict = CType(obj, Dictionary(Of String, Object))
            ' The serializer hands dates back as UTC, so they are returned to server local time.
            For Each k In New List(Of String)(dict.Keys)
                If TypeOf dict(k) Is DateTime Then dict(k) = CDate(dict(k)).ToLocalTime()
            Next
            Return dict
        End If
        Return New Dictionary(Of String, Object)()
    End Function

    ''' <summary>Checks whether a restored booking overlaps an existing booking.</summary>
    ''' <returns>Empty string if no conflict, or a description of the conflict.</returns>
    Public Function CheckRestoredBookingConflict(cn As Object, record As Dictionary(Of String, Object)) As String
        Try
            Dim sBookingId As String = GetDictValue(record, "booking_id")
            Dim sBookingType As String = LCase(GetDictValue(record, "bookingtype"))

            ' Build field name/value lists from the restored record fields
            Dim lstFieldname As New List(Of String)()
            Dim lstFieldvalue As New List(Of String)()
            ' The two lists are parallel: the name at position n belongs to the value at position
            ' n, in the record's key order.
            For Each kvp In record
                lstFieldname.Add(kvp.Key)
                ' Nothing becomes an empty string, and other values use ToString, so dates appear
                ' in server-culture text after ConvertToStringDict's local-time shift.
                lstFieldvalue.Add(If(kvp.Value IsNot Nothing, kvp.Value.ToString() & "", ""))
            Next

            ' Serializing and then parsing again yields a Newtonsoft object with fieldname and
            ' fieldvalue arrays, the shape both conflict checks receive.
            Dim oData As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Newtonsoft.Json.JsonConvert.SerializeObject(New Dictionary(Of String, Object)() From {
                {"fieldname", lstFieldname},
                {"fieldvalue", lstFieldvalue}
            }))

            ' Only bookingtype "recurrence", in any case, goes to the recurrence check; every
            ' other type uses the single-booking check.
            If sBookingType = "recurrence" Then
                Return CheckForRecurConflict(cn, sBookingId, oData)
            Else
                Return CheckForBookingConflict(cn, sBookingId, oData)
            End If
        Catch ex As Exception
            ' Any failure inside the check counts as no conflict, so the restore goes ahead.
            Return ""
        End Try
    End Function

    ''' <summary>Inserts a record from a snapshot dictionary. Skips fields that don't exist and handles errors gracefully.</summary>
    Public Sub InsertRecordFromSnapshot(cn As Object, sTable As String, record As Dictionary(Of String, Object), ByRef sErr As String, Optional sIdColumn As String = "")
        ' A Nothing or empty record is skipped without setting sErr.
        If record Is Nothing OrElse record.Count = 0 Then Exit Sub
        ' Skip if record already exists (when an ID column is provided)
        If sIdColumn <> "" Then
            Dim sId As String = GetDictValue(record, sIdColumn)
            ' Example: restoring desk_id 7 while desk 7 still exists skips the insert and records
            ' the "already exist" text, unless an earlier message is already set.
            If sId <> "" AndAlso RecordExists(cn, sTable, sIdColumn, sId) Then
                If sErr = "" Then sErr = "Some records were not restored because they already exist."
                Exit Sub
            End If
        End If
        Try
            Dim lstCols As New List(Of String)()
            Dim lstPlaceholders As New List(Of String)()
            Dim i As Integer = 0
            Dim cmd = cn.CreateCommand()
            ' Each key becomes a bracketed column and a placeholder @p0, @p1 and so on, in the
            ' same order. Example: {booking_id=5, notes=Nothing} builds INSERT INTO [_Bookings]
            ' ([booking_id], [notes]) VALUES (@p0, @p1), with @p1 set to DBNull.
            For Each kvp In record
                lstCols.Add("[" & kvp.Key & "]")
                Dim sParam As String = "@p" & i
                lstPlaceholders.Add(sParam)
                Dim val As Object = kvp.Value
                If val Is Nothing Then val = DBNull.Value
                cmd.Parameters.AddWithValue(sParam, val)
                i += 1
            Next
            cmd.CommandText = "INSERT INTO [" & sTable & "] (" & String.Join(", ", lstCols) & ") VALUES (" & String.Join(", ", lstPlaceholders) & ")"
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            ' Across one restore, only the first message is kept, because every setter checks for
            ' an empty sErr first.
            If sErr = "" Then sErr = "Some records could not be restored (may already exist)."
        End Try
    End Sub

    ''' <summary>Permanently removes recycle bin entries and deletes all associated .recycled files.</summary>
    Public Sub PurgeFromRecycleBin(sRootPath As String, sProjectName As String, sRecycleId As String, cn As Object)
        Try
            ' Get image files list before deleting the record
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT [image_files] FROM [_RecycleBin] WHERE [recycle_id] = @id"
            cmd.Parameters.AddWithValue("@id", sRecycleId)
            ' The list is read before the delete because it is lost with the row. An unknown id
            ' gives an empty string, so no files are deleted.
            Dim imageFiles As String = "" & cmd.ExecuteScalar()
            cmd.Dispose()

            ' Delete the recycle bin record
            Dim cmd2 = cn.CreateCommand()
            ' Files are removed only after this delete succeeds; an exception here leaves both the
            ' row and the files in place.
            cmd2.CommandText = "DELETE FROM [_RecycleBin] WHERE [recycle_id] = @id"
            cmd2.Parameters.AddWithValue("@id", sRecycleId)
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()

            ' Delete .recycled files
            DeleteRecycledFiles(imageFiles)

        Catch ex As Exception
            ' Continue if action fails
        End Try
    End Sub

    ''' <summary>Permanently removes ALL recycle bin entries and deletes all associated .recycled files.</summary>
    Public Sub PurgeAllFromRecycleBin(sRootPath As String, sProjectName As String, cn As Object)
        Try
            ' Collect all image file paths
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT [image_files] FROM [_RecycleBin]"
            ' Every row's list is gathered first, because the rows are all deleted before any file
            ' is touched.
            Dim reader = cmd.ExecuteReader()
            Dim lstFiles As New List(Of String)()
            Do While reader.Read()
                Dim sFiles As String = "" & reader("image_files")
                If sFiles <> "" Then lstFiles.Add(sFiles)
            Loop
            ' The reader is closed before the delete runs on the same connection.
            reader.Close()
            cmd.Dispose()

            ' Delete all recycle bin records
            Dim cmd2 = cn.CreateCommand()
            cmd2.CommandText = "DELETE FROM [_RecycleBin]"
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()

            ' Delete .recycled files
            For Each sFiles In lstFiles
                DeleteRecycledFiles(sFiles)
            Next
        Catch ex As Exception
            ' Continue if action fails
        End Try
    End Sub

    ''' <summary>Deletes a comma-separated list of .recycled files.</summary>
    Private Sub DeleteRecycledFiles(sImageFiles As String)
        ' Nothing or an empty string means there is nothing to delete.
        If String.IsNullOrEmpty(sImageFiles) Then Exit Sub
        For Each sFilePath In sImageFiles.Split(",")
            ' Empty entries from stray commas and files that are already gone are skipped.
            If sFilePath <> "" AndAlso IO.File.Exists(sFilePath) Then
                Try
                    IO.File.Delete(sFilePath)
                Catch ex As Exception
                    ' Continue if file deletion fails
                End Try
            End If
        Next
    End Sub

    ''' <summary>Re-adds a contents tree node if it was removed when the item was deleted.</summary>
    Private Sub RestoreContentsNode(cn As Object, sKey As String)
        Try
            ' The tree is read through _Contents.GetContentsJSON and written back to the _Contents
            ' row named contents. An empty result leaves the tree alone.
            Dim sJSON = _Contents.GetContentsJSON(cn)
            If String.IsNullOrEmpty(sJSON) Then Exit Sub

            ' Check if the key already exists
            If sJSON.IndexOf("""key"":""" & sKey & """") > -1 Then Exit Sub

            ' Deserialize and add node back at the top level
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            Dim oJSON = serializer.Deserialize(Of Dictionary(Of String, Object))(sJSON)
            Dim children As ArrayList
            ' A document without a top-level children array is left unchanged.
            If Not oJSON.ContainsKey("children") Then Exit Sub
            children = oJSON("children")

            ' Create restored node with appropriate icon based on key prefix
            Dim oRestoredNode As New Dictionary(Of String, Object)()
            ' The title is the key itself, since no display name is available at this point.
            oRestoredNode("title") = sKey
            oRestoredNode("key") = sKey
            If sKey.StartsWith("floor_") Then
                oRestoredNode("icon") = "../_engine/images/pageicon_floor.png"
            ElseIf sKey.StartsWith("map_") Then
                oRestoredNode("icon") = "../_engine/images/pageicon_map.png"
            ElseIf sKey.StartsWith("report_") Then
                oRestoredNode("icon") = "../_engine/images/pageicon_report.png"
            ElseIf sKey.StartsWith("list_") Then
                oRestoredNode("icon") = "../_engine/images/pageicon_list.png"
            End If
            ' The node goes first in the top-level list, not back under its former parent.
            children.Insert(0, oRestoredNode)

            ' Update contents table
            Dim sNewJSON As String = serializer.Serialize(oJSON)
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "UPDATE [_Contents] SET [value] = @json WHERE [name] = 'contents'"
            cmd.Parameters.AddWithValue("@json", sNewJSON)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            ' Continue if contents update fails
        End Try
    End Sub

    ''' <summary>Purges recycle bin entries older than the specified number of days.</summary>
    Public Sub PurgeExpiredItems(sRootPath As String, sProjectName As String, cn As Object, Optional iDays As Integer = 30)
        Try
            ' Example: with the default of 30, the cutoff is 30 days before the current UTC time.
            ' With 0, every entry recorded before this moment is selected.
            Dim sCutoff As String = DateTime.UtcNow.AddDays(-iDays).ToString("yyyy-MM-dd HH:mm:ss")

            ' Get image files for expired items
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT [image_files] FROM [_RecycleBin] WHERE [deleted_date] < @cutoff"
            cmd.Parameters.AddWithValue("@cutoff", sCutoff)
            Dim reader = cmd.ExecuteReader()
            Dim lstFiles As New List(Of String)()
            Do While reader.Read()
                Dim sFiles As String = "" & reader("image_files")
                If sFiles <> "" Then lstFiles.Add(sFiles)
            Loop
            reader.Close()
            cmd.Dispose()

            ' Delete expired recycle bin records
            Dim cmd2 = cn.CreateCommand()
            ' The delete uses the same cutoff string as the select, so the rows removed are the
            ' ones whose file lists were just gathered.
            cmd2.CommandText = "DELETE FROM [_RecycleBin] WHERE [deleted_date] < @cutoff"
            cmd2.Parameters.AddWithValue("@cutoff", sCutoff)
            cmd2.ExecuteNonQuery()
            cmd2.Dispose()

            ' Delete .recycled files
            For Each sFiles In lstFiles
                DeleteRecycledFiles(sFiles)
            Next
        Catch ex As Exception
            ' Continue if purge fails
        End Try
    End Sub

    ''' <summary>Returns a list of recycle bin entries (without the snapshot JSON to keep it lightweight).</summary>
    Public Function GetRecycleBinItems(cn As Object, Optional iLimit As Integer = 0) As List(Of Dictionary(Of String, Object))
        Dim list As New List(Of Dictionary(Of String, Object))()
        Try
            ' snapshot_json and image_files are left out, and rows come back newest first.
            Dim sCols As String = "recycle_id, entity_type, entity_id, entity_name, deleted_by, deleted_date"
            Dim sSql As String
            ' SQL Server uses TOP, other databases use LIMIT
            If iLimit > 0 AndAlso TypeOf cn Is System.Data.SqlClient.SqlConnection Then
                ' iLimit is an Integer, so the text concatenated into the SQL can only be digits.
                sSql = "SELECT TOP (" & iLimit & ") " & sCols & " FROM [_RecycleBin] ORDER BY deleted_date DESC"
            Else
                sSql = "SELECT " & sCols & " FROM [_RecycleBin] ORDER BY deleted_date DESC"
                If iLimit > 0 Then sSql &= " LIMIT " & iLimit
            End If
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sSql
            Dim reader = cmd.ExecuteReader()
            Do While reader.Read()
                list.Add(ReaderToDict(reader))
            Loop
            reader.Close()
            cmd.Dispose()
        Catch ex As Exception
            ' Return whatever was collected so far
        End Try
        Return list
    End Function

    ''' <summary>Returns the total count of items in the recycle bin.</summary>
    Public Function GetRecycleBinCount(cn As Object) As Integer
        Try
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM [_RecycleBin]"
            Dim result = cmd.ExecuteScalar()
            cmd.Dispose()
            ' Any query error returns 0, so an empty bin and a failed count look the same to the
            ' caller.
            Return CInt(result)
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Module
