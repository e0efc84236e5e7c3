Imports System.DirectoryServices
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports HtmlAgilityPack
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ErikEJ.SqlCe

Partial Module _Import2

  Public Sub RecordManualSyncUsernameAttr(cn As Object, sImportType As String, MapProjectFields As List(Of String), MapImportFields As List(Of String))
    ' If this manual run is started from the Sync panel, record the attribute
    ' that the sync "username" field is mapped to (per sync type), as we
    ' remember this value for manual syncs.
    '
    ' Stored in _Properties as "LastManualUsernameAttr_<synctype>", where
    ' <synctype> is the lower-cased import type.
    Try
      ' Only import types starting with "sync" are recorded, so a plain Import leaves the stored
      ' attribute untouched.
      If Not LCase(sImportType).StartsWith("sync") Then Exit Sub

      Dim i As Integer = MapProjectFields.IndexOf("username")
      ' The two lists are matched by index, so a shorter MapImportFields would have no entry for
      ' "username".
      If i = -1 OrElse i >= MapImportFields.Count Then Exit Sub

      ' Appending "" turns a Nothing mapping into an empty string, which the next line then skips.
      Dim sAttr As String = MapImportFields(i) & ""
      If sAttr = "" Then Exit Sub

      Dim sPropKey As String = "LastManualUsernameAttr_" & LCase(sImportType)

      ' Delete then insert keeps one row per key. Errors are swallowed, and a failure after the
      ' DELETE leaves no row for the key.
      Dim cmd = cn.CreateCommand
      cmd.CommandText = "DELETE FROM [_Properties] WHERE [property] = @prop"
      cmd.Parameters.AddWithValue("@prop", sPropKey)
      cmd.ExecuteNonQuery()
      cmd.Dispose()

      cmd = cn.CreateCommand
      cmd.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES (@prop, @val)"
      cmd.Parameters.AddWithValue("@prop", sPropKey)
      cmd.Parameters.AddWithValue("@val", sAttr)
      cmd.ExecuteNonQuery()
      cmd.Dispose()

    Catch
    End Try
  End Sub

  Public Function GetADDomains(cn As Object) As List(Of ADDomainSettings)
    Dim l As New List(Of ADDomainSettings)
    Dim d1 As New ADDomainSettings
    Dim d2 As New ADDomainSettings
    Dim sSecondDomain As String = ""

    Dim cmd = cn.CreateCommand
    cmd.CommandText = "SELECT * FROM _Properties"
    Dim r = cmd.ExecuteReader
    While r.Read
      ' Property names are matched case-insensitively. Appending "" turns DBNull values into empty
      ' strings.
      Select Case LCase("" & r.item("Property"))
        Case "adserver"
          d1.Server = "" & r.item("value")
        Case "adfilter"
          d1.Filter = "" & r.item("value")
        Case "adusername"
          d1.Username = "" & r.item("value")
        Case "adpassword"
          d1.Password = "" & r.item("value")
        Case "adserver2"
          d2.Server = "" & r.item("value")
        Case "adfilter2"
          d2.Filter = "" & r.item("value")
        Case "adusername2"
          d2.Username = "" & r.item("value")
        Case "adpassword2"
          d2.Password = "" & r.item("value")
        Case "adseconddomain"
          sSecondDomain = LCase("" & r.item("value"))
        Case "adusessl"
          d1.UseSSL = (LCase("" & r.item("value")) = "true")
        Case "adusessl2"
          d2.UseSSL = (LCase("" & r.item("value")) = "true")
      End Select
    End While
    r.Close()
    cmd.Dispose()

    ' Passwords are stored encrypted and decrypted only when non-empty.
    If d1.Password <> "" Then d1.Password = Crypto.DecryptSecure(d1.Password)
    If d2.Password <> "" Then d2.Password = Crypto.DecryptSecure(d2.Password)

    ' A blank filter falls back to all user objects in the directory.
    If Trim(d1.Filter) = "" Then d1.Filter = "(&(objectCategory=user))"
    If Trim(d2.Filter) = "" Then d2.Filter = "(&(objectCategory=user))"

    l.Add(d1)
    ' The first domain is always returned, even with an empty server. The second is added only
    ' when "adseconddomain" is "true" and its server is set.
    If sSecondDomain = "true" AndAlso Trim(d2.Server) <> "" Then l.Add(d2)

    Return l
  End Function

  Public Function CreateADEntry(sServer As String, sUsername As String, sPassword As String, bUseSSL As Boolean) As System.DirectoryServices.DirectoryEntry
    If bUseSSL = False Then
      ' If either credential is blank, no explicit credentials are passed, so a username without a
      ' password is ignored.
      If sUsername = "" Or sPassword = "" Then
        Return New System.DirectoryServices.DirectoryEntry("LDAP://" & sServer)
      Else
        Return New System.DirectoryServices.DirectoryEntry("LDAP://" & sServer, sUsername, sPassword)
      End If
    Else
      ' With SSL, the entry is bound with secure, encrypted authentication. Nothing credentials
      ' bind as the current process account.
      Dim oSecure As AuthenticationTypes = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption
      If sUsername = "" Or sPassword = "" Then
        Return New System.DirectoryServices.DirectoryEntry("LDAP://" & sServer, Nothing, Nothing, oSecure)
      Else
        Return New System.DirectoryServices.DirectoryEntry("LDAP://" & sServer, sUsername, sPassword, oSecure)
      End If
    End If

  End Function

  Public Function ValidateAzureToken(sToken As String, Optional sCloud As String = "") As Boolean
    Try
      Using client As HttpClient = New HttpClient()
        client.DefaultRequestHeaders.Add("Authorization", "Bearer " & sToken)
        Dim oResponse As HttpResponseMessage = client.GetAsync(New Uri(AzureGraphHost(sCloud) & "/v1.0/users?$top=1&$select=id")).Result
        ' Only a 401 rejects the token. Any other status, including 403 or a server error, returns
        ' True.
        Return (oResponse.StatusCode <> HttpStatusCode.Unauthorized)
      End Using
    Catch ex As Exception
      Return False
    End Try
  End Function

  ' -----------------------------------------------------------------------
  ' Builds the opening Microsoft Graph "users" URL, given a non-empty $select
  ' clause.  Handles every combination of:
  '    - standard vs 'include nested members' (transitive) mode for groups
  '    - empty group (all users), 'all' filter, or a custom filter expression
  ' When no group is given and the filter is empty, the users are filtered
  ' server-side on userType eq 'Member' and accountEnabled eq true to exclude
  ' guests and disabled accounts; the filter 'all' removes this filter.
  ' Guest exclusion is NOT applied for group members (direct or nested) and
  ' NOT applied for manually-entered $filter expressions - manual filters get
  ' exactly what the admin typed.
  '
  ' Returns the full URL, ready for client.GetAsync / client.GetStreamAsync.
  ' -----------------------------------------------------------------------
  Private Function BuildGraphUsersUrl(sSelect As String, iTop As Integer, Az_Filter As String, Az_Group As String, Az_Nested As String, Optional sCloud As String = "") As String
    Dim sGraphHost As String = AzureGraphHost(sCloud)
    Dim sUrl As String
    ' The nested flag accepts "true" or "on", case-insensitively.
    Dim bNested As Boolean = (LCase(Az_Nested & "") = "true" OrElse LCase(Az_Nested & "") = "on")
    If Az_Group = "" Then
      If Trim(Az_Filter & "") = "" Then
        ' The default member/enabled filter and the 'all' keyword apply only when no group is
        ' given.
        Az_Filter = "userType eq 'Member' and accountEnabled eq true"
      ElseIf LCase(Trim(Az_Filter)) = "all" Then
        Az_Filter = ""
      End If
    End If

    If Az_Group <> "" AndAlso bNested <> False Then
      sUrl = sGraphHost & "/v1.0/groups/" & System.Uri.EscapeDataString(Az_Group) & "/transitiveMembers/microsoft.graph.user" & sSelect & "&$top=" & iTop & "&$count=true"
    ElseIf Az_Group <> "" Then
      sUrl = sGraphHost & "/v1.0/groups/" & System.Uri.EscapeDataString(Az_Group) & "/members/microsoft.graph.user" & sSelect & "&$top=" & iTop & "&$count=true"
    Else
      ' Graph advanced queries such as $count need the ConsistencyLevel: eventual header that the
      ' callers add.
      sUrl = sGraphHost & "/v1.0/users" & sSelect & "&$top=" & iTop & "&$count=true"
    End If

    If Az_Filter <> "" Then
      ' The filter is URL-escaped, so the admin's expression is sent unchanged.
      sUrl = sUrl & "&$filter=" & System.Uri.EscapeDataString(Az_Filter)
    End If

    Return sUrl
  End Function

  Public Function GetAzureJson_Preview(sAccessToken As String, Fieldlist As List(Of String), Az_Filter As String, Az_Group As String, Az_Nested As String, Optional sCloud As String = "", Optional ByRef sGraphError As String = "") As Object
    Dim sJson = ""

    ' Build a minimal $select clause from the requested sync/import fields,
    ' plus the key so each user's id can be retrieved.
    Dim lFields As New List(Of String)
    For Each sField In Fieldlist
      ' Extension attributes and manager are left out of the preview $select. They are not plain
      ' user properties.
      If sField IsNot Nothing AndAlso sField.Trim() <> "" AndAlso Not sField.StartsWith("extensionAttribute") AndAlso LCase(sField) <> "manager" Then
        lFields.Add(sField)
      End If
    Next
    If lFields.IndexOf("id") = -1 Then lFields.Add("id")

    Dim sUrl As String = BuildGraphUsersUrl("?$select=" & String.Join(",", lFields.ToArray()), GRAPH_PAGE_SIZE_PREVIEW, Az_Filter, Az_Group, Az_Nested, sCloud)

    Using client As HttpClient = New HttpClient()
      client.DefaultRequestHeaders.Add("Authorization", "Bearer " & sAccessToken)
      client.DefaultRequestHeaders.Add("ConsistencyLevel", "eventual")
      Dim oResponse As HttpResponseMessage = client.GetAsync(New Uri(sUrl)).Result
      ' Retry up to 3 times on 429 (rate limited) after Retry-After seconds
      Dim iRetry As Integer = 0
      ' This allows at most 4 requests in total.
      While CInt(oResponse.StatusCode) = 429 AndAlso iRetry < 3
        ' The wait is 5 seconds when Retry-After is missing or given as a date rather than a
        ' delta.
        Dim iWait As Integer = 5
        If oResponse.Headers.RetryAfter IsNot Nothing Then
          If oResponse.Headers.RetryAfter.Delta.HasValue Then iWait = CInt(oResponse.Headers.RetryAfter.Delta.Value.TotalSeconds)
        End If
        System.Threading.Thread.Sleep(iWait * 1000)
        oResponse = client.GetAsync(New Uri(sUrl)).Result
        iRetry += 1
      End While
      If oResponse.IsSuccessStatusCode Then
        ' Only the "value" array of the first page is kept, so the preview shows at most 20 users.
        sJson = JsonConvert.SerializeObject(JsonConvert.DeserializeObject(oResponse.Content.ReadAsStringAsync.Result)("value"))
      Else
        sGraphError = DescribeGraphFailure(oResponse, sCloud)
        Return Nothing
      End If
    End Using

    Return JsonConvert.DeserializeObject(sJson)
  End Function

  Public Function GetAzureJson_Import(sAccessToken As String, MapImportFields As List(Of String), MapProjectFields As List(Of String), Az_Filter As String, Az_Group As String, Az_Nested As String, Optional sCloud As String = "", Optional ByRef sGraphError As String = "") As Object
    ' Builds the Microsoft Graph URL for the import fetch and reads the response.
    ' When a group is given, its members sub-resource is used (transitiveMembers
    ' when nested members are included); otherwise fall back to /users for all users.
    ' The JSON array is filled page by page by GetAzureJson_NextPage.
    Dim sJsonArray As New System.Text.StringBuilder
    Dim i As Integer

    ' Derive the $select clause from the Project field list.
    ' The image-file field is excluded.  The key attribute is always requested
    ' so every returned object has an identifier.
    ' The manager field is not requested in $select - it is fetched
    ' separately (see AddGraphManagers below).
    Dim lFields As New List(Of String)
    Dim bExtAttr As Boolean = False
    Dim bManager As Boolean = False
    For i = 0 To MapImportFields.Count - 1
      ' Every MapImportFields index is also used to read MapProjectFields, so the two lists must
      ' be the same length.
      If LCase(MapProjectFields(i) <> "image file") Then
        If MapImportFields(i) IsNot Nothing AndAlso MapImportFields(i).StartsWith("extensionAttribute") Then
          bExtAttr = True
        ElseIf MapImportFields(i) IsNot Nothing AndAlso LCase(MapImportFields(i).Trim()) = "manager" Then
          bManager = True
        ElseIf MapImportFields(i) IsNot Nothing AndAlso MapImportFields(i).Trim() <> "" AndAlso lFields.IndexOf(MapImportFields(i)) = -1 Then
          lFields.Add(MapImportFields(i))
        End If
      End If
    Next
    ' In Graph, extensionAttribute1-15 are nested under onPremisesExtensionAttributes, so the
    ' parent property is requested instead.
    If bExtAttr AndAlso lFields.IndexOf("onPremisesExtensionAttributes") = -1 Then lFields.Add("onPremisesExtensionAttributes")
    ' The id is always requested so that each result can be matched to its manager and to existing
    ' records.
    If lFields.IndexOf("id") = -1 Then lFields.Add("id")

    ' When including nested members the standard /members/microsoft.graph.user endpoint is
    ' direct-only.  The transitiveMembers sub-resource - same parent path, different
    ' leaf - returns every user reachable through any chain of nested groups.
    Dim sUrl As String = BuildGraphUsersUrl("?$select=" & String.Join(",", lFields.ToArray()), GRAPH_PAGE_SIZE_IMPORT, Az_Filter, Az_Group, Az_Nested, sCloud)

    Using client As HttpClient = New HttpClient()
      client.DefaultRequestHeaders.Add("Authorization", "Bearer " & sAccessToken)
      client.DefaultRequestHeaders.Add("ConsistencyLevel", "eventual")
      Try
        GetAzureJson_NextPage(client, sUrl, sJsonArray, sCloud)
      Catch exp1 As HttpRequestException
        sGraphError = exp1.Message
        Return Nothing
      End Try
      ' The builder holds the objects from all pages as comma-separated JSON. If nothing was
      ' returned, this gives an empty array.
      Dim oResult As JArray = JArray.Parse("[" & sJsonArray.ToString & "]")
      ' Post-process manager: when the import field mapping includes 'manager',
      ' the managers are fetched separately and attached to the results.
      If bManager Then
        ' The managers are added after all pages have been read, using the same client and
        ' headers.
        AddGraphManagers(client, oResult, sCloud)
      End If
      Return oResult
    End Using

  End Function

End Module
