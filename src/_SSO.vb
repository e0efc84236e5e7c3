Imports Microsoft.Identity.Client
Imports System.Web

Module _SSO

    ''' <summary>
    ''' Fills the four ByRef outputs from the _Properties key/value table; defaults are assigned
    ''' first, so a missing row leaves SSO, fallback and auto-provisioning off and the email field
    ''' as "username".
    ''' </summary>
    Public Sub SSO_GetSettings(ByVal cn As Object, ByRef bEnabled As Boolean, ByRef bFallbackEnabled As Boolean, ByRef bAutoProvision As Boolean, ByRef sEmailField As String)

        bEnabled = False
        bFallbackEnabled = False
        bAutoProvision = False
        sEmailField = "username"

        Dim sq As Object = cn.CreateCommand
        sq.CommandText = "SELECT [property], [value] FROM [_Properties]"
        Dim r As Object = sq.ExecuteReader
        ' Property names are lowercased before matching, and a flag is on only when its value
        ' lowercases to "true", so "TRUE" enables it but "yes" or "1" do not; when a name appears
        ' in several rows, the last row read wins.
        Do While r.Read()
            Select Case LCase("" & r.Item("property"))
                Case "ssoenabled"        : bEnabled = (LCase("" & r.Item("value")) = "true")
                Case "ssofallbackenabled" : bFallbackEnabled = (LCase("" & r.Item("value")) = "true")
                Case "ssoautoprovision"   : bAutoProvision = (LCase("" & r.Item("value")) = "true")
                Case "ssoemailfield"
                    ' A blank or whitespace value is ignored, so the lookup column never becomes
                    ' empty.
                    Dim sVal As String = ("" & r.Item("value")).Trim
                    If sVal <> "" Then sEmailField = sVal
            End Select
        Loop
        r.Close()
        sq.Dispose()

    End Sub

    ''' <summary>
    ''' Starts sign-in: loads the Azure settings, checks the three required values, issues a fresh
    ''' state nonce and redirects the browser to the URL built by AzureBuildAuthURL.
    ''' </summary>
    Public Sub SSO_InitLogin(ByVal page As System.Web.UI.Page, ByVal sProjectName As String, ByVal sRootPath As String)

        Dim sTenantId As String = ""
        Dim sClientId As String = ""
        Dim sClientSecret As String = ""
        Dim sEmailDomain As String = ""
        Dim sAdminGroup As String = ""
        Dim sStaffGroup As String = ""
        Dim sClientGroup As String = ""
        Dim sAzureCloud As String = ""
        Dim cn As Object

        Try
            opendb(cn, sRootPath, sProjectName)
            GetAzureSettings(sTenantId, sClientId, sClientSecret, sEmailDomain, sAdminGroup, sStaffGroup, sClientGroup, cn)
            sAzureCloud = GetAzureCloud(cn)
            ' The connection is needed here only for settings, so it is closed before any
            ' redirect.
            cn.Close()
        Catch ex As Exception
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            SSO_ShowError(page, "SSO configuration error: " & ex.Message)
            Exit Sub
        End Try

        ' All three values must be non-empty; otherwise the user sees a configuration message
        ' instead of being sent to the provider.
        If sTenantId = "" OrElse sClientSecret = "" OrElse sClientId = "" Then
            SSO_ShowError(page, "SSO is not fully configured for this project (Client ID, Tenant ID, and Client Secret are all required). Please contact your administrator.")
            Exit Sub
        End If

        Dim sRedirectURI As String = SSO_GetRedirectURI(page.Request)
        Dim sNonce As String = SSO_NewStateNonce()
        ' The nonce is stored in a project-named cookie so the callback can match it against the
        ' returned state; Secure and HttpOnly keep it off plain HTTP and out of page script.
        Dim oStateCookie As New HttpCookie(sProjectName & "_obbelia_ssostate", sNonce)
        oStateCookie.HttpOnly = True
        oStateCookie.Secure = True
        oStateCookie.Path = "/; SameSite=None" ' Mono's HttpCookie has no SameSite property; the attribute rides on the path
        page.Response.Cookies.Add(oStateCookie)
        ' Example: project "Sales" with nonce "A1B2…" gives state "sso|Sales|A1B2…", the exact
        ' string SSO_HandleCallback rebuilds and compares.
        Dim sState As String = "sso|" & sProjectName & "|" & sNonce
        Dim sAuthURL As String = AzureBuildAuthURL(sClientSecret, sTenantId, sRedirectURI, "openid profile email User.Read", sState, "", sAzureCloud)

        ' Redirect with False does not stop the request by itself, so Response.End is called to
        ' finish it.
        page.Response.Redirect(sAuthURL, False)
        page.Response.End()

    End Sub

    ''' <summary>
    ''' Handles the provider's reply, read here from posted form fields error, code and state.
    ''' Checks run in order (provider error, missing code, state nonce) before any database work;
    ''' the connection opened after that is either passed to SSO_EstablishSession or closed on each
    ''' failure branch.
    ''' </summary>
    Public Sub SSO_HandleCallback(ByVal page As System.Web.UI.Page, ByVal sProjectName As String, ByVal sRootPath As String)

        Dim sError As String = page.Request.Form("error")
        If sError <> "" Then
            SSO_ShowError(page, "Authentication failed: " & sError & " — " & page.Request.Form("error_description"))
            Exit Sub
        End If

        Dim sCode As String = page.Request.Form("code")
        If sCode = "" Then
            SSO_ShowError(page, "Authentication failed: No authorization code received.")
            Exit Sub
        End If

        Dim oStateCookie As HttpCookie = page.Request.Cookies(sProjectName & "_obbelia_ssostate")
        Dim sExpectedNonce As String = If(oStateCookie Is Nothing, "", "" & oStateCookie.Value)
        ' The state cookie is expired before the comparison whatever the outcome, so each nonce
        ' serves at most one callback; a replayed post finds no cookie and fails.
        Dim oExpired As New HttpCookie(sProjectName & "_obbelia_ssostate", "")
        oExpired.HttpOnly = True
        oExpired.Secure = True
        oExpired.Path = "/; SameSite=None" ' Mono's HttpCookie has no SameSite property; the attribute rides on the path
        oExpired.Expires = DateTime.Now.AddDays(-1)
        page.Response.Cookies.Add(oExpired)
        ' Ordinal comparison of the whole state string; a missing cookie yields an empty nonce,
        ' which always fails here.
        If sExpectedNonce = "" OrElse Not String.Equals("" & page.Request.Form("state"), "sso|" & sProjectName & "|" & sExpectedNonce, StringComparison.Ordinal) Then
            SSO_ShowError(page, "Authentication failed: The sign-in request could not be verified. Please try signing in again.")
            Exit Sub
        End If

        Dim sTenantId As String = ""
        Dim sClientId As String = ""
        Dim sClientSecret As String = ""
        Dim sEmailDomain As String = ""
        Dim sAdminGroup As String = ""
        Dim sStaffGroup As String = ""
        Dim sClientGroup As String = ""
        Dim cn As Object
        Dim bSSOEnabled As Boolean, bFallbackEnabled As Boolean, bAutoProvision As Boolean
        Dim sEmailField As String = "username"
        Dim sAzureCloud As String = ""

        Try
            opendb(cn, sRootPath, sProjectName)
            GetAzureSettings(sTenantId, sClientId, sClientSecret, sEmailDomain, sAdminGroup, sStaffGroup, sClientGroup, cn)
            ' cn is left open after this block because the employee lookup, provisioning and
            ' session setup below reuse it.
            SSO_GetSettings(cn, bSSOEnabled, bFallbackEnabled, bAutoProvision, sEmailField)
            sAzureCloud = GetAzureCloud(cn)
        Catch ex As Exception
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            SSO_ShowError(page, "Database error during SSO: " & ex.Message)
            Exit Sub
        End Try

        Dim sEmail As String = ""
        Dim sFirstName As String = ""
        Dim sLastName As String = ""

        Try
            ' Both this call and SSO_InitLogin derive the URI from the request URL without its
            ' query, so the two agree only when the callback arrives at the path the login started
            ' from.
            Dim sRedirectURI As String = SSO_GetRedirectURI(page.Request)
            Dim aScopes As String() = {"openid", "profile", "email", "User.Read"}
            Dim oResult As AuthenticationResult = AzureAcquireToken(sTenantId, sClientId, sClientSecret, sRedirectURI, sCode, aScopes, sAzureCloud)

            ' The account username is preferred; the email claim is used only when that is empty.
            ' Given and family names stay empty if their claims are absent.
            sEmail = oResult.Account.Username
            For Each c As System.Security.Claims.Claim In oResult.ClaimsPrincipal.Claims
                Select Case c.Type
                    Case "given_name" : sFirstName = c.Value
                    Case "family_name" : sLastName = c.Value
                    Case "email" : If sEmail = "" Then sEmail = c.Value
                End Select
            Next
        Catch ex As Exception
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            ' Inner exception messages are appended so the page shows the root cause, e.g. "A → B
            ' → C" for two nested exceptions.
            Dim sMsg As String = ex.Message
            Dim oInner As Exception = ex.InnerException
            Do While Not oInner Is Nothing
                sMsg &= " → " & oInner.Message
                oInner = oInner.InnerException
            Loop
            SSO_ShowError(page, "Token exchange failed: " & sMsg)
            Exit Sub
        End Try

        If sEmail = "" Then
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            SSO_ShowError(page, "Authentication failed: Could not determine your identity. Please contact your administrator.")
            Exit Sub
        End If

        Dim sUsername As String = ""
        Try
            Dim sq As Object = cn.CreateCommand
            ' The configured column name is bracket-quoted with any ']' doubled (e.g. "e]mail"
            ' becomes [e]]mail]), while the email itself goes in as a parameter; both sides are
            ' lowercased so matching ignores case, and only the first matching row is read.
            sq.CommandText = "SELECT [username] FROM [_Employees] WHERE LOWER([" & sEmailField.Replace("]", "]]") & "]) = LOWER(@email)"
            sq.Parameters.AddWithValue("@email", sEmail)
            Dim r As Object = sq.ExecuteReader
            If r.Read Then
                sUsername = "" & r.Item("username")
            End If
            r.Close()
            sq.Dispose()
        Catch ex As Exception
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            SSO_ShowError(page, "Employee lookup failed: " & ex.Message)
            Exit Sub
        End Try

        ' An unknown email creates an employee when auto-provisioning is on; otherwise the
        ' not-set-up message is shown.
        If sUsername = "" Then
            If bAutoProvision Then
                sUsername = SSO_ProvisionUser(cn, sEmail, sFirstName, sLastName)
                If sUsername = "" Then
                    If Not cn Is Nothing Then
                        Try : cn.Close() : Catch : End Try
                    End If
                    SSO_ShowError(page, "Your account could not be provisioned automatically. Please contact your administrator.")
                    Exit Sub
                End If
            Else
                If Not cn Is Nothing Then
                    Try : cn.Close() : Catch : End Try
                End If
                SSO_ShowError(page, "Your account (" & HttpUtility.HtmlEncode(sEmail) & ") is not set up in this project. Please contact your administrator.")
                Exit Sub
            End If
        End If

        SSO_EstablishSession(page, sProjectName, sUsername, cn)

    End Sub

    ''' <summary>
    ''' Loads department and security group for the user, stores username, department and group id
    ''' under project-prefixed session keys, issues an auth token, then closes cn and writes cookies
    ''' before redirecting.
    ''' </summary>
    Private Sub SSO_EstablishSession(ByVal page As System.Web.UI.Page, ByVal sProjectName As String, ByVal sUsername As String, ByVal cn As Object)

        ' Defaults used when no row matches or the columns are blank: department "[none]" and,
        ' below, the group id looked up by the name "staff".
        Dim sDepartment As String = "[none]"
        Dim sSecurityGroup As String = ""
        Dim sToken As String = ""

        Try
        Dim sq As Object = cn.CreateCommand
        sq.CommandText = "SELECT [department], [SecurityGroup_id] FROM [_Employees] WHERE [username] = @username" & CollateNoCase(cn)
        sq.Parameters.AddWithValue("@username", sUsername)
        Dim r As Object = sq.ExecuteReader
        If r.Read Then
            If ("" & r.Item("department")).Trim <> "" Then sDepartment = ("" & r.Item("department")).Trim
            sSecurityGroup = ("" & r.Item("SecurityGroup_id")).Trim
        End If
        r.Close()
        sq.Dispose()

        page.Session(sProjectName & "_username") = sUsername
        page.Session(sProjectName & "_userdepartment") = sDepartment
        If sSecurityGroup = "" Then
            page.Session(sProjectName & "_securitygroupid") = GetGroupIDFromName("staff", cn)
        Else
            page.Session(sProjectName & "_securitygroupid") = sSecurityGroup
        End If

        EnsureAuthTokensTable(cn)
        sToken = IssueAuthToken(sProjectName, sUsername, cn)
        Catch ex As Exception
            If Not cn Is Nothing Then
                Try : cn.Close() : Catch : End Try
            End If
            SSO_ShowError(page, "Session setup failed: " & ex.Message)
            Exit Sub
        End Try

        ' Closed here on the success path; the Catch above closes it on failure.
        cn.Close()

        SetSecureCookie(page.Response, sProjectName & "_obbelia_username", sUsername, 60)
        SetSecureCookie(page.Response, sProjectName & "_obbelia_token", sToken, 60)
        ' The password cookie is overwritten with an empty value, so the browser ends up holding
        ' the username and token but no password.
        SetSecureCookie(page.Response, sProjectName & "_obbelia_password", "", -1)
        ' Redirects to the callback URL without its query string, so the now-authenticated request
        ' lands on the same page path.
        page.Response.Redirect(SSO_GetRedirectURI(page.Request), False)
        page.Response.End()

    End Sub

    ''' <summary>
    ''' Inserts an _Employees row for an email, using only those optional columns the table actually
    ''' has, and returns the trimmed, lowercased email as the username; any exception returns an
    ''' empty string, which the caller treats as failure.
    ''' </summary>
    Private Function SSO_ProvisionUser(ByVal cn As Object, ByVal sEmail As String, ByVal sFirstName As String, ByVal sLastName As String) As String

        Try
            Dim sUsernameLower As String = LCase(sEmail.Trim)

            Dim oColNames As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim sq As Object = cn.CreateCommand
            Dim sNameCol As String
            If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
                sq.CommandText = "PRAGMA table_info([_Employees])"
                sNameCol = "name"
            Else
                sq.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '_Employees'"
                sNameCol = "COLUMN_NAME"
            End If
            Dim r As Object = sq.ExecuteReader
            Do While r.Read
                oColNames.Add("" & r.Item(sNameCol))
            Loop
            r.Close()
            sq.Dispose()

            Dim qq As Object = cn.CreateCommand
            Dim sCols As String = "[username]"
            Dim sVals As String = "@username"
            qq.Parameters.AddWithValue("@username", sUsernameLower)

            If oColNames.Contains("id") Then
                sCols = "[id], " & sCols
                sVals = "@id, " & sVals
                ' Format "N" gives 32 hex digits with no hyphens.
                qq.Parameters.AddWithValue("@id", System.Guid.NewGuid.ToString("N"))
            End If
            If oColNames.Contains("firstname") Then
                sCols &= ", [firstname]"
                sVals &= ", @firstname"
                qq.Parameters.AddWithValue("@firstname", If(sFirstName.Trim <> "", sFirstName.Trim, sEmail.Split("@"c)(0)))
            End If
            If oColNames.Contains("lastname") Then
                sCols &= ", [lastname]"
                sVals &= ", @lastname"
                qq.Parameters.AddWithValue("@lastname", sLastName.Trim)
            End If
            If oColNames.Contains("email") Then
                sCols &= ", [email]"
                sVals &= ", @email"
                qq.Parameters.AddWithValue("@email", sEmail)
            End If

            ' Column and value lists are built in the same order, e.g. "[id], [username],
            ' [firstname]" against "@id, @username, @firstname".
            qq.CommandText = "INSERT INTO [_Employees] (" & sCols & ") VALUES (" & sVals & ")"
            qq.ExecuteNonQuery()
            qq.Dispose()

            Dim sStaffGroupId As String = GetGroupIDFromName("staff", cn)
            If sStaffGroupId <> "" Then
                Dim uq As Object = cn.CreateCommand
                ' Only fills the group when the row has none, so a group already present on the
                ' row is kept; the whole step is skipped when no staff group id is found.
                uq.CommandText = "UPDATE [_Employees] SET [SecurityGroup_id] = @gid WHERE [username] = @uname" & CollateNoCase(cn) & " AND ([SecurityGroup_id] IS NULL OR [SecurityGroup_id] = '')"
                uq.Parameters.AddWithValue("@gid", sStaffGroupId)
                uq.Parameters.AddWithValue("@uname", sUsernameLower)
                uq.ExecuteNonQuery()
                uq.Dispose()
            End If

            Return sUsernameLower
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Discards anything already buffered and writes a standalone HTML error page with the message
    ''' HTML-encoded; Response.End finishes the request, and callers still Exit Sub right after.
    ''' </summary>
    Friend Sub SSO_ShowError(ByVal page As System.Web.UI.Page, ByVal sMessage As String)

        page.Response.Clear()
        page.Response.ContentType = "text/html"
        page.Response.Write("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Sign-in Error</title>" &
            "<style>body{font-family:Arial,sans-serif;margin:60px auto;max-width:520px;color:#333}" &
            ".card{border:1px solid #ddd;border-radius:6px;padding:32px}" &
            "h2{margin-top:0;color:#c00}p{line-height:1.5}" &
            "a{color:#0078d4;text-decoration:none}a:hover{text-decoration:underline}</style></head>" &
            "<body><div class=""card""><h2>Sign-in Error</h2><p>" &
            HttpUtility.HtmlEncode(sMessage) &
            "</p><p><a href=""javascript:history.back()"">&#8592; Go back</a></p></div></body></html>")
        page.Response.End()

    End Sub

    Private Function SSO_NewStateNonce() As String
        ' 32 random bytes from the cryptographic RNG become 64 uppercase hex characters once
        ' BitConverter's dashes are removed.
        Dim b(31) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(b)
        End Using
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    Friend Function SSO_GetRedirectURI(ByVal request As System.Web.HttpRequest) As String
        Dim s As String = request.Url.GetLeftPart(UriPartial.Authority) & request.RawUrl
        Dim i As Integer = s.IndexOf("?")
        If i > 0 Then s = s.Substring(0, i)
        Return s
    End Function

End Module
