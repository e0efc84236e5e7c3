Imports System.Data.SQLite

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Prepares a newly created project database. It sets the admin password hash, removes the
    ''' "user" employee, generates eight admin backup codes and resets the notification event list.
    ''' The plain backup codes are returned comma-separated and are not stored anywhere. Only their
    ''' SHA-256 hashes go into _Properties.
    ''' </summary>
    Private Function InitialiseNewProject(sRootPath As String, sProjectName As String, sAdminPwd As String) As String
        Dim cn As Object = Nothing
        opendb(cn, sRootPath, sProjectName)

        Dim sAdminPwdHash As String = Crypto.HashPassword(sAdminPwd)
        Dim cmd As Object = cn.CreateCommand
        ' Usernames are matched in lower case, so an account named "Admin" or "ADMIN" also
        ' receives the new password.
        cmd.CommandText = "UPDATE [_Employees] SET [password] = @pwd WHERE LOWER([username]) = 'admin'"
        cmd.Parameters.AddWithValue("@pwd", sAdminPwdHash)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = cn.CreateCommand
        cmd.CommandText = "DELETE FROM [_Employees] WHERE LOWER([username]) = 'user'"
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        Dim rng = New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim sha = New System.Security.Cryptography.SHA256CryptoServiceProvider()
        ' The alphabet has 32 characters with I, O, 0 and 1 left out. Because 256 is a multiple of
        ' 32, b(0) Mod 32 picks each character with equal likelihood.
        Dim chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim backupCodes(7) As String

        ' Each of the 8 codes is three groups of four characters joined by dashes, for example
        ' "ABCD-EFGH-JKLM", which is 14 characters in all.
        For g As Integer = 0 To 7
            Dim sGroup As New System.Text.StringBuilder()
            For gi As Integer = 0 To 2
                If gi > 0 Then sGroup.Append("-"c)
                For ci As Integer = 0 To 3
                    Dim b(0) As Byte
                    rng.GetBytes(b)
                    sGroup.Append(chars(b(0) Mod chars.Length))
                Next
            Next
            backupCodes(g) = sGroup.ToString()
            ' The stored value is the SHA-256 of the code's ASCII bytes, including the dashes,
            ' written as lowercase hex without separators. A code must therefore be hashed in
            ' exactly this form to match.
            Dim sCodeHash As String = BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(backupCodes(g)))).Replace("-", "").ToLowerInvariant()
            ' The keys are AdminBackupCode_1 to AdminBackupCode_8. The old row is deleted first so
            ' that each key keeps a single value.
            Dim sCodeKey As String = "AdminBackupCode_" & (g + 1).ToString

            Dim cmdP As Object = cn.CreateCommand
            cmdP.CommandText = "DELETE FROM [_Properties] WHERE [property] = @key"
            cmdP.Parameters.AddWithValue("@key", sCodeKey)
            cmdP.ExecuteNonQuery()
            cmdP.Dispose()

            Dim cmdC As Object = cn.CreateCommand
            cmdC.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES (@key, @val)"
            cmdC.Parameters.AddWithValue("@key", sCodeKey)
            cmdC.Parameters.AddWithValue("@val", sCodeHash)
            cmdC.ExecuteNonQuery()
            cmdC.Dispose()
        Next

        ' The default notification events are stored as a single pipe-separated value under
        ' 'notificationevents', replacing any earlier list.
        Dim defaultEvents As String = "booking_created|booking_cancelled|request_assigned|move_requested|move_approved|move_denied|desk_changed"
        Dim cmdDelEvt As Object = cn.CreateCommand
        cmdDelEvt.CommandText = "DELETE FROM [_Properties] WHERE [property] = 'notificationevents'"
        cmdDelEvt.ExecuteNonQuery()
        cmdDelEvt.Dispose()
        Dim cmdInsEvt As Object = cn.CreateCommand
        cmdInsEvt.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES ('notificationevents', @val)"
        cmdInsEvt.Parameters.AddWithValue("@val", defaultEvents)
        cmdInsEvt.ExecuteNonQuery()
        cmdInsEvt.Dispose()

        cn.Close()
        Return String.Join(",", backupCodes)
    End Function

    ''' <summary>
    ''' Deletes a project folder named in the form, but only when the name passes
    ''' IsProjectFolderName, the folder exists under the root and it holds a project.sdf, a
    ''' project.db or a sqlserver.txt data file. The response is empty on success and an "Error:
    ''' ..." text if deleting throws. A blank name writes no response at all.
    ''' </summary>
    Public Sub DeleteProject()
        Dim sError As String = ""
        Dim sRootPath As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")

        If Trim(sProject) <> "" Then
            If IsProjectFolderName(sProject) AndAlso IO.Directory.Exists(sRootPath & sProject) AndAlso (IO.File.Exists(sRootPath & sProject & "\data\project.sdf") Or IO.File.Exists(sRootPath & sProject & "\data\project.db") Or IO.File.Exists(sRootPath & sProject & "\data\sqlserver.txt")) Then
                ' the folder exists and it's a project folder
                Try
                    ' Pooled SQLite connections and unfinalised objects can keep the database file
                    ' open. Clearing the pools and running the finalisers releases those handles
                    ' before the delete.
                    SQLiteConnection.ClearAllPools()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    ' delete the database files
                    If IO.File.Exists(sRootPath & sProject & "\data\project.sdf") Then IO.File.Delete(sRootPath & sProject & "\data\project.sdf")
                    If IO.File.Exists(sRootPath & sProject & "\data\project.db") Then IO.File.Delete(sRootPath & sProject & "\data\project.db")
                    ' delete the folder and all its subfolders
                    IO.Directory.Delete(sRootPath & sProject, True)
                    ' add event to the log
                    If IO.File.Exists(sRootPath & "_engine\hosted.txt") Then AddEventToHostedLog(sRootPath, "Delete project: " & sProject, Me.Page)
                Catch ex As Exception
                    ' return error message
                    sError = "Error: Cannot delete folder '" & sProject & "'. " & ex.Message
                End Try
            End If

            Response.Clear()
            Response.Write(sError)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a name only when it contains no invalid file-name characters, which include path
    ''' separators, so the folder can only sit directly under the root. A name made only of dots and
    ''' spaces, such as ".." or ". ", is rejected.
    ''' </summary>
    Private Shared Function IsProjectFolderName(sName As String) As Boolean
        If sName.TrimEnd("."c, " "c) = "" Then Return False
        Return sName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0
    End Function

    Public Sub LoadProjects()
        Dim sHTML As String = ""

        sHTML = GetProjectList(GetRoot_FromEngine(Request), Me.Page)

        Response.Clear()
        Response.Write(sHTML)
        Response.End()
    End Sub

    ''' <summary>
    ''' Sets the project-management password. The hash replaces the 'Manage Projects Password' row
    ''' and is copied into both the Application object and this session. A blank password changes
    ''' nothing and writes no response.
    ''' </summary>
    Public Sub AssignManagePassword()
        Dim cn As SQLiteConnection = Nothing
        Dim sRootPath As String = GetRoot_FromEngine(Request)
        Dim sPassword As String = Request.Form("password")

        ' hash password to be stored in the database
        If Trim(sPassword) <> "" Then

            sPassword = Crypto.HashPassword(sPassword)

            cn = OpenAppDb(sRootPath)

            Dim sSQL As String = "DELETE from [_ApplicationProperties] where [name] = 'Manage Projects Password'"
            Dim cmd As Object = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            sSQL = "INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES ('Manage Projects Password', @password)"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@password", sPassword)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            cn.Close()

            ' store it temporarily in the Application object (faster for the server than accessing the database every time)
            Application("ManageProjectsPassword") = sPassword
            Session("ManageProjectsPassword") = sPassword

            Response.Clear()
            Response.Write("OK")
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Signs the session out of project management by blanking its stored password value, which
    ''' also clears the "SSO_AUTHENTICATED" marker.
    ''' </summary>
    Public Sub ManageLogout()

        Session("ManageProjectsPassword") = ""

        Response.Clear()
        Response.Write("OK")
        Response.End()

    End Sub

    ''' <summary>
    ''' Starts a single sign-on for project management by redirecting to the Azure authorisation URL
    ''' with the state "manage_sso". It shows an error instead when the client id or tenant is not
    ''' set.
    ''' </summary>
    Public Sub ManageSSO_InitLogin()
        Dim clientId As String = "" & Application("ManageSSOClientID")
        Dim tenant As String = "" & Application("ManageSSOTenant")
        If clientId = "" OrElse tenant = "" Then
            SSO_ShowError(Me.Page, "Management SSO is not configured.")
            Return
        End If
        Dim redirectUri As String = SSO_GetRedirectURI(Request)
        Dim authUrl As String = AzureBuildAuthURL(tenant, clientId, redirectUri, "openid profile email User.Read", "manage_sso", "", "" & Application("ManageSSOCloud"))
        ' Passing False and then calling CompleteRequest ends the request without
        ' Response.Redirect throwing a ThreadAbortException.
        Response.Redirect(authUrl, False)
        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Handles the return from the Azure sign-in. It reads the code or error from the posted form,
    ''' exchanges the code for a token and, when a group is configured, requires membership of that
    ''' group. On success the session gets the same "SSO_AUTHENTICATED" value slot that the password
    ''' sign-in uses, and the user is redirected to default.aspx.
    ''' </summary>
    Public Sub ManageSSO_HandleCallback()
        Dim sCode As String = If(Request.Form("code"), "")
        Dim sError As String = If(Request.Form("error_description"), "")
        If sError <> "" Then
            SSO_ShowError(Me.Page, sError)
            Return
        End If
        If sCode = "" Then
            SSO_ShowError(Me.Page, "No authorization code received.")
            Return
        End If

        Dim clientId As String = "" & Application("ManageSSOClientID")
        Dim clientSecret As String = "" & Application("ManageSSOClientSecret")
        Dim tenant As String = "" & Application("ManageSSOTenant")
        Dim groupId As String = "" & Application("ManageSSOGroup")
        Dim cloud As String = "" & Application("ManageSSOCloud")

        If clientId = "" OrElse tenant = "" Then
            SSO_ShowError(Me.Page, "Management SSO is not configured.")
            Return
        End If

        ' The stored secret is encrypted by SaveManageSSO. If decryption throws, the exception is
        ' ignored and the value is left as it was.
        If clientSecret <> "" Then
            Try
                clientSecret = Crypto.DecryptSecure(clientSecret)
            Catch
            End Try
        End If
        If clientSecret = "" Then
            SSO_ShowError(Me.Page, "SSO client secret is missing or invalid.")
            Return
        End If

        ' Acquire token via MSAL and check the group membership
        Dim sGroupError As String = ""
        Try
            Dim redirectUri As String = SSO_GetRedirectURI(Request)
            Dim authResult As Microsoft.Identity.Client.AuthenticationResult = AzureAcquireToken(clientId, clientSecret, tenant, redirectUri, sCode, {"openid", "profile", "email", "User.Read"}, cloud)

            ' use the access token to check the user's group membership
            If groupId <> "" Then
                sGroupError = CheckManageSSOGroupMembership(authResult.AccessToken, groupId, cloud)
            End If
        Catch ex As Exception
            sGroupError = "Authentication failed: " & ex.Message
        End Try

        If sGroupError <> "" Then
            SSO_ShowError(Me.Page, sGroupError)
            Return
        End If

        Session("ManageProjectsPassword") = "SSO_AUTHENTICATED"
        Response.Redirect("default.aspx", False)
        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Returns "" when the signed-in user belongs to the group and an explanatory message
    ''' otherwise. It asks Microsoft Graph's checkMemberGroups for the single group id, and the
    ''' response's "value" array lists the requested ids the user is a member of.
    ''' </summary>
    Public Function CheckManageSSOGroupMembership(sUserToken As String, sGroupId As String, Optional sCloud As String = "") As String
        sGroupId = sGroupId.Trim()
        Try
            ' This sets TLS 1.2 for the whole process, not only for this request.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Using hc As New Net.Http.HttpClient()
                hc.DefaultRequestHeaders.Add("Authorization", "Bearer " & sUserToken)
                Dim sBody As String = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.groupIds = New String() {sGroupId}})
                Using content As New Net.Http.StringContent(sBody, System.Text.Encoding.UTF8, "application/json")
                    ' The .Result calls block this request thread until Graph answers.
                    Dim resp As Net.Http.HttpResponseMessage = hc.PostAsync(New Uri(AzureGraphHost(sCloud) & "/v1.0/me/checkMemberGroups"), content).Result
                    Dim sJson As String = resp.Content.ReadAsStringAsync().Result
                    If Not resp.IsSuccessStatusCode Then
                        ' Surface the real Graph error instead of the generic 403 text.
                        Dim sGraphMsg As String = ""
                        Try
                            ' Graph errors carry their text in error.message. If the body is not
                            ' in that shape, the parse failure is ignored and only the status code
                            ' is reported.
                            sGraphMsg = CStr(Newtonsoft.Json.Linq.JObject.Parse(sJson)("error")("message"))
                        Catch
                        End Try
                        Return "Could not verify group membership — Microsoft Graph returned " & CInt(resp.StatusCode) & If(sGraphMsg = "", "", ": " & sGraphMsg) & ". Check that the Group ID is the group's Object ID (a GUID) from Entra ID."
                    End If
                    Dim obj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(sJson)
                    If obj("value") IsNot Nothing Then
                        For Each gMatch As Newtonsoft.Json.Linq.JToken In obj("value")
                            ' Group ids are GUIDs, so they are compared without regard to case. A
                            ' match anywhere in the array grants access, and an empty or missing
                            ' array falls through to the access-denied message.
                            If String.Equals(gMatch.ToString(), sGroupId, StringComparison.OrdinalIgnoreCase) Then Return ""
                        Next
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return "Could not verify group membership: " & ex.Message
        End Try
        Return "Access denied — your account is not a member of the required group."
    End Function

    ''' <summary>
    ''' Saves the management SSO settings from the form to the application database and mirrors
    ''' every value into the Application object, so changes take effect without a restart. The cloud
    ''' name is stored in lower case.
    ''' </summary>
    Public Sub SaveManageSSO()
        Dim cn As SQLiteConnection = OpenAppDb(GetRoot_FromEngine(Request))
        Dim sEnabled As String = If(Request.Form("enabled"), "")
        Dim sClientId As String = If(Request.Form("clientid"), "")
        Dim sClientSecret As String = If(Request.Form("clientsecret"), "")
        Dim sTenant As String = If(Request.Form("tenant"), "")
        Dim sGroupId As String = If(Request.Form("groupid"), "")
        Dim sFallback As String = If(Request.Form("fallback"), "")
        Dim sCloud As String = LCase(If(Request.Form("cloud"), ""))

        ' A blank secret field keeps the existing encrypted secret, so the form can be re-saved
        ' without typing the secret again. A new secret is encrypted before it is stored.
        If sClientSecret <> "" Then
            sClientSecret = Crypto.EncryptSecure(sClientSecret)
        Else
            sClientSecret = "" & Application("ManageSSOClientSecret")
        End If

        SaveAppProperty(cn, "ManageSSOEnabled", sEnabled)
        SaveAppProperty(cn, "ManageSSOClientID", sClientId)
        SaveAppProperty(cn, "ManageSSOClientSecret", sClientSecret)
        SaveAppProperty(cn, "ManageSSOTenant", sTenant)
        SaveAppProperty(cn, "ManageSSOGroup", sGroupId)
        SaveAppProperty(cn, "ManageSSOFallback", sFallback)
        SaveAppProperty(cn, "ManageSSOCloud", sCloud)
        cn.Close()

        Application("ManageSSOEnabled") = sEnabled
        Application("ManageSSOClientID") = sClientId
        Application("ManageSSOClientSecret") = sClientSecret
        Application("ManageSSOTenant") = sTenant
        Application("ManageSSOGroup") = sGroupId
        Application("ManageSSOFallback") = sFallback
        Application("ManageSSOCloud") = sCloud

        Response.Clear()
        Response.Write("OK")
        Response.End()
    End Sub

    ''' <summary>
    ''' Turns management SSO off by storing blank values, rather than deleting rows, both in the
    ''' database and in the Application object.
    ''' </summary>
    Public Sub RemoveManageSSO()
        Dim cn As SQLiteConnection = OpenAppDb(GetRoot_FromEngine(Request))
        SaveAppProperty(cn, "ManageSSOEnabled", "")
        SaveAppProperty(cn, "ManageSSOClientID", "")
        SaveAppProperty(cn, "ManageSSOClientSecret", "")
        SaveAppProperty(cn, "ManageSSOTenant", "")
        SaveAppProperty(cn, "ManageSSOGroup", "")
        SaveAppProperty(cn, "ManageSSOFallback", "")
        SaveAppProperty(cn, "ManageSSOCloud", "")
        cn.Close()
        Application("ManageSSOEnabled") = ""
        Application("ManageSSOClientID") = ""
        Application("ManageSSOClientSecret") = ""
        Application("ManageSSOTenant") = ""
        Application("ManageSSOGroup") = ""
        Application("ManageSSOFallback") = ""
        Application("ManageSSOCloud") = ""
        Response.Clear()
        Response.Write("OK")
        Response.End()
    End Sub

    ''' <summary>
    ''' Writes one name/value pair by deleting any existing rows with that name and inserting a new
    ''' one, so each name ends up with a single row.
    ''' </summary>
    Private Sub SaveAppProperty(cn As SQLiteConnection, sName As String, sValue As String)
        Dim del As SQLiteCommand = cn.CreateCommand()
        del.CommandText = "DELETE FROM [_ApplicationProperties] WHERE [name] = @name"
        del.Parameters.AddWithValue("@name", sName)
        del.ExecuteNonQuery()
        del.Dispose()
        Dim ins As SQLiteCommand = cn.CreateCommand()
        ins.CommandText = "INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES (@name, @value)"
        ins.Parameters.AddWithValue("@name", sName)
        ins.Parameters.AddWithValue("@value", sValue)
        ins.ExecuteNonQuery()
        ins.Dispose()
    End Sub

    ''' <summary>
    ''' Removes the management password and the stored ManageBackupCode_ rows, then blanks the value
    ''' in both the Application object and this session. It acts only when the session already holds
    ''' a non-blank value, a password hash or the SSO marker, and it never writes a response.
    ''' </summary>
    Public Sub RemoveManagePassword()
        Dim cn As SQLiteConnection = Nothing
        Dim sRootPath As String = GetRoot_FromEngine(Request)

        If Session("ManageProjectsPassword") <> "" Then

            cn = OpenAppDb(sRootPath)

            Dim sSQL As String = "DELETE from [_ApplicationProperties] where [name] = 'Manage Projects Password'"
            Dim cmd As Object = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            sSQL = "DELETE from [_ApplicationProperties] where [name] LIKE 'ManageBackupCode_%'"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            cn.Close()

            Application("ManageProjectsPassword") = ""
            Session("ManageProjectsPassword") = ""
        End If
    End Sub

End Class
