Imports System.Data.SqlServerCe
Imports System.Data.SQLite
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.Protocols
Imports System.Text.RegularExpressions
Imports System.Web.Services.Protocols
Imports HtmlAgilityPack
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports System.Net
Imports System.Net.Http

Partial Module _Import2

    Public Sub AddGraphManagers(client As HttpClient, users As JArray, sCloud As String)

        ' fetches manager data for all users in one batch request loop (up to 
        ' GRAPH_PAGE_SIZE_PREVIEW users per inner batch) and patches the manager
        ' value onto each user JObject in place.
        ' After 2 outer iterations, throttled users are abandoned (manager stays "~keep").

        Dim pending As New List(Of JObject)
        For Each token As JToken In users
            Dim user As JObject = TryCast(token, JObject)
            If user IsNot Nothing Then
                ' Every user is marked "~keep" before any lookup. Users that are skipped, fail, or
                ' stay throttled keep this marker. A known manager is an id, and "no manager" is
                ' "".
                user("manager") = _Employee.SUPERVISOR_KEEP
                ' Users with a missing or empty id are never queried and stay "~keep".
                If (user.Value(Of String)("id") & "") <> "" Then pending.Add(user)
            End If
        Next

        Dim batchUrl As String = AzureGraphHost(sCloud) & "/v1.0/$batch"

        For iteration = 1 To 2
            If pending.Count = 0 Then Exit For

            Dim stillThrottled As New List(Of JObject)
            Dim maxRetryAfter As Integer = 0

            For batchStart = 0 To pending.Count - 1 Step GRAPH_PAGE_SIZE_PREVIEW
                ' Graph's $batch accepts at most 20 requests. For example, 45 pending users give
                ' chunks starting at 0, 20 and 40, with sizes 20, 20 and 5.
                Dim chunk As List(Of JObject) = pending.Skip(batchStart).Take(GRAPH_PAGE_SIZE_PREVIEW).ToList()
                Try
                    Dim requests As New JArray()
                    For i = 0 To chunk.Count - 1
                        ' Each request id is the user's index within the chunk. Batch responses
                        ' can arrive in any order, so they are matched back by this id.
                        requests.Add(New JObject(
                            New JProperty("id", i.ToString()),
                            New JProperty("method", "GET"),
                            New JProperty("url", "/users/" & Uri.EscapeDataString(chunk(i).Value(Of String)("id")) & "/manager?$select=id")
                        ))
                    Next

                    Dim body As New JObject(New JProperty("requests", requests))

                    Dim response As HttpResponseMessage = Nothing
                    ' A 429 on the whole batch is retried here, up to 4 posts in total. If the
                    ' last post is still rejected, the chunk is skipped at the Continue below.
                    ' Those users stay "~keep" and are not retried in the second iteration.
                    For attempt = 0 To 3
                        response = client.PostAsync(New Uri(batchUrl),
                            New StringContent(body.ToString(Formatting.None), System.Text.Encoding.UTF8, "application/json")).Result
                        If CType(response.StatusCode, Integer) <> 429 Then Exit For
                        Dim waitSecs As Integer = 5
                        If response.Headers.RetryAfter IsNot Nothing AndAlso response.Headers.RetryAfter.Delta.HasValue Then
                            waitSecs = CInt(response.Headers.RetryAfter.Delta.Value.TotalSeconds)
                        End If
                        ' The wait is clamped to 1–30 seconds. For example, Retry-After 0 waits
                        ' 1s, 120 waits 30s, and a missing header waits 5s.
                        Threading.Thread.Sleep(Math.Min(Math.Max(waitSecs, 1), 30) * 1000)
                    Next

                    If response Is Nothing OrElse Not response.IsSuccessStatusCode Then Continue For

                    Dim respObj As JObject = JObject.Parse(response.Content.ReadAsStringAsync().Result)
                    Dim arr As JArray = TryCast(respObj("responses"), JArray)
                    If arr Is Nothing Then Continue For

                    For Each resp As JToken In arr
                        Dim idx As Integer
                        ' Ids that are non-numeric or outside the chunk are ignored.
                        If Integer.TryParse(resp.Value(Of String)("id") & "", idx) AndAlso idx >= 0 AndAlso idx < chunk.Count Then
                            Dim respStatus As Integer = resp.Value(Of Integer)("status")
                            If respStatus = 200 Then
                                Dim respBody As JObject = TryCast(resp("body"), JObject)
                                ' A 200 response without a body object, or a body without an id,
                                ' records "" (no manager).
                                chunk(idx)("manager") = If(respBody IsNot Nothing,
                                    CType(respBody.Value(Of String)("id") & "", JToken),
                                    CType("", JToken))
                            ElseIf respStatus = 404 Then
                                chunk(idx)("manager") = ""
                            ElseIf respStatus = 429 Then
                                ' Only per-request 429s are retried in the next iteration. Other
                                ' statuses, such as 403 or 500, leave "~keep".
                                stillThrottled.Add(chunk(idx))
                                Dim respHeaders As JObject = TryCast(resp("headers"), JObject)
                                If respHeaders IsNot Nothing Then
                                    Dim retryVal As Integer
                                    ' Only an integer Retry-After is used. Any other form is
                                    ' ignored.
                                    If Integer.TryParse(respHeaders.Value(Of String)("Retry-After") & "", retryVal) Then
                                        maxRetryAfter = Math.Max(maxRetryAfter, retryVal)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch
                End Try
            Next

            pending = stillThrottled
            If pending.Count > 0 AndAlso iteration = 1 Then
                ' The wait runs only after the first pass, since there is no third. It is clamped
                ' to 2–30 seconds, so a maxRetryAfter of 0 still waits 2s.
                Dim waitSecs As Integer = Math.Min(Math.Max(maxRetryAfter, 2), 30)
                Threading.Thread.Sleep(waitSecs * 1000)
            End If
        Next
        ' users still in pending (throttled twice) keep their "~keep" manager value.

    End Sub

    Public Function GraphValueToString(token As JToken) As String
        ' Converts a Graph API JToken to a display-safe string.
        ' JArray values (e.g. businessPhones) are joined with ", " to avoid concatenating with no separator.
        ' All other types fall back to ToString().
        If token Is Nothing Then Return ""
        If token.Type = JTokenType.Array Then
            Dim parts As New List(Of String)
            For Each item As JToken In CType(token, JArray)
                ' Blank and whitespace-only items are dropped. An array whose items are all blank
                ' returns "".
                Dim s As String = item.ToString().Trim()
                If s <> "" Then parts.Add(s)
            Next
            Return String.Join(", ", parts)
        End If
        Return token.ToString()
    End Function

    Private Function DescribeGraphFailure(response As Net.Http.HttpResponseMessage, sCloud As String) As String
        ' builds a diagnostic error string for failed Graph API responses.
        ' 1. Reads the response body (max 300 chars) for inclusion in the message.
        ' 2. Special-cases 401 Unauthorized with a re-sign-in prompt.
        ' 3. All other failures include the status code, reason phrase, resolved Graph
        '    endpoint (from AzureGraphHost), and a truncated body.

        Dim sBody As String = ""
        Try
            ' Appending "" turns a null body into an empty string. A failed read still produces a
            ' message, just without the body.
            sBody = response.Content.ReadAsStringAsync().Result & ""
            If sBody.Length > 300 Then sBody = sBody.Substring(0, 300)
        Catch
        End Try

        Dim sEndpoint As String = AzureGraphHost(sCloud)
        If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
            Return "Graph API sign-in has expired (401 Unauthorized). Please re-authenticate. [endpoint: " & sEndpoint & "]"
        Else
            ' The status appears as a number followed by its enum name, e.g. "403 Forbidden".
            Return "Graph API error: " & CStr(CInt(response.StatusCode)) & " " & response.StatusCode.ToString() & " [endpoint: " & sEndpoint & "]" & If(sBody = "", "", " - " & sBody)
        End If
    End Function

    Public Sub GetAzureJson_NextPage(client As HttpClient, url As String, ByRef sbJsonUsers As System.Text.StringBuilder, Optional sCloud As String = "")
        ' fetches all pages of results from the Graph API and appends the 
        ' raw JSON user objects to sbJsonUsers.
        ' 1. Follows @odata.nextLink until there are no more pages (aborts after 200 pages).
        ' 2. On 429 throttling, retries up to 3 times honouring Retry-After.
        ' 3. Throws HttpRequestException on non-success HTTP responses.
        ' 4. Extracts the "value" array from each page and appends it as a JSON fragment
        '    (stripping the outer array brackets) so pages can be concatenated cheaply.
        ' 5. Updates Application state with per-page progress ("Fetching page N...").

        Dim nexturl As String = url
        Dim firstItem As Boolean = True
        Dim pageCount As Integer = 0

        While nexturl IsNot Nothing
            Dim loResponse = client.GetAsync(New Uri(nexturl)).Result
            ' Up to 3 retries, sleeping for the full Retry-After (default 5s). A 429 after the
            ' third retry falls through to the throw below.
            For retry = 0 To 2
                If loResponse.StatusCode = 429 Then
                    Dim retryAfterSecs As Integer = 5
                    If loResponse.Headers.RetryAfter IsNot Nothing AndAlso loResponse.Headers.RetryAfter.Delta.HasValue Then
                        retryAfterSecs = CInt(loResponse.Headers.RetryAfter.Delta.Value.TotalSeconds)
                    End If
                    Threading.Thread.Sleep(retryAfterSecs * 1000)
                    loResponse = client.GetAsync(New Uri(nexturl)).Result
                Else
                    Exit For
                End If
            Next
            If Not loResponse.IsSuccessStatusCode Then
                Throw New HttpRequestException(DescribeGraphFailure(loResponse, sCloud))
            End If

            Dim jsonObj As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(loResponse.Content.ReadAsStringAsync().Result)
            Dim jsonElem As String = ""
            If Not IsNothing(jsonObj("value")) Then
                jsonElem = Newtonsoft.Json.JsonConvert.SerializeObject(jsonObj("value"))
                ' This strips the outer brackets, so "[{..},{..}]" becomes "{..},{..}". An empty
                ' page "[]" becomes "" and appends nothing.
                jsonElem = jsonElem.Substring(1, jsonElem.Length - 2)
            End If

            If jsonElem <> "" Then
                ' The comma is added only between non-empty fragments. firstItem starts fresh on
                ' each call, so existing content in sbJsonUsers gets no separator before the first
                ' fragment.
                If Not firstItem Then sbJsonUsers.Append(",")
                sbJsonUsers.Append(jsonElem)
                firstItem = False
            End If

            pageCount += 1
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
                ' Application state is shared by all sessions. The session id in the key keeps
                ' each user's progress separate.
                Dim sAppKey As String = "AzureProgress_" & HttpContext.Current.Session.SessionID
                If Not IsNothing(jsonObj("@odata.nextLink")) Then
                    ' The message names the next page. After page 1 is processed, it shows
                    ' "Fetching page 2...".
                    HttpContext.Current.Application(sAppKey) = "Fetching page " & (pageCount + 1) & "..."
                Else
                    HttpContext.Current.Application(sAppKey) = "Processing records..."
                End If
            End If

            ' The check runs after the page is appended. The 201st page is therefore stored before
            ' the throw.
            If pageCount > 200 Then
                Throw New HttpRequestException("Graph API paging exceeded 200 pages — aborting fetch (possible paging loop).")
            ElseIf Not IsNothing(jsonObj("@odata.nextLink")) Then
                nexturl = jsonObj("@odata.nextLink").value
            Else
                nexturl = Nothing
            End If
        End While

    End Sub

    Public Sub TestAzure_Step1(page As System.Web.UI.Page)
        ' test whether leveling sign-in can be used.
        ' 1. Reads Azure client credentials and cloud setting from the project database.
        ' 2. Builds a redirect URI pointing to the project folder.
        ' 3. Constructs the auth URL and redirects the browser to the sign-in page.
        
        Dim sClientId As String = ""
        Dim sClientSecret As String = ""
        Dim sTenantId As String = ""
        Dim sFilter As String = ""
        Dim sGroup As String = ""
        Dim sNested As String = ""
        Dim sLevels As String = ""

        Dim db As Object
        Dim sProject As String = page.Request.QueryString("projectname")
        Dim sRoot As String = GetRoot_FromProject(page.Request)
        opendb(db, sRoot, sProject)
        GetAzureSettings_Test(sClientId, sClientSecret, sTenantId, sFilter, sGroup, sNested, sLevels, db)
        Dim sCloud As String = LCase(Trim(GetAzureSetting(db, "AzureCloud_test")))
        db.close()

        ' The redirect URI is the request URL cut just before "_engine" (case-insensitive), plus
        ' the project name and "/". If "_engine" is absent, IndexOf returns -1 and Substring
        ' throws.
        Dim sRedirectURI As String = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0, HttpContext.Current.Request.Url.AbsoluteUri.ToLower.IndexOf("_engine")) & sProject & "/"
        ' The "user.read.all" scope requested here matches the scope used in the token exchange in
        ' TestAzure_Step2.
        Dim test_url = AzureBuildAuthURL(sTenantId, sClientId, sRedirectURI, "user.read.all", "testazure", sLevels, sCloud)
        
        ' back to Microsoft to get token
        page.Response.Redirect(test_url)

    End Sub

    Public Sub TestAzure_Step2(sAuthCode As String, sState As String, page As System.Web.UI.Page)
        ' completes the auth code step when "testing" the leveling settings.
        ' 1. Re-reads all Azure settings from the project database.
        ' 2. Acquires an access token using the authorization code via AzureAcquireToken.
        ' 3. Calls TestAzure_Step3 to perform a count-only Graph API query and report
        '    how many users the configured filter/group/nested settings return.

        Dim sProject As String = GetProjectName(page.Request)
        Dim sRoot As String = GetRoot_FromProject(page.Request)

        Dim db As Object
        opendb(db, sRoot, sProject)

        Dim sClientId As String = ""
        Dim sClientSecret As String = ""
        Dim sTenantId As String = ""
        Dim sRedirectURI As String = ""
        Dim sFilter As String = ""
        Dim sGroup As String = ""
        Dim sNested As String = ""
        Dim sLevels As String = ""
        GetAzureSettings_Test(sClientId, sClientSecret, sTenantId, sFilter, sGroup, sNested, sLevels, db)
        Dim sCloud As String = LCase(Trim(GetAzureSetting(db, "AzureCloud_test")))
        db.close()

        ' This URI is cut at "default.aspx" rather than rebuilt as in TestAzure_Step1. OAuth
        ' requires both strings to match exactly, or the token exchange is rejected.
        sRedirectURI = Regex.Replace(_SSO.SSO_GetRedirectURI(HttpContext.Current.Request), "default\.aspx$", "", RegexOptions.IgnoreCase)

        ' using Microsoft's token, call the graph api for test users based on the configured filters
        ' back to caller if error
        Try
            Dim sToken = AzureAcquireToken(sClientId, sClientSecret, sTenantId, sRedirectURI, sAuthCode, {"user.read.all"}, sCloud).AccessToken

            ' TestAzure_Step3 always ends with Response.End, which raises ThreadAbortException.
            ' The empty catch below keeps that from being caught by the general handler and
            ' reported as "Token exchange failed".
            TestAzure_Step3(sToken, sFilter, sGroup, sNested, page, sCloud)
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' AzureAcquireToken can throw when Azure rejects the token exchange.
            ' Collect the full inner-exception chain so the whole error text is reported.
            Dim sErr As String = ex.Message
            Dim inner As Exception = ex.InnerException
            While inner IsNot Nothing
                sErr &= " — " & inner.Message
                inner = inner.InnerException
            End While
            page.Response.Clear()
            page.Response.Write("Token exchange failed: " & sErr)
            page.Response.End()
        End Try

    End Sub

    Public Sub TestAzure_Step3(sToken As String, Az_Filter As String, Az_Group As String, Az_Nested As String, page As System.Web.UI.Page, Optional sCloud As String = "")
        ' Perform a minimal Graph API query to count how many users the
        ' configured filter/group/nested settings would select — used to give the
        ' admin immediate feedback about whether their configuration returns any users.
        ' 1. Builds a users URL with $select=id and a page size of GRAPH_PAGE_SIZE_TEST (999)
        '    so we can detect when the result set reaches it and report "More than 999"
        '    rather than an exact number.
        ' 2. Makes a single authenticated GET; returns the count on success or an
        '    error message on failure.

        Dim sTestUsers As String = ""
        Dim sResponse As String

        Dim azureUrl As String = BuildGraphUsersUrl("?$select=id", GRAPH_PAGE_SIZE_TEST, Az_Filter, Az_Group, Az_Nested, sCloud)

        Using client = New HttpClient()
            client.DefaultRequestHeaders.Add("Authorization", "Bearer " & sToken)
            ' Graph requires this header for advanced query parameters such as $count and some
            ' $filter forms.
            client.DefaultRequestHeaders.Add("ConsistencyLevel", "eventual")

            Dim response As Net.Http.HttpResponseMessage = client.GetAsync(New Uri(azureUrl)).Result

            If response.IsSuccessStatusCode Then
                ' Only the first page is counted and nextLink is not followed. A result of exactly
                ' 999 users is also reported as "More than 999".
                sTestUsers = Newtonsoft.Json.JsonConvert.DeserializeObject(response.Content.ReadAsStringAsync().Result)("value").count.ToString
                If sTestUsers = CStr(GRAPH_PAGE_SIZE_TEST) Then
                    sTestUsers = "More than " & GRAPH_PAGE_SIZE_TEST
                End If
                sResponse = "Connection successful. Users returned: " & sTestUsers & " [endpoint: " & AzureGraphHost(sCloud) & "]"
            Else
                sResponse = "error: " & DescribeGraphFailure(response, sCloud)
            End If

        End Using

        ' back to caller with result
        page.Response.Clear()
        page.Response.Write(sResponse)
        page.Response.End()

    End Sub

End Module
