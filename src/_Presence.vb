' Keeps each project's stored employee presence in step with Microsoft Graph by using an
' HttpRuntime cache entry as a repeating 60-second timer. InitializePresence queues one immediate
' fetch and inserts the timer entry. When that entry expires, PresenceCacheCallback runs
' FetchAndStorePresence on a pool thread and then re-inserts the entry, while StopPresence removes
' it, which ends the cycle because a removal is not an expiry. FetchAndStorePresence reads
' employees' Azure IDs from _Employees, acquires an app token, posts the IDs to
' getPresencesByUserId in batches through FetchPresenceBatch, and writes each returned
' availability into sys_presence in one transaction. GetPresenceJSON reads those stored values
' back, and DiagnosePresence replays the pipeline for a single user, reporting each step as JSON.
Imports System.Threading
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json

Module _Presence

    ' Cache key prefix and timer management
    Private Const CACHE_KEY_PREFIX As String = "TeamsPresence_"
    ''' <summary>
    ''' Serves as the absolute expiry of the timer entry and therefore as the refresh period; the
    ''' first fetch is queued separately so that data appears before the first period ends.
    ''' </summary>
    Private Const REFRESH_INTERVAL_SECONDS As Integer = 60
    ''' <summary>
    ''' Caps how many Azure IDs go into one Graph request body; FetchAndStorePresence slices its ID
    ''' list by this size.
    ''' </summary>
    Private Const BATCH_SIZE As Integer = 650 ' getPresencesByUserId limit

    ''' <summary>
    ''' Initializes presence tracking for a project
    ''' Sets up cache callback to refresh presence every 60 seconds
    ''' </summary>
    Public Sub InitializePresence(ByVal sProjectName As String, ByVal sRootPath As String)
        ' Check if already initialized by looking for existing cache entry
        Dim cacheKey As String = CACHE_KEY_PREFIX & sProjectName
        ' The cache entry doubles as the started flag, so a second call for the same project does
        ' nothing while the entry exists. The dictionary stored as the entry's value is what
        ' PresenceCacheCallback later unpacks to repeat the fetch.
        If HttpRuntime.Cache(cacheKey) Is Nothing Then
            ' Create a callback info dictionary to pass to callback
            Dim callbackInfo As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                {"ProjectName", sProjectName},
                {"RootPath", sRootPath}
            }

            ' Trigger immediate background fetch so presence data is populated
            ' without waiting for the first 60-second cache expiry cycle
            ThreadPool.QueueUserWorkItem(Sub(o) FetchAndStorePresence(sProjectName, sRootPath))

            ' Add entry to cache with callback - will invoke when item expires
            HttpRuntime.Cache.Insert(cacheKey, callbackInfo, Nothing,
                                    DateTime.UtcNow.AddSeconds(REFRESH_INTERVAL_SECONDS),
                                    System.Web.Caching.Cache.NoSlidingExpiration,
                                    Caching.CacheItemPriority.Normal,
                                    New System.Web.Caching.CacheItemRemovedCallback(AddressOf PresenceCacheCallback))
        End If
    End Sub

    ''' <summary>
    ''' Stops presence tracking for a project by removing cache entry
    ''' </summary>
    Public Sub StopPresence(ByVal sProjectName As String)
        ' Uses the same key format as InitializePresence, so the name must match exactly for the
        ' entry to be found.
        Dim cacheKey As String = CACHE_KEY_PREFIX & sProjectName
        ' Removing the key fires PresenceCacheCallback with reason Removed, which the callback
        ' ignores, so no new entry is inserted and the refresh chain stops.
        HttpRuntime.Cache.Remove(cacheKey)
    End Sub

    ''' <summary>
    ''' Callback invoked when presence cache entry expires - performs presence refresh and re-inserts cache
    ''' </summary>
    Private Sub PresenceCacheCallback(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
        ' Only refresh on expiration, not on manual removal
        If reason = System.Web.Caching.CacheItemRemovedReason.Expired Then
            ' The callback gets all of its state from the expired entry's value, so these keys
            ' must match the ones written in InitializePresence.
            Dim callbackInfo As Dictionary(Of String, String) = DirectCast(value, Dictionary(Of String, String))
            Dim sProjectName As String = callbackInfo("ProjectName")
            Dim sRootPath As String = callbackInfo("RootPath")

            ' Run fetch + re-insert in a background thread so the ASP.NET runtime thread is not
            ' blocked and cache re-scheduling is always guaranteed.
            ThreadPool.QueueUserWorkItem(Sub(o)
                ' FetchAndStorePresence catches most of its own errors, but opendb runs before its
                ' Try, so this outer Try is what lets the re-insert below still happen when
                ' anything escapes.
                Try
                    FetchAndStorePresence(sProjectName, sRootPath)
                Catch ex As Exception
                    ' Swallow errors so re-insert below still executes
                End Try
                ' Re-inserting with the same key, value and callback restarts the 60-second expiry
                ' only after the fetch has finished. A slow fetch therefore stretches the gap
                ' between refreshes instead of letting them overlap.
                HttpRuntime.Cache.Insert(CACHE_KEY_PREFIX & sProjectName, callbackInfo, Nothing,
                                        DateTime.UtcNow.AddSeconds(REFRESH_INTERVAL_SECONDS),
                                        System.Web.Caching.Cache.NoSlidingExpiration,
                                        Caching.CacheItemPriority.Normal,
                                        New System.Web.Caching.CacheItemRemovedCallback(AddressOf PresenceCacheCallback))
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Fetches presence data from Azure AD and stores in project database
    ''' </summary>
    Public Sub FetchAndStorePresence(ByVal sProjectName As String, ByVal sRootPath As String)
        ' Only proceed if this is a real project with an existing DB or SQL Server config file
        If Not (System.IO.File.Exists(sRootPath & sProjectName & "\data\project.db") OrElse
                System.IO.File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt")) Then Return

        ' opendb fills conn by reference. Because conn is typed Object, every member used below is
        ' late-bound and works on whichever connection type opendb supplies.
        Dim conn As Object = Nothing
        opendb(conn, sRootPath, sProjectName)

        Try
            ' Get Azure AD settings from project
            Dim sClientId As String = ""
            Dim sClientSecret As String = ""
            Dim sTenant As String = ""
            Dim sUsername As String = ""
            Dim sPassword As String = ""
            Dim sGroups As String = ""
            Dim sOrgName As String = ""
            GetAzureSettings(sClientId, sClientSecret, sTenant, sUsername, sPassword, sGroups, sOrgName, conn)

            ' A client-credentials token cannot be requested without all three values, so the
            ' method ends quietly here; the Finally still closes the connection.
            If sClientId = "" OrElse sTenant = "" OrElse sClientSecret = "" Then Return

            ' Read cloud setting once
            Dim sCloud As String = GetAzureCloud(conn)

            ' Acquire token using client credentials
            Dim sToken As String = AzureAcquireTokenClientCredentials(sClientId, sClientSecret, sTenant, sCloud)
            ' An empty token ends the run and leaves every stored sys_presence value unchanged.
            If sToken = "" Then Return

            ' Get all employees with Azure IDs
            Dim employees As New Dictionary(Of String, String) ' azureid -> ObbeLiaID

            ' Builds the Azure ID to employee row id map. Rows whose sys_azureid is null or blank
            ' are excluded in SQL.
            Dim sEmpQuery As String = "SELECT id, sys_azureid FROM _Employees WHERE sys_azureid IS NOT NULL AND sys_azureid <> ''"
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = sEmpQuery
            Dim reader = cmd.ExecuteReader()

            While reader.Read()
                ' Concatenating with an empty string converts the column value to a String,
                ' turning DBNull into an empty string without a separate null check.
                Dim azureId As String = "" & reader.Item("sys_azureid")
                Dim obbeliaId As String = "" & reader.Item("id")

                ' When two employees share an Azure ID, only the first row read is kept, so only
                ' that row receives presence updates.
                If azureId <> "" AndAlso Not employees.ContainsKey(azureId) Then
                    employees.Add(azureId, obbeliaId)
                End If
            End While

            reader.Close()
            cmd.Dispose()

            ' No token is spent on Graph calls when there is nothing to match back to an employee.
            If employees.Count = 0 Then Return ' No employees to update

            ' Fetch presence data in batches
            Dim azureIds As List(Of String) = employees.Keys.ToList()
            Dim allPresence As New Dictionary(Of String, String) ' azureid -> availability

            ' The loop steps the start index by BATCH_SIZE, and Take clips the final slice. With
            ' 1,400 IDs, i takes the values 0, 650 and 1300, giving batches of 650, 650 and 100.
            For i As Integer = 0 To azureIds.Count - 1 Step BATCH_SIZE
                Dim batch = azureIds.Skip(i).Take(BATCH_SIZE).ToList()
                ' A failed batch comes back as an empty dictionary, so its employees keep their
                ' previous sys_presence while the other batches still update.
                Dim presenceData = FetchPresenceBatch(sToken, batch, sCloud)

                For Each kvp In presenceData
                    ' Indexer assignment instead of Add means an ID returned twice overwrites the
                    ' earlier value rather than throwing.
                    allPresence(kvp.Key) = kvp.Value
                Next
            Next

            ' Store presence data in database
            Using transaction = conn.BeginTransaction()
                ' All updates share one transaction, so they commit together. If any update
                ' throws, control jumps to the Catch and the transaction is disposed without
                ' Commit, so none of the updates take effect.
                For Each kvp In allPresence
                    Dim azureId As String = kvp.Key
                    Dim availability As String = kvp.Value
                    Dim obbeliaId As String = ""

                    ' IDs in the response that do not exactly match a requested key find no
                    ' employee and are skipped, because the dictionary uses the default
                    ' case-sensitive comparison.
                    If employees.ContainsKey(azureId) Then obbeliaId = employees(azureId)

                    If obbeliaId <> "" Then
                        ' Update the _Employees table with presence
                        Dim updateCmd = conn.CreateCommand()
                        updateCmd.Transaction = transaction
                        ' The values are passed as parameters, so availability text from Graph
                        ' never becomes part of the SQL string.
                        updateCmd.CommandText = "UPDATE _Employees SET sys_presence = @presence WHERE id = @id"
                        updateCmd.Parameters.AddWithValue("@presence", availability)
                        updateCmd.Parameters.AddWithValue("@id", obbeliaId)
                        updateCmd.ExecuteNonQuery()
                        updateCmd.Dispose()
                    End If
                Next

                transaction.Commit()
            End Using

        Catch ex As Exception
            ' Errors are ignored
        Finally
            ' Runs on every path that entered the Try, including the early Returns above, so the
            ' connection opened by opendb is released.
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fetches presence data for a batch of users from the Graph API
    ''' </summary>
    Private Function FetchPresenceBatch(ByVal sToken As String, ByVal azureIds As List(Of String), Optional ByVal sCloud As String = "") As Dictionary(Of String, String)
        ' Stays empty when the request fails, when throttling outlasts the retries, or when the
        ' response has no value array; callers treat an empty result as no data.
        Dim result As New Dictionary(Of String, String)

        ' Setting SecurityProtocol changes the process-wide ServicePointManager setting, not only
        ' this request.
        Try
            ' Configure security protocol for TLS 1.2
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New HttpClient()
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " + sToken)

                ' Create the request body with user IDs
                Dim requestBody As New Dictionary(Of String, Object)
                ' The list serialises as a JSON array, so the body takes the form {"ids":[...]}.
                requestBody("ids") = azureIds

                Dim jsonContent As String = JsonConvert.SerializeObject(requestBody)
                Dim httpContent As New StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json")

                ' Make the Graph API call
                Dim response As HttpResponseMessage = client.PostAsync(New Uri(AzureGraphHost(sCloud) & "/v1.0/communications/getPresencesByUserId"), httpContent).Result

                ' Handle throttling with Retry-After backoff; retry up to 3 times
                Dim retryCount As Integer = 0
                ' 429 is compared as a number. The loop sends at most three more POSTs, so a batch
                ' gets up to four attempts, and if the last one is still throttled it falls
                ' through to the success check and yields nothing.
                While response.StatusCode = CType(429, System.Net.HttpStatusCode) AndAlso retryCount < 3
                    ' Respect Retry-After header or default to 5 seconds
                    Dim retryAfterSeconds As Integer = 5
                    If Not response.Headers.RetryAfter Is Nothing AndAlso response.Headers.RetryAfter.Delta.HasValue Then
                        ' Only the delta form of Retry-After is used, and a date form keeps the
                        ' 5-second default. For example, a delta of 12 seconds sleeps 12,000 ms on
                        ' the calling thread.
                        retryAfterSeconds = CInt(response.Headers.RetryAfter.Delta.Value.TotalSeconds)
                    End If
                    Threading.Thread.Sleep(retryAfterSeconds * 1000)

                    ' Recreate the HttpContent - it is consumed after being sent
                    httpContent = New StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json")
                    response = client.PostAsync(New Uri(AzureGraphHost(sCloud) & "/v1.0/communications/getPresencesByUserId"), httpContent).Result
                    retryCount += 1
                End While

                If response.IsSuccessStatusCode Then
                    ' Blocking on .Result keeps the method synchronous, which matches how it is
                    ' called from a pool thread.
                    Dim responseContent As String = response.Content.ReadAsStringAsync().Result
                    ' Deserialising without a target type yields a Json.NET object tree, so
                    ' responseData("value") and presenceItem("id") are late-bound indexer lookups.
                    Dim responseData = JsonConvert.DeserializeObject(responseContent)

                    If Not responseData("value") Is Nothing Then
                        For Each presenceItem In responseData("value")
                            Dim userId As String = "" & presenceItem("id")
                            Dim availability As String = "" & presenceItem("availability")

                            ' Entries without an id cannot be matched to an employee, so they are
                            ' dropped.
                            If userId <> "" Then
                                result(userId) = availability
                            End If
                        Next
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Errors are ignored
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Diagnose the presence fetch pipeline step-by-step. Returns JSON showing exactly where it fails.
    ''' </summary>
    Public Function DiagnosePresence(ByVal sProjectName As String, ByVal sRootPath As String) As String
        Dim steps As New System.Text.StringBuilder()
        ' Each message is JSON-encoded as a string literal and comma-joined, so wrapping
        ' steps.ToString() in brackets gives a valid JSON array in every return below.
        Dim addStep As Action(Of String) = Sub(msg)
            If steps.Length > 0 Then steps.Append(",")
            steps.Append(JsonConvert.SerializeObject(msg))
        End Sub
        Try
            Dim conn As Object
            ' A sqlserver.txt file marks a SQL Server project and skips the SQLite file check.
            ' Otherwise project.db must exist, and if it is missing the method returns before any
            ' connection is opened.
            If System.IO.File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") Then
                addStep("SQL Server-connected project")
            Else
                Dim sDbPath As String = sRootPath & sProjectName & "\data\project.db"
                addStep("DB path: " & sDbPath)
                If Not System.IO.File.Exists(sDbPath) Then
                    ' The error JSON is built by hand, so backslashes in the path are doubled to
                    ' keep the string literal parseable.
                    Return "{""error"":""Project database not found at: " & sDbPath.Replace("\", "\\") & """,""steps"":[" & steps.ToString() & "]}"
                End If
                addStep("DB file exists")
            End If
            conn = Nothing
            opendb(conn, sRootPath, sProjectName)
            Try
                Dim sClientId As String = "", sClientSecret As String = "", sTenant As String = ""
                Dim sUsername As String = "", sPassword As String = "", sGroups As String = "", sOrgName As String = ""
                GetAzureSettings(sClientId, sClientSecret, sTenant, sUsername, sPassword, sGroups, sOrgName, conn)
                Dim sCloud As String = GetAzureCloud(conn)
                If sCloud <> "" Then addStep("Azure cloud: " & sCloud)
                ' Only the first eight characters of each identifier are echoed, and the secret is
                ' reported by length alone. The output shows whether each setting is filled
                ' without printing it in full.
                addStep("ClientID: " & If(sClientId <> "", sClientId.Substring(0, Math.Min(8, sClientId.Length)) & "...", "(empty)"))
                addStep("Tenant: " & If(sTenant <> "", sTenant.Substring(0, Math.Min(8, sTenant.Length)) & "...", "(empty)"))
                addStep("ClientSecret: " & If(sClientSecret <> "", "yes (" & sClientSecret.Length & " chars)", "empty"))
                If sClientId = "" OrElse sTenant = "" Then
                    Return "{""error"":""ClientID or Tenant is empty — check Entra ID settings"",""steps"":[" & steps.ToString() & "]}"
                End If
                If sClientSecret = "" Then
                    Return "{""error"":""ClientSecret is empty — re-enter and save the secret in Settings"",""steps"":[" & steps.ToString() & "]}"
                End If
                Dim empCount As Integer = 0
                Dim c0 = conn.CreateCommand()
                c0.CommandText = "SELECT COUNT(*) FROM _Employees WHERE sys_azureid IS NOT NULL AND sys_azureid <> ''"
                ' If the count query fails, for instance when the column is absent, the error is
                ' recorded as a step and empCount stays 0, which then triggers the no-IDs error
                ' below.
                Try
                    empCount = CInt(c0.ExecuteScalar())
                Catch ex As Exception
                    addStep("sys_azureid column check error: " & ex.Message)
                End Try
                c0.Dispose()
                addStep("Employees with sys_azureid: " & empCount)
                If empCount = 0 Then
                    Return "{""error"":""No employees have sys_azureid populated — sync Azure IDs first"",""steps"":[" & steps.ToString() & "]}"
                End If
                addStep("Acquiring token...")
                Dim sToken As String = ""
                Try
                    sToken = AzureAcquireTokenClientCredentials(sClientId, sClientSecret, sTenant, sCloud)
                Catch ex As Exception
                    ' Double quotes in the message become single quotes so the hand-built JSON
                    ' stays parseable; the outer Catch does the same.
                    Return "{""error"":""Token acquisition exception: " & ex.Message.Replace("""", "'") & """,""steps"":[" & steps.ToString() & "]}"
                End Try
                If sToken = "" Then
                    Return "{""error"":""Token acquisition returned empty — check ClientID/Secret/Tenant and ensure admin consent is granted"",""steps"":[" & steps.ToString() & "]}"
                End If
                addStep("Token acquired (" & sToken.Length & " chars)")
                Dim sTestAzureId As String = ""
                Dim c1 = conn.CreateCommand()
                ' The row-limit syntax depends on the engine: LIMIT 1 for SQLite and TOP (1) for
                ' SQL Server.
                If TypeOf conn Is System.Data.SQLite.SQLiteConnection Then
                    c1.CommandText = "SELECT sys_azureid FROM _Employees WHERE sys_azureid IS NOT NULL AND sys_azureid <> '' LIMIT 1"
                Else
                    c1.CommandText = "SELECT TOP (1) sys_azureid FROM _Employees WHERE sys_azureid IS NOT NULL AND sys_azureid <> ''"
                End If
                Dim r1 = c1.ExecuteReader()
                If r1.Read() Then sTestAzureId = "" & r1.Item(0)
                r1.Close()
                c1.Dispose()
                addStep("Test Azure ID: " & If(sTestAzureId <> "", sTestAzureId.Substring(0, Math.Min(8, sTestAzureId.Length)) & "...", "(none)"))
                addStep("Calling Graph API...")
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " + sToken)
                    Dim body As New Dictionary(Of String, Object)
                    ' A single ID is enough to exercise the token and the endpoint; unlike
                    ' FetchPresenceBatch, no batching or 429 retry is done, so throttling is
                    ' reported as a failure.
                    body("ids") = New List(Of String) From {sTestAzureId}
                    Dim json As String = JsonConvert.SerializeObject(body)
                    Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                    Dim resp = client.PostAsync(New Uri(AzureGraphHost(sCloud) & "/v1.0/communications/getPresencesByUserId"), content).Result
                    Dim statusCode = CInt(resp.StatusCode)
                    Dim body2 As String = resp.Content.ReadAsStringAsync().Result
                    addStep("Graph API status: " & statusCode)
                    ' The body is cut to at most 300 characters, keeping the step list short while
                    ' still showing Graph's error text.
                    addStep("Graph API response: " & body2.Substring(0, Math.Min(300, body2.Length)))
                    If Not resp.IsSuccessStatusCode Then
                        Return "{""error"":""Graph API returned HTTP " & statusCode & " — see steps for details"",""steps"":[" & steps.ToString() & "]}"
                    End If
                End Using
                addStep("Diagnostic complete — pipeline looks healthy")
                Return "{""ok"":true,""steps"":[" & steps.ToString() & "]}"
            Finally
                ' This inner Finally closes the connection on every return after opendb. The outer
                ' Catch converts any other exception, including one from opendb, into error JSON.
                conn.Close()
                conn.Dispose()
            End Try
        Catch ex As Exception
            Return "{""error"":""Exception: " & ex.Message.Replace("""", "'") & """,""steps"":[" & steps.ToString() & "]}"
        End Try
    End Function

    ''' <summary>
    ''' Retrieves presence data from database and returns as JSON
    ''' </summary>
    Public Function GetPresenceJSON(ByVal sProjectName As String, ByVal sRootPath As String) As String
        ' Keys are employee row ids and values are the stored availability strings, so the output
        ' is a flat JSON object mapping id to status.
        Dim presenceData As New Dictionary(Of String, String)

        ' Only proceed if this is a real project with an existing DB or SQL Server config file
        If Not (System.IO.File.Exists(sRootPath & sProjectName & "\data\project.db") OrElse
                System.IO.File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt")) Then
            ' Returning an empty object matches the shape of an empty result, so callers need no
            ' special case.
            Return "{}"
        End If

        Dim conn As Object = Nothing
        opendb(conn, sRootPath, sProjectName)

        Try
            Dim sQuery As String = "SELECT id, sys_presence FROM _Employees WHERE sys_presence IS NOT NULL AND sys_presence <> ''"
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = sQuery
            Dim reader = cmd.ExecuteReader()

            While reader.Read()
                Dim id As String = "" & reader.Item("id")
                Dim presence As String = "" & reader.Item("sys_presence")
                ' Indexer assignment keeps the last value if an id repeats.
                presenceData(id) = presence
            End While

            reader.Close()
            cmd.Dispose()

        Catch ex As Exception
            ' Errors are ignored
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        ' If the read fails partway, the rows gathered before the error are still serialised and
        ' returned.
        Return JsonConvert.SerializeObject(presenceData)
    End Function

End Module
