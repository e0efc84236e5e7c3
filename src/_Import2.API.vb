Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Module _Import2

    ''' <summary>
    ''' Adds the posted records to the table: "jsonrecords" (form or query, as the import code builds
    ''' them) or a CSV file posted as multipart form data, whose header row names the columns. The
    ''' reply has the shape of API_Sync: [{result},{importtomap},{adimgupdates},{changes}] or
    ''' [{"error": ...}].
    ''' </summary>
    Public Function API_Import(sProjectName As String, sTable As String, sIDField As String, sLabel As String, request As HttpRequest) As Object
        ' GetLockMsg returns a non-empty message when the project cannot be imported into right
        ' now. That message skips the whole import and comes back as the error reply.
        Dim sRoot As String = GetRoot_FromProject(request)
        Dim sMessage As String = GetLockMsg(sRoot, sProjectName)
        Dim sPostData As String = ""
        Dim changes As New List(Of Dictionary(Of String, String))
        Dim bImportToMap As Boolean = False
        Dim bSupervisors As Boolean = False

        If request.Form("jsonrecords") <> "" Then sPostData = request.Form("jsonrecords")
        ' This is checked after the form value, so a query-string value wins when both are posted.
        If request.QueryString("jsonrecords") <> "" Then sPostData = request.QueryString("jsonrecords")

        If sMessage = "" Then
            Try
                ' A posted file is used only when no jsonrecords value was sent, and only the
                ' first file is read. Its rows arrive with ids already filled in.
                If sPostData = "" AndAlso request.Files.Count > 0 Then sPostData = GetImportJson_FromPostedCSV(request.Files(0).InputStream, sIDField)

                ' Deserialized without a type, so records is late-bound and each element exposes
                ' Properties.
                Dim records As Object = JsonConvert.DeserializeObject(sPostData)
                ' Throwing here routes the message through the catch below, so an empty import
                ' changes nothing and replies with an error.
                If records Is Nothing OrElse records.Count = 0 Then Throw New Exception("Error: The import holds no records — nothing was changed.")

                ' The presence of this file selects SQL Server and bulk copy. Without it, the
                ' SQLite path is used.
                Dim isMapped As Boolean = File.Exists(sRoot & sProjectName & "\data\sqlserver.txt")
                Dim db As Object = Nothing
                opendb(db, sRoot, sProjectName)
                Dim table As New DataTable()
                Try
                    If isMapped Then
                        ' WHERE 1 = 0 returns no rows but fills the DataTable with the table's
                        ' columns and types, so new rows are built against the real schema.
                        Dim da As New SqlDataAdapter(New SqlCommand("SELECT * FROM [" & sTable & "] WHERE 1 = 0", db))
                        da.Fill(table)
                    Else
                        Dim da As New SQLite.SQLiteDataAdapter()
                        da.SelectCommand = db.CreateCommand
                        da.SelectCommand.CommandText = "SELECT * FROM [" & sTable & "] WHERE 1 = 0"
                        da.Fill(table)
                    End If

                    ' Records without an id get this import's unique ID and a counter, as the
                    ' import code makes them.
                    Dim sID As String = GetUniqueID()
                    Dim count As Integer = 0
                    For Each rec In records
                        count += 1
                        Dim dr As DataRow = table.NewRow()
                        For Each [property] In rec.Properties
                            Dim sName As String = [property].Name
                            ' Record properties that name no table column are dropped without
                            ' notice. The "image file" property is never stored.
                            If sName = "image file" OrElse Not table.Columns.Contains(sName) Then Continue For
                            Dim sValue As String = "" & [property].Value.ToString()
                            ' An empty value in a non-string column becomes DBNull. Assigning ""
                            ' to a typed column such as a number or date would fail the
                            ' conversion.
                            If sValue = "" AndAlso table.Columns(sName).DataType IsNot GetType(String) Then
                                dr(sName) = DBNull.Value
                            Else
                                dr(sName) = sValue
                            End If
                            ' The flags depend only on the column being present in a record, even
                            ' when its value is empty.
                            If LCase(sName) = "floor_id" Then bImportToMap = True
                            If LCase(sName) = "sys_supervisor_key" Then bSupervisors = True
                        Next
                        ' A record without an id gets the import's unique ID plus its position.
                        ' For example, with an ID of "Q9", the third record becomes "Q93".
                        If "" & dr(sIDField).ToString() = "" Then dr(sIDField) = sID & count
                        table.Rows.Add(dr)

                        Dim change As New Dictionary(Of String, String) From {{"action", "Added"}, {"key", ""}, {"details", ""}}
                        ' username is tried before key, and the first non-empty value found is
                        ' kept.
                        For Each sKeyCol In {"username", "key"}
                            If table.Columns.Contains(sKeyCol) AndAlso change("key") = "" Then change("key") = "" & dr(sKeyCol).ToString()
                        Next
                        If table.Columns.Contains("firstname") AndAlso table.Columns.Contains("lastname") Then
                            change("details") = ("" & dr("firstname").ToString() & " " & dr("lastname").ToString()).Trim()
                        ElseIf table.Columns.Contains("deskname") Then
                            change("details") = "" & dr("deskname").ToString()
                        ElseIf table.Columns.Contains("name") Then
                            change("details") = "" & dr("name").ToString()
                        End If
                        ' When neither key column gave a value, the change is keyed by the row id.
                        If change("key") = "" Then change("key") = "" & dr(sIDField).ToString()
                        changes.Add(change)
                    Next

                    If isMapped Then
                        Dim cmdBulkCopy As New SqlBulkCopy(CType(db, SqlConnection))
                        cmdBulkCopy.DestinationTableName = sTable
                        cmdBulkCopy.BulkCopyTimeout = 300
                        ' Columns are mapped by name, because SqlBulkCopy otherwise pairs columns
                        ' by position. The 300 is a timeout in seconds.
                        For Each column As DataColumn In table.Columns
                            cmdBulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                        Next
                        cmdBulkCopy.WriteToServer(table)
                    Else
                        BulkInsertToSQLite(db, sTable, table)
                    End If

                    ' A logging failure is ignored so it cannot turn a finished import into an
                    ' error reply.
                    Try
                        RecordAction(sProjectName, db, "Import CSV", "Import Complete (" & sLabel & "). " & changes.Count & " added.", request, Nothing)
                    Catch
                    End Try
                Finally
                    ' The connection is closed whether the import succeeded or threw.
                    db.Close()
                End Try

            Catch ex As Exception
                sMessage = ex.Message
            End Try
        End If

        ' JsonConvert.ToString quotes and escapes the message, so quotes or backslashes in it
        ' still give valid JSON.
        If sMessage <> "" Then Return JsonConvert.DeserializeObject("[{""error"":" & JsonConvert.ToString(sMessage) & "}]")

        Dim sResult As String = "Import Complete. " & changes.Count & " added."
        ' Supervisor resolution runs only for the _employees table, and only when some record
        ' carried sys_supervisor_key.
        If LCase(sTable) = "_employees" AndAlso bSupervisors Then sResult &= ResolveSupervisorsForProject(sRoot, sProjectName)

        Return New List(Of Object) From {
            New Dictionary(Of String, Object) From {{"result", sResult}},
            New Dictionary(Of String, Object) From {{"importtomap", LCase(sTable) = "_employees" AndAlso bImportToMap}},
            JsonConvert.DeserializeObject("{""adimgupdates"":[]}"),
            New Dictionary(Of String, Object) From {{"changes", changes}}}
    End Function

    ''' <summary>
    ''' Records from a posted CSV file: the header row gives the (lower-cased) field names; "|" is
    ''' replaced as in GetImportJson_FromCSV and each row gets the ID sID &amp; row number.
    ''' </summary>
    Private Function GetImportJson_FromPostedCSV(stream As Stream, sIDField As String) As String
        Dim records As New List(Of Dictionary(Of String, String))
        Dim sID As String = GetUniqueID()
        Dim count As Integer = 0
        Using MyReader As New FileIO.TextFieldParser(stream)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(",")
            ' The header row's names are lower-cased, so they match the lower-case column names
            ' that the import expects.
            Dim colnames As List(Of String) = MyReader.ReadFields().Select(Function(s) s.ToLower).ToList()
            Do While Not MyReader.EndOfData
                Try
                    ' The counter is raised before the row is read, so a malformed row still uses
                    ' up a number. If row 2 is malformed, the ids run ID1, ID3.
                    count += 1
                    Dim line_fields As String() = MyReader.ReadFields()
                    Dim rec As New Dictionary(Of String, String)
                    For x As Integer = 0 To colnames.Count - 1
                        ' Short rows are padded with "", and fields beyond the header count are
                        ' ignored. A pipe becomes "?" because sync rows join values with "|".
                        rec(colnames(x)) = If(x < line_fields.Length, Replace(line_fields(x), "|", "?"), "")
                    Next
                    ' This overwrites any header column of the same name, so a CSV cannot supply
                    ' its own id.
                    rec(sIDField) = sID & count
                    records.Add(rec)
                Catch ex As FileIO.MalformedLineException
                    'Ignore malformed lines, as the CSV import does
                End Try
            Loop
        End Using
        Return JsonConvert.SerializeObject(records)
    End Function

    ''' <summary>
    ''' For API_Sync: curKeys = the lower-cased lookup values of the table's rows that have one;
    ''' srcKeys(i) = the lower-cased lookup value of record i; srcRows(i) = record i's values in
    ''' the order of fieldNames joined by "|" (the id field is last).
    ''' </summary>
    Sub GetSyncKeysLists(db As Object, records As Object, curKeys As List(Of String), srcKeys As List(Of String), srcRows As List(Of String), fieldNames As List(Of String), sTable As String, sLookUpCol As String)
        Dim cmd As Object = db.CreateCommand
        ' Only rows with a non-null, non-empty lookup value are collected. "]" in the table name
        ' is doubled so the bracketed name stays intact.
        cmd.CommandText = "SELECT [" & sLookUpCol & "] FROM [" & Replace(sTable, "]", "]]") & "] WHERE (NOT ([" & sLookUpCol & "] IS NULL)) AND (NOT ([" & sLookUpCol & "] = ''))"
        Dim rd As Object = cmd.ExecuteReader
        Do While rd.Read
            ' Keys are lower-cased here and for the source records, so matching ignores case.
            curKeys.Add(LCase("" & rd(0)))
        Loop
        rd.Close()
        cmd.Dispose()

        For Each rec In records
            ' A missing lookup property gives an empty key, so srcKeys stays index-aligned with
            ' records.
            srcKeys.Add(LCase(If(rec(sLookUpCol) Is Nothing, "", rec(sLookUpCol).ToString())))
            ' For example, with fieldNames a and id and a record {a:"x", id:"7"}, the row is
            ' "x|7". A "|" inside a value would shift every later field.
            srcRows.Add(String.Join("|", fieldNames.Select(Function(f) If(rec(f) Is Nothing, "", rec(f).ToString()))))
        Next
    End Sub

    ''' <summary>
    ''' The name part of the staged AD photo file "import\adphoto_&lt;key&gt;.jpg" for a username
    ''' (which may hold "\" as in DOMAIN\user): the hex SHA-256 of the lower-cased username.
    ''' </summary>
    Function ADStagePhotoKey(sUsername As String) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(LCase(sUsername & "")))
            ' Each byte becomes two lower-case hex digits, giving a 64-character name made only of
            ' characters that are valid in a file name.
            Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
        End Using
    End Function

End Module
