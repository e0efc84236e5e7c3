Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The project Web API ({project}/api/{controller}/{id}) used by the Employee, Desk, Asset and
''' Booking controllers. HelpController describes the contract: the key comes from
''' "Authorization: Bearer", the form or the query ("apikey") and must equal the project's
''' "apikey" property; 60 requests a minute; lists page with limit/offset and filter on columns.
''' </summary>
Public Module _API

    ''' <summary>
    ''' Result of ValidateAPI. It starts valid with status OK and an empty message, and ApiFail
    ''' changes all three fields together, so a caller reads StatusCode and ErrorMessage only after
    ''' finding IsValid False.
    ''' </summary>
    Public Class ApiValidation
        Public IsValid As Boolean = True
        Public StatusCode As HttpStatusCode = HttpStatusCode.OK
        Public ErrorMessage As String = ""
    End Class

    ''' <summary>
    ''' A sliding window of 60 requests in any 60 seconds, applied per project and client by
    ''' WithinRateLimit.
    ''' </summary>
    Private Const RATE_LIMIT_REQUESTS As Integer = 60
    Private Const RATE_LIMIT_SECONDS As Integer = 60
    ''' <summary>
    ''' A list request without a limit gets 1000 rows, and larger limits are cut down, so
    ''' limit=50000 returns at most 10000 rows.
    ''' </summary>
    Private Const DEFAULT_LIMIT As Integer = 1000
    Private Const MAX_LIMIT As Integer = 10000

    ' Request times per project and client, for the rate limit.
    Private ReadOnly RequestLog As New Dictionary(Of String, Queue(Of DateTime))

    ''' <summary>
    ''' Checks the project, the rate limit, the API key, the lock (for changes) and, when an id is
    ''' given, that the record exists in the controller's table.
    ''' </summary>
    Public Function ValidateAPI(id As String, project As String, request As HttpRequest, session As HttpSessionState) As ApiValidation
        Dim result As New ApiValidation
        ' The project folder is sRoot followed directly by the project name, so the name must be a
        ' single folder name. Because OrElse short-circuits, the separator, "..", and template_
        ' checks all run before any path is built from it.
        Dim sRoot As String = GetRoot_FromProject(request)

        ' Appending "" makes Trim work on Nothing. A project counts as existing when either a
        ' SQLite file or a SQL Server connection file is present.
        If Trim(project & "") = "" OrElse project.IndexOfAny({"\"c, "/"c}) > -1 OrElse project.Contains("..") OrElse LCase(project).StartsWith("template_") OrElse
           Not (File.Exists(sRoot & project & "\data\project.db") OrElse File.Exists(sRoot & project & "\data\sqlserver.txt")) Then
            Return ApiFail(result, HttpStatusCode.NotFound, "Project not found")
        End If

        ' The key is the lower-cased project plus the client address, so each client has its own
        ' window per project and the case of the project name does not split it. The check runs
        ' before the key check, so requests with a wrong key also use up the quota.
        If Not WithinRateLimit(LCase(project) & "|" & request.UserHostAddress) Then
            Return ApiFail(result, CType(429, HttpStatusCode), "Too many requests: the limit is " & RATE_LIMIT_REQUESTS & " requests a minute")
        End If

        ' Key sources in order of priority: a Bearer header, then the form field, then the query
        ' string; the first non-empty one wins. Substring(7) skips the seven characters of "Bearer
        ' ", which matches in any case.
        Dim sKey As String = ""
        Dim sAuth As String = "" & request.Headers("Authorization")
        If sAuth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then sKey = Trim(sAuth.Substring(7))
        If sKey = "" Then sKey = "" & request.Form("apikey")
        If sKey = "" Then sKey = "" & request.QueryString("apikey")

        Dim cn As Object = Nothing
        ' opendb fills cn by reference. Because cn is late-bound, the same calls work for both
        ' database kinds, and the Finally block closes the connection on every path.
        opendb(cn, sRoot, project)
        Try
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [value] FROM [_Properties] WHERE [property] = 'apikey'"
            Dim sProjectKey As String = "" & cmd.ExecuteScalar
            cmd.Dispose()

            ' An empty stored key fails every request, even one that sends no key, so the API
            ' stays closed until the project has a key.
            If sProjectKey = "" OrElse sKey <> sProjectKey Then
                ApiFail(result, HttpStatusCode.Unauthorized, "Invalid API key")
            ElseIf UCase(request.HttpMethod) <> "GET" AndAlso GetLockMsg(sRoot, project) <> "" Then
                ApiFail(result, HttpStatusCode.Forbidden, GetLockMsg(sRoot, project))
            ElseIf Trim(id & "") <> "" Then
                Dim sTable As String = GetApiTable(request)
                If sTable <> "" AndAlso Not _RecycleBin.RecordExists(cn, sTable, GetApiIDField(sTable), id) Then
                    ApiFail(result, HttpStatusCode.NotFound, "Record not found: " & id)
                End If
            End If
        Finally
            cn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Replies with the given status and the same [{"error": message}] body as ApiErrorJson,
    ''' negotiated through the controller.
    ''' </summary>
    Public Function API_ErrorResponse(controller As ApiController, status As HttpStatusCode, message As String) As IHttpActionResult
        Return New Results.NegotiatedContentResult(Of Object)(status, ApiErrorJson(message), controller)
    End Function

    ''' <summary>
    ''' A plain API key is not scoped. When the caller's session holds the permissions of a
    ''' signed-in user (or the public user) of the project, the named permission must be granted.
    ''' </summary>
    Public Function CheckApiPermission(project As String, permission As String, session As HttpSessionState) As Boolean
        ' With no session or no stored permissions under project & "_Permissions", the key alone
        ' is enough. Otherwise the public Permissions field with the same name in any case is read
        ' as a Boolean, and an unknown permission name gives False.
        Dim perms As Object = Nothing
        If session IsNot Nothing Then perms = session(project & "_Permissions")
        If perms Is Nothing Then Return True
        Dim field = GetType(Permissions).GetFields().FirstOrDefault(Function(f) LCase(f.Name) = LCase(permission))
        Return field IsNot Nothing AndAlso CBool(field.GetValue(perms))
    End Function

    ''' <summary>
    ''' One record as an array, or a page of the table: {data, total, limit, offset}. Query
    ''' parameters named as columns filter on exact values.
    ''' </summary>
    Public Function API_GetJSON(id As String, sTable As String, project As String, request As HttpRequest) As Object
        ' GetApiIDField throws for any table other than the four known ones, before a connection
        ' is opened.
        Dim sIDField As String = GetApiIDField(sTable)
        Dim cn As Object = Nothing
        opendb(cn, GetRoot_FromProject(request), project)
        Try
            ' A single id returns a list of the matching rows, empty when none match, with no
            ' paging.
            If Trim(id & "") <> "" Then Return ReadApiRecord(cn, sTable, sIDField, id)
            Dim cmd = cn.CreateCommand

            Dim iLimit As Integer = DEFAULT_LIMIT
            Dim iOffset As Integer = 0
            ' A blank or missing value leaves the default in place. A negative or non-numeric
            ' value gives 400, so limit=abc fails while limit= means 1000.
            If Not ReadWholeNumber(request.QueryString("limit"), iLimit) OrElse Not ReadWholeNumber(request.QueryString("offset"), iOffset) Then
                Throw ApiFailure(HttpStatusCode.BadRequest, "limit and offset must be whole numbers")
            End If
            If iLimit > MAX_LIMIT Then iLimit = MAX_LIMIT

            ' Only names that are real columns reach the SQL text; filter values go in as
            ' parameters, and unknown query names are ignored.
            Dim cols As List(Of String) = GetApiColumns(cn, sTable)
            Dim filters As New Dictionary(Of String, String)
            For Each sName As String In request.QueryString.AllKeys
                If sName Is Nothing OrElse {"apikey", "limit", "offset"}.Contains(LCase(sName)) Then Continue For
                Dim sCol As String = cols.FirstOrDefault(Function(c) LCase(c) = LCase(sName))
                If sCol IsNot Nothing Then filters(sCol) = request.QueryString(sName)
            Next
            Dim sWhere As String = ""
            ' Placeholders are numbered in the order of filters.Keys, which matches the order
            ' AddApiParams gives to filters.Values. ?deskname=A gives " WHERE [deskname] = @f0".
            If filters.Count > 0 Then sWhere = " WHERE " & String.Join(" AND ", filters.Keys.Select(Function(c, i) "[" & c & "] = @f" & i))

            ' The total ignores paging, so a client can work out the pages: a total of 2500 with a
            ' limit of 1000 means offsets 0, 1000 and 2000.
            cmd.CommandText = "SELECT COUNT(*) FROM [" & sTable & "]" & sWhere
            AddApiParams(cmd, "@f", filters.Values)
            Dim iTotal As Integer = Convert.ToInt32(cmd.ExecuteScalar)
            cmd.Dispose()

            ' A new command is needed because the count command was disposed, so the filter values
            ' are added again.
            cmd = cn.CreateCommand
            ' SQL Server's OFFSET/FETCH requires an ORDER BY. Ordering by the id field in both
            ' branches keeps pages stable between requests.
            If TypeOf cn Is SQLite.SQLiteConnection Then
                cmd.CommandText = "SELECT * FROM [" & sTable & "]" & sWhere & " ORDER BY [" & sIDField & "] LIMIT @limit OFFSET @offset"
            Else
                cmd.CommandText = "SELECT * FROM [" & sTable & "]" & sWhere & " ORDER BY [" & sIDField & "] OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY"
            End If
            AddApiParams(cmd, "@f", filters.Values)
            cmd.Parameters.AddWithValue("@limit", iLimit)
            cmd.Parameters.AddWithValue("@offset", iOffset)

            ' The reply echoes the limit actually used, so a capped limit shows up here.
            Return New Dictionary(Of String, Object) From {
                {"data", ReadApiRecords(cmd)}, {"total", iTotal}, {"limit", iLimit}, {"offset", iOffset}}
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a record from the posted form fields (any column; the id is made here) and returns it
    ''' as an array. A booking the booking form would refuse returns [{"error": ...}].
    ''' </summary>
    Public Function API_AddRecord(project As String, request As HttpRequest, sTable As String) As Object
        Dim sRoot As String = GetRoot_FromProject(request)
        Dim sIDField As String = GetApiIDField(sTable)
        Dim cn As Object = Nothing
        opendb(cn, sRoot, project)
        Try
            ' The posted id field and apikey are dropped, so the id always comes from GetUniqueID.
            Dim fields As Dictionary(Of String, String) = GetApiPostedFields(request, GetApiColumns(cn, sTable), sIDField)

            ' Employees need at least one name part. Bookings list every missing field together,
            ' so a booking missing endtime and desk_id gives "Missing required field: endtime,
            ' desk_id".
            Dim sMissing As String = ""
            Select Case LCase(sTable)
                Case "_employees"
                    If Trim(GetApiField(fields, "firstname")) = "" AndAlso Trim(GetApiField(fields, "lastname")) = "" Then sMissing = "firstname or lastname"
                Case "_desks"
                    If Trim(GetApiField(fields, "deskname")) = "" Then sMissing = "deskname"
                Case "_assets"
                    If Trim(GetApiField(fields, "name")) = "" Then sMissing = "name"
                Case "_bookings"
                    sMissing = String.Join(", ", {"starttime", "endtime", "desk_id", "employee_id"}.Where(Function(f) Trim(GetApiField(fields, f)) = ""))
            End Select
            If sMissing <> "" Then Throw ApiFailure(HttpStatusCode.BadRequest, "Missing required field: " & sMissing)
            ' Runs after the required check so that the booking check and the insert both see
            ' hashed passwords and normalized times.
            PrepareApiValues(sTable, fields)

            ' The id exists before the booking check, so the check can leave this id out even
            ' though it is not stored yet.
            Dim sNewID As String = GetUniqueID()
            If LCase(sTable) = "_bookings" Then
                Dim sError As String = CheckApiBooking(cn, sNewID, fields)
                ' A refused booking comes back in place of the record, not as an exception, and
                ' nothing is inserted.
                If sError <> "" Then Return ApiErrorJson(sError)
                ' The stored employee name is taken from the employee and replaces any posted
                ' value, but only when the table has that column.
                If GetApiColumns(cn, sTable).Any(Function(c) LCase(c) = "employee_name") Then
                    fields("employee_name") = _Employee.GetEmpNameFromID(GetApiField(fields, "employee_id"), cn)
                End If
            End If

            Dim cmd = cn.CreateCommand
            ' Each posted column is followed by ", " and the id comes last, so no trailing comma
            ' is left. Posting only deskname gives ([deskname], [desk_id]) VALUES (@p0, @id).
            cmd.CommandText = "INSERT INTO [" & sTable & "] (" & String.Join("", fields.Keys.Select(Function(c) "[" & c & "], ")) & "[" & sIDField & "]) VALUES (" &
                              String.Join("", fields.Keys.Select(Function(c, i) "@p" & i & ", ")) & "@id)"
            AddApiParams(cmd, "@p", fields.Values)
            cmd.Parameters.AddWithValue("@id", sNewID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            ' Logged before the read-back. A booking is named by its new id.
            RecordAction(project, cn, "Add " & GetApiLabel(sTable), "Added " & GetApiLabel(sTable) & ": '" & GetApiRecordName(sTable, fields, sNewID) & "' (API)", request, Nothing)
            ' The stored row is read again, so the reply shows what was saved, without the
            ' password column.
            Return ReadApiRecord(cn, sTable, sIDField, sNewID)
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes the posted fields of a record and returns it. Changed times, desk, employee or
    ''' recurrence of a booking are checked like the booking form.
    ''' </summary>
    Public Function API_EditRecord(id As String, project As String, request As HttpRequest, sTable As String) As Object
        Dim sIDField As String = GetApiIDField(sTable)
        Dim cn As Object = Nothing
        opendb(cn, GetRoot_FromProject(request), project)
        Try
            Dim fields As Dictionary(Of String, String) = GetApiPostedFields(request, GetApiColumns(cn, sTable), sIDField)
            ' The id field and apikey are not counted, so a body with only those gives 400.
            If fields.Count = 0 Then Throw ApiFailure(HttpStatusCode.BadRequest, "At least one field is required")
            PrepareApiValues(sTable, fields)

            ' The booking check runs only when a field that affects conflicts changes: the times,
            ' desk, employee, type, or any recurrence column. Editing another column alone skips
            ' it.
            If LCase(sTable) = "_bookings" AndAlso fields.Keys.Any(Function(c) {"starttime", "endtime", "desk_id", "employee_id", "bookingtype"}.Contains(LCase(c)) OrElse LCase(c).StartsWith("recurrence")) Then
                ' The stored booking with the changes applied is checked, leaving itself out.
                Dim merged As New Dictionary(Of String, String)
                ' The stored values become strings, with "" for nulls, and the posted values then
                ' override them.
                For Each kv In _RecycleBin.SnapshotRecord(cn, sTable, sIDField, id)
                    If kv.Key <> sIDField Then merged(kv.Key) = "" & kv.Value
                Next
                For Each kv In fields
                    merged(kv.Key) = kv.Value
                Next
                ' The booking's own id is passed so it does not conflict with itself.
                Dim sError As String = CheckApiBooking(cn, id, merged)
                If sError <> "" Then Return ApiErrorJson(sError)
                ' The name is refreshed only when employee_id was posted.
                If fields.Keys.Any(Function(c) LCase(c) = "employee_id") AndAlso GetApiColumns(cn, sTable).Any(Function(c) LCase(c) = "employee_name") Then
                    fields("employee_name") = _Employee.GetEmpNameFromID(GetApiField(fields, "employee_id"), cn)
                End If
            End If

            Dim cmd = cn.CreateCommand
            ' Posting starttime and endtime for a booking gives SET [starttime] = @p0, [endtime] =
            ' @p1 WHERE [booking_id] = @id.
            cmd.CommandText = "UPDATE [" & sTable & "] SET " & String.Join(", ", fields.Keys.Select(Function(c, i) "[" & c & "] = @p" & i)) & " WHERE [" & sIDField & "] = @id"
            AddApiParams(cmd, "@p", fields.Values)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            Dim record = ReadApiRecord(cn, sTable, sIDField, id)
            ' record(0) needs the read to return a row. The name comes from the updated row, so a
            ' renamed record is logged under its new name.
            RecordAction(project, cn, "Edit " & GetApiLabel(sTable), "Edited " & GetApiLabel(sTable) & ": '" & GetApiRecordName(sTable, record(0), id) & "' (API)", request, Nothing)
            Return record
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record as the pages do: a recycle bin snapshot first (deleted_by "API"), then the
    ''' record and what the pages remove with it. Returns True.
    ''' </summary>
    Public Function API_DeleteRecord(id As String, project As String, request As HttpRequest, sTable As String) As Object
        Dim sRoot As String = GetRoot_FromProject(request)
        Dim sIDField As String = GetApiIDField(sTable)
        Dim cn As Object = Nothing
        opendb(cn, sRoot, project)
        Try
            ' The name is read before anything is removed. Without a snapshot it falls back to the
            ' id.
            Dim sName As String = GetApiRecordName(sTable, _RecycleBin.SnapshotRecord(cn, sTable, sIDField, id), id)
            EnsureRecycleBinTable(cn)
            ' The entity type is the lower-cased label, such as "desk".
            _RecycleBin.MoveToRecycleBin(sRoot, project, LCase(GetApiLabel(sTable)), id, cn, request, Nothing)
            RecordAction(project, cn, "Delete " & GetApiLabel(sTable), "Deleted " & GetApiLabel(sTable) & ": '" & sName & "' (API)", request, Nothing)

            Dim statements As New List(Of String) From {"DELETE FROM [" & sTable & "] WHERE [" & sIDField & "] = @id"}
            Select Case LCase(sTable)
                Case "_employees"
                    ' Past one-off bookings keep the name without the employee (as DeleteEmp).
                    statements.Add("UPDATE [_Bookings] SET [employee_name] = @name, [employee_id] = '' WHERE [employee_id] = @id AND [endtime] < @now AND ([bookingtype] IS NULL OR [bookingtype] = '' OR [bookingtype] <> 'recurrence')")
                    ' Runs after the UPDATE. The past bookings it renamed now have an empty
                    ' employee_id and survive, while every other booking of the employee is
                    ' deleted.
                    statements.Add("DELETE FROM [_Bookings] WHERE [employee_id] = @id")
                    statements.Add("DELETE FROM [_Moves] WHERE [employee_id] = @id")
                Case "_desks"
                    ' When a desk is removed, employees keep their record but lose the desk
                    ' assignment, and the desk's bookings are deleted.
                    statements.Add("UPDATE [_Employees] SET [desk_id] = '' WHERE [desk_id] = @id")
                    statements.Add("DELETE FROM [_Bookings] WHERE [desk_id] = @id")
            End Select
            For Each sSQL In statements
                Dim cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@id", id)
                ' Only the renaming statement uses @name and @now. The UTC time is written in a
                ' text form that sorts like a date.
                If sSQL.Contains("@name") Then
                    cmd.Parameters.AddWithValue("@name", sName)
                    cmd.Parameters.AddWithValue("@now", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next
            Return True
        Finally
            cn.Close()
        End Try
    End Function

#Region "Helpers"

    ''' <summary>
    ''' Changes the same object it is given and returns it, so callers may return the result or
    ''' ignore it.
    ''' </summary>
    Private Function ApiFail(result As ApiValidation, status As HttpStatusCode, sMessage As String) As ApiValidation
        result.IsValid = False
        result.StatusCode = status
        result.ErrorMessage = sMessage
        Return result
    End Function

    Private Function ApiErrorJson(sMessage As String) As Object
        ' JsonConvert.ToString quotes and escapes the message, so quotes inside it keep the JSON
        ' valid. The result is a one-element array.
        Return JsonConvert.DeserializeObject("[{""error"":" & JsonConvert.ToString(sMessage) & "}]")
    End Function

    ''' <summary>Web API turns this exception into a reply with the status and [{"error": ...}].</summary>
    Private Function ApiFailure(status As HttpStatusCode, sMessage As String) As HttpResponseException
        ' The body is the serialized [{"error": ...}] array, sent as UTF-8 JSON.
        Dim response As New HttpResponseMessage(status)
        response.Content = New StringContent(JsonConvert.SerializeObject(ApiErrorJson(sMessage)), Encoding.UTF8, "application/json")
        Return New HttpResponseException(response)
    End Function

    Private Function WithinRateLimit(sClient As String) As Boolean
        ' The dictionary is shared by all request threads, so reads and writes happen under one
        ' lock.
        SyncLock RequestLog
            Dim times As Queue(Of DateTime) = Nothing
            If Not RequestLog.TryGetValue(sClient, times) Then
                times = New Queue(Of DateTime)
                RequestLog(sClient) = times
            End If
            Dim dNow As DateTime = DateTime.UtcNow
            ' Drops times at least 60 seconds old, then refuses when 60 remain. Refused requests
            ' are not recorded. After 60 calls between 10:00:00 and 10:00:30, a call at 10:00:45
            ' is refused, and the first slot frees at 10:01:00.
            Do While times.Count > 0 AndAlso (dNow - times.Peek()).TotalSeconds >= RATE_LIMIT_SECONDS
                times.Dequeue()
            Loop
            If times.Count >= RATE_LIMIT_REQUESTS Then Return False
            times.Enqueue(dNow)
            Return True
        End SyncLock
    End Function

    ''' <summary>The table of the controller named in the path "/{project}/api/{controller}/{id}".</summary>
    Private Function GetApiTable(request As HttpRequest) As String
        ' "/proj/api/desk/5" splits to "", "proj", "api", "desk", "5", and the first "api" in any
        ' case is followed by "desk", which gives "_Desks". A path that ends at "api" gives "".
        Dim parts As List(Of String) = request.Path.Split("/"c).ToList()
        Dim i As Integer = parts.FindIndex(Function(s) LCase(s) = "api")
        If i = -1 OrElse i + 1 >= parts.Count Then Return ""
        Select Case LCase(parts(i + 1))
            Case "employee" : Return "_Employees"
            Case "desk" : Return "_Desks"
            Case "asset" : Return "_Assets"
            Case "booking" : Return "_Bookings"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Each table's key column. Every public method calls this, so other table names never reach
    ''' the SQL text.
    ''' </summary>
    Private Function GetApiIDField(sTable As String) As String
        Select Case LCase(sTable)
            Case "_employees" : Return "id"
            Case "_desks" : Return "desk_id"
            Case "_assets" : Return "asset_id"
            Case "_bookings" : Return "booking_id"
        End Select
        Throw New ArgumentException("Invalid table name")
    End Function

    ''' <summary>Singular name, also the recycle bin entity type when lower-cased.</summary>
    Private Function GetApiLabel(sTable As String) As String
        ' Any table other than the first three is labelled "Booking".
        Select Case LCase(sTable)
            Case "_employees" : Return "Employee"
            Case "_desks" : Return "Desk"
            Case "_assets" : Return "Asset"
        End Select
        Return "Booking"
    End Function

    ''' <summary>
    ''' Converts values to strings, with nulls as "". A missing record is named by its id.
    ''' </summary>
    Private Function GetApiRecordName(sTable As String, record As IDictionary(Of String, Object), sID As String) As String
        If record Is Nothing Then Return sID
        Dim fields As New Dictionary(Of String, String)
        For Each kv In record
            fields(kv.Key) = "" & kv.Value
        Next
        Return GetApiRecordName(sTable, fields, sID)
    End Function

    Private Function GetApiRecordName(sTable As String, fields As Dictionary(Of String, String), sID As String) As String
        Select Case LCase(sTable)
            ' Trim removes the space when one name part is empty.
            Case "_employees" : Return Trim(GetApiField(fields, "firstname") & " " & GetApiField(fields, "lastname"))
            Case "_desks" : Return GetApiField(fields, "deskname")
            Case "_assets" : Return GetApiField(fields, "name")
        End Select
        Return sID
    End Function

    ''' <summary>
    ''' A case-insensitive lookup. A missing field gives "" rather than an error.
    ''' </summary>
    Private Function GetApiField(fields As Dictionary(Of String, String), sName As String) As String
        For Each kv In fields
            If LCase(kv.Key) = LCase(sName) Then Return "" & kv.Value
        Next
        Return ""
    End Function

    Private Function GetApiColumns(cn As Object, sTable As String) As List(Of String)
        Dim cols As New List(Of String)
        Dim cmd = cn.CreateCommand
        ' WHERE 1 = 0 returns no rows, but the reader still exposes the column names.
        cmd.CommandText = "SELECT * FROM [" & sTable & "] WHERE 1 = 0"
        Dim rd = cmd.ExecuteReader
        For i As Integer = 0 To rd.FieldCount - 1
            cols.Add(rd.GetName(i))
        Next
        rd.Close()
        cmd.Dispose()
        Return cols
    End Function

    ''' <summary>Posted form fields named as columns (any case), without the key and the id.</summary>
    Private Function GetApiPostedFields(request As HttpRequest, cols As List(Of String), sIDField As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each sName As String In request.Form.AllKeys
            If sName Is Nothing OrElse LCase(sName) = "apikey" OrElse LCase(sName) = LCase(sIDField) Then Continue For
            ' Values are stored under the column's own spelling. When two posted names match one
            ' column, the later one wins.
            Dim sCol As String = cols.FirstOrDefault(Function(c) LCase(c) = LCase(sName))
            If sCol IsNot Nothing Then fields(sCol) = request.Form(sName)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Numbers parameters from 0 in the order given, matching placeholders built from Keys in the
    ''' same order.
    ''' </summary>
    Private Sub AddApiParams(cmd As Object, sPrefix As String, values As IEnumerable(Of String))
        Dim i As Integer = 0
        For Each sValue In values
            cmd.Parameters.AddWithValue(sPrefix & i, sValue)
            i += 1
        Next
    End Sub

    ''' <summary>Stores passwords hashed, as the employee form does, and booking times sortable.</summary>
    Private Sub PrepareApiValues(sTable As String, fields As Dictionary(Of String, String))
        ' Iterates over a copy of the keys so that values can be replaced during the loop.
        For Each sKey In fields.Keys.ToList()
            If LCase(sTable) = "_employees" AndAlso LCase(sKey) = "password" Then fields(sKey) = _Misc.Crypto.HashPassword(fields(sKey))
            If LCase(sTable) = "_bookings" AndAlso (LCase(sKey) = "starttime" OrElse LCase(sKey) = "endtime") Then fields(sKey) = NormalizeDateTimeString(fields(sKey))
        Next
    End Sub

    ''' <summary>Rows as dictionaries; password hashes are never returned.</summary>
    Private Function ReadApiRecords(cmd As Object) As List(Of Dictionary(Of String, Object))
        ' Disposes the command it is given, so callers must not reuse it. DBNull becomes Nothing
        ' and is returned as JSON null.
        Dim rows As New List(Of Dictionary(Of String, Object))
        Dim rd = cmd.ExecuteReader
        Do While rd.Read
            Dim row As New Dictionary(Of String, Object)
            For i As Integer = 0 To rd.FieldCount - 1
                If LCase(rd.GetName(i)) = "password" Then Continue For
                Dim value As Object = rd.GetValue(i)
                row(rd.GetName(i)) = If(TypeOf value Is DBNull, Nothing, value)
            Next
            rows.Add(row)
        Loop
        rd.Close()
        cmd.Dispose()
        Return rows
    End Function

    Private Function ReadApiRecord(cn As Object, sTable As String, sIDField As String, sID As String) As List(Of Dictionary(Of String, Object))
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM [" & sTable & "] WHERE [" & sIDField & "] = @id"
        cmd.Parameters.AddWithValue("@id", sID)
        Return ReadApiRecords(cmd)
    End Function

    ''' <summary>
    ''' A blank value succeeds and leaves iValue unchanged. Anything else must parse and be at least
    ''' 0, so "-5" fails.
    ''' </summary>
    Private Function ReadWholeNumber(sValue As String, ByRef iValue As Integer) As Boolean
        If Trim(sValue & "") = "" Then Return True
        Return Integer.TryParse(sValue, iValue) AndAlso iValue >= 0
    End Function

    ''' <summary>
    ''' The checks of the booking form (ValidateFieldValues): a recurring booking is checked
    ''' against the desk's bookings and needs a day; any other against the booking rules and
    ''' the desk's bookings.
    ''' </summary>
    Private Function CheckApiBooking(cn As Object, sBookingID As String, fields As Dictionary(Of String, String)) As String
        ' Checked here because CheckForBookingConflict calls CDate on both times. For edits, the
        ' merged values are checked.
        If Not IsDate(GetApiField(fields, "starttime")) OrElse Not IsDate(GetApiField(fields, "endtime")) Then
            Throw ApiFailure(HttpStatusCode.BadRequest, "starttime and endtime must be dates")
        End If
        ' Parallel fieldname and fieldvalue arrays, which CheckForBookingConflict reads by index.
        Dim jsonObj As New JObject From {
            {"fieldname", New JArray(fields.Keys.ToArray())},
            {"fieldvalue", New JArray(fields.Values.ToArray())}}
        ' The type must be exactly "recurrence". The missing-day message is appended to any
        ' conflict message already returned.
        If GetApiField(fields, "bookingtype") = "recurrence" Then
            Dim sError As String = _Asset.CheckForRecurConflict(cn, sBookingID, jsonObj)
            If GetApiField(fields, "recurrence") = "" Then sError &= "Please select at least one day for the weekly recurrence."
            Return sError
        End If
        ' The booking-limit, overlap and recurring-booking checks give "" when the booking may be
        ' saved.
        Return _Asset.CheckForBookingConflict(cn, sBookingID, jsonObj)
    End Function

#End Region

End Module
