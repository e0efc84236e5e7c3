Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.Dynamic
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both manage login routes (this one and ValidateManageBackupCode) share the session counter
    ''' "ManagePasswordFailCount" and the lockout time, so failures on either count toward the same
    ''' limit of five.
    ''' </summary>
    Public Sub ValidateManagePassword()
        ' SECURITY: Rate limiting - 5 attempts per 15 minutes
        Dim failCount As Integer = CInt(0 & Session("ManagePasswordFailCount"))
        ' CInt(0 & value) turns a missing session value into "0" and so 0; a stored 3 becomes "03"
        ' and so 3. A missing lockout becomes DateTime.MinValue, which means no lockout has been
        ' set.
        Dim lockoutUntil As DateTime = If(Session("ManagePasswordLockout") IsNot Nothing, CDate(Session("ManagePasswordLockout")), DateTime.MinValue)
        ' The request is refused only while both conditions hold: five or more failures and a
        ' lockout time still in the future.
        If failCount >= 5 AndAlso DateTime.Now < lockoutUntil Then
            Response.Clear()
            Response.Write("Too many failed attempts. Please try again later.")
            Response.End()
            Exit Sub
        End If
        ' Once a lockout has expired, the counter starts again from zero. A user locked at 10:00
        ' with five failures can try again from 10:15 with a fresh count of five attempts.
        If lockoutUntil <> DateTime.MinValue AndAlso DateTime.Now >= lockoutUntil Then
            failCount = 0
            Session("ManagePasswordFailCount") = 0
            Session("ManagePasswordLockout") = Nothing
        End If

        Dim sRoot As String = GetRoot_FromEngine(Request)
        Dim enteredPassword As String = Request.Form("password")
        Dim message = "The password entered is not correct"
        Dim passwordCorrect As Boolean = False
        ' The stored value is read from the application database, not from the Application cache,
        ' so the check uses the latest saved value.
        Dim db = OpenAppDb(sRoot)
        Dim storedClean As String = ""
        Dim query = "Select [value] from [_ApplicationProperties] where [name] = 'Manage Projects Password'"
        Dim cmd = db.CreateCommand
        cmd.CommandText = query
        Dim reader = cmd.ExecuteReader
        ' When no row exists, storedClean stays empty. The password is then treated as incorrect,
        ' and the failure is still counted below.
        If reader.Read Then storedClean = "" & reader("value")
        reader.Close()
        cmd.Dispose()

        If storedClean <> "" Then
            ' Values that start with "~PB~" are taken as password hashes and checked with
            ' Crypto.VerifyPassword. Any other value goes through the reversible decrypt path.
            If storedClean.StartsWith("~PB~") Then
                passwordCorrect = Crypto.VerifyPassword(enteredPassword, storedClean)
            Else
                Dim dbPasswordDecrypted = Crypto.DecryptSecure(storedClean)
                ' A decrypt result of "" is rejected outright. Without that check, an empty
                ' entered password would match a value that failed to decrypt to anything.
                passwordCorrect = (dbPasswordDecrypted <> "" AndAlso dbPasswordDecrypted = enteredPassword)
                ' Silent migration - convert legacy encrypted password to a hash
                If passwordCorrect Then
                    ' After a successful legacy login, the plain password is known, so it is
                    ' rehashed and saved over the old value. Later logins then take the "~PB~"
                    ' branch.
                    Dim pbHash = Crypto.HashPassword(enteredPassword)
                    Try
                        Dim updCmd = db.CreateCommand
                        updCmd.CommandText = "UPDATE [_ApplicationProperties] SET [value] = @pwd WHERE [name] = 'Manage Projects Password'"
                        updCmd.Parameters.AddWithValue("@pwd", pbHash)
                        updCmd.ExecuteNonQuery()
                        updCmd.Dispose()
                        ' storedClean and the Application cache are both updated so the session
                        ' value stored below matches the new hash. Any other session still holding
                        ' the old value stops matching once the Application value changes.
                        storedClean = pbHash
                        Application("ManageProjectsPassword") = pbHash
                    Catch
                        ' Migration failed silently - will retry on next login
                    End Try
                End If
            End If
        End If

        db.Close()

        ' On success the session holds the stored value itself, not a flag. LoadProjectsForm and
        ' GenerateManageBackupCodes grant access by comparing this session value with
        ' Application("ManageProjectsPassword").
        If passwordCorrect Then
            message = ""
            ' Set "this" session as valid
            Session("ManageProjectsPassword") = storedClean
            ' SECURITY: Clear rate limiting on success
            Session("ManagePasswordFailCount") = 0
            Session("ManagePasswordLockout") = Nothing
        Else
            ' SECURITY: Increment failure counter
            failCount += 1
            Session("ManagePasswordFailCount") = failCount
            ' The fifth failure sets a lockout 15 minutes ahead. Later failures move it forward
            ' again, because the counter stays at five or above.
            If failCount >= 5 Then
                Session("ManagePasswordLockout") = DateTime.Now.AddMinutes(15)
            End If
        End If
        ' An empty body means success. Any other text is the error message for the client.
        Response.Clear()
        Response.Write(message)
        Response.End()
    End Sub

    Public Sub GenerateManageBackupCodes()
        Dim sRoot As String = GetRoot_FromEngine(Request)

        ' Codes can only be generated when a manage password is set and this session holds the
        ' same value as the Application cache. A session marked only by SSO does not pass this
        ' check unless the two values happen to be equal.
        If "" & Application("ManageProjectsPassword") = "" OrElse "" & Session("ManageProjectsPassword") <> "" & Application("ManageProjectsPassword") Then
            Response.Clear()
            Response.Write("Error: Not authorised.")
            Response.End()
            Exit Sub
        End If

        Dim mdb As SQLiteConnection = Nothing
        Try
            mdb = OpenAppDb(sRoot)

            ' Remove any old manage backup codes and generate 8 new codes
            Dim rngMgr = New System.Security.Cryptography.RNGCryptoServiceProvider()
            ' Each code is shown in plain text once, in the response. Only its SHA-256 hex is
            ' stored, so a lost code cannot be read back from the database.
            Dim shaProvMgr = New System.Security.Cryptography.SHA256CryptoServiceProvider()
            ' The alphabet has 32 characters, which divides 256 exactly. Taking a random byte mod
            ' 32 therefore picks every character with equal chance.
            Dim mgrCodeChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
            Dim mgrGeneratedCodes(7) As String

            ' Eight codes are made, each in the form XXXX-XXXX-XXXX: three groups of four
            ' characters joined by dashes, 14 characters in all.
            For mgrCodeIdx As Integer = 0 To 7
                Dim mgrCodeBuilder = New System.Text.StringBuilder()
                For mgrSegIdx As Integer = 0 To 2
                    If mgrSegIdx > 0 Then mgrCodeBuilder.Append("-"c)
                    For mgrCharIdx As Integer = 0 To 3
                        Dim mgrCharBytes = New Byte(0) {}
                        rngMgr.GetBytes(mgrCharBytes)
                        mgrCodeBuilder.Append(mgrCodeChars(mgrCharBytes(0) Mod mgrCodeChars.Length))
                    Next
                Next
                mgrGeneratedCodes(mgrCodeIdx) = mgrCodeBuilder.ToString()

                ' The hash is lowercase hex with no separators, 64 characters long.
                ' ValidateManageBackupCode builds the entered code's hash in exactly the same way
                ' so the two strings can be compared.
                Dim mgrCodeHash = BitConverter.ToString(shaProvMgr.ComputeHash(System.Text.Encoding.ASCII.GetBytes(mgrGeneratedCodes(mgrCodeIdx)))).Replace("-", "").ToLowerInvariant()
                ' Keys run from ManageBackupCode_1 to ManageBackupCode_8. Deleting each key before
                ' inserting it leaves one row per key and replaces every earlier code, used or
                ' not.
                Dim mgrKeyName = "ManageBackupCode_" & (mgrCodeIdx + 1).ToString()

                Dim delMgrCodeCmd = mdb.CreateCommand
                delMgrCodeCmd.CommandText = "DELETE FROM [_ApplicationProperties] WHERE [name] = @key"
                delMgrCodeCmd.Parameters.AddWithValue("@key", mgrKeyName)
                delMgrCodeCmd.ExecuteNonQuery()
                delMgrCodeCmd.Dispose()

                Dim insMgrCodeCmd = mdb.CreateCommand
                insMgrCodeCmd.CommandText = "INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES (@key, @val)"
                insMgrCodeCmd.Parameters.AddWithValue("@key", mgrKeyName)
                insMgrCodeCmd.Parameters.AddWithValue("@val", mgrCodeHash)
                insMgrCodeCmd.ExecuteNonQuery()
                insMgrCodeCmd.Dispose()
            Next

            mdb.Close()
            Response.Clear()
            Response.Write("codes:" & String.Join(",", mgrGeneratedCodes))
            Response.End()
        Catch ex2 As Threading.ThreadAbortException
            Throw
        Catch ex2 As Exception
            If mdb IsNot Nothing Then
                Try
                    mdb.Close()
                Catch
                    ' Ignore error
                End Try
            End If
            Dim mgrErrMsg As String = "Error: An unexpected error occurred."
            Response.Clear()
            Response.Write(mgrErrMsg)
            Response.End()
        End Try

    End Sub

    ''' <summary>
    ''' The answer is "true" when at least one stored code row exists. Because used codes are
    ''' deleted, this becomes "false" once all eight have been used.
    ''' </summary>
    Public Sub CheckManageBackupCodes()
        Dim sRoot As String = GetRoot_FromEngine(Request)

        Dim cbdb As SQLiteConnection = Nothing
        Try
            cbdb = OpenAppDb(sRoot)
            Dim cbCmd = cbdb.CreateCommand
            cbCmd.CommandText = "SELECT COUNT(*) FROM [_ApplicationProperties] WHERE [name] LIKE 'ManageBackupCode_%'"
            Dim backupCodeCount As Integer = CInt(cbCmd.ExecuteScalar())
            cbCmd.Dispose()
            cbdb.Close()
            Response.Clear()
            Response.Write(If(backupCodeCount > 0, "true", "false"))
            Response.End()
        Catch cbAbortEx As Threading.ThreadAbortException
            Throw
        Catch cbCheckEx As Exception
            If cbdb IsNot Nothing Then
                Try
                    cbdb.Close()
                Catch
                    ' Ignore error
                End Try
            End If
            Response.Clear()
            Response.Write("false")
            Response.End()
        End Try
    End Sub

    ''' <summary>
    ''' The same rate limiting logic as in ValidateManagePassword, on the same session keys, so
    ''' guessing passwords and guessing codes draw from one shared allowance.
    ''' </summary>
    Public Sub ValidateManageBackupCode()
        ' SECURITY: Rate limiting - 5 attempts per 15 minutes (shared with password)
        Dim failCount As Integer = CInt(0 & Session("ManagePasswordFailCount"))
        Dim lockoutUntil As DateTime = If(Session("ManagePasswordLockout") IsNot Nothing, CDate(Session("ManagePasswordLockout")), DateTime.MinValue)
        If failCount >= 5 AndAlso DateTime.Now < lockoutUntil Then
            Response.Clear()
            Response.Write("Error: Too many failed attempts. Please try again later.")
            Response.End()
            Exit Sub
        End If
        If lockoutUntil <> DateTime.MinValue AndAlso DateTime.Now >= lockoutUntil Then
            failCount = 0
            Session("ManagePasswordFailCount") = 0
            Session("ManagePasswordLockout") = Nothing
        End If

        Dim sRoot As String = GetRoot_FromEngine(Request)
        ' The code is trimmed and uppercased before hashing, so " abcd-efgh-jkmn " matches a
        ' stored "ABCD-EFGH-JKMN". Dashes are part of the hashed text, though, and must be typed
        ' as they were issued.
        Dim enteredCode As String = Trim(If(Request.Form("code") IsNot Nothing, Request.Form("code"), "")).ToUpperInvariant()

        ' An empty entry is answered without counting as a failed attempt.
        If enteredCode = "" Then
            Response.Clear()
            Response.Write("Error: Please enter a backup code.")
            Response.End()
            Exit Sub
        End If

        ' Hash the entered code
        Dim shaProvider = New System.Security.Cryptography.SHA256CryptoServiceProvider()
        ' The hash is formatted the same way as in GenerateManageBackupCodes: ASCII bytes,
        ' SHA-256, lowercase hex without dashes.
        Dim enteredHash = BitConverter.ToString(shaProvider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(enteredCode))).Replace("-", "").ToLowerInvariant()

        Dim db As SQLiteConnection = Nothing
        Try
            db = OpenAppDb(sRoot)

            ' Find a matching unused backup code
            Dim matchedKey As String = ""
            Dim findCmd = db.CreateCommand
            findCmd.CommandText = "SELECT [name], [value] FROM [_ApplicationProperties] WHERE [name] LIKE 'ManageBackupCode_%'"
            Dim findReader = findCmd.ExecuteReader
            ' All code rows are scanned, and each stored value is lowercased before comparing. The
            ' first match ends the search.
            While findReader.Read
                If LCase("" & findReader("value")) = enteredHash Then
                    matchedKey = "" & findReader("name")
                    Exit While
                End If
            End While
            findReader.Close()
            findCmd.Dispose()

            ' Only a wrong, non-empty code increases the shared failure counter. Five of them
            ' start the 15-minute lockout.
            If matchedKey = "" Then
                db.Close()
                ' Increment failure counter
                failCount += 1
                Session("ManagePasswordFailCount") = failCount
                If failCount >= 5 Then
                    Session("ManagePasswordLockout") = DateTime.Now.AddMinutes(15)
                End If
                Response.Clear()
                Response.Write("Error: Invalid backup code.")
                Response.End()
                Exit Sub
            End If

            ' Remove the used backup code (one-time use)
            Dim delCmd = db.CreateCommand
            ' The matched row is deleted so each code works only once. CheckManageBackupCodes
            ' counts only the rows that remain.
            delCmd.CommandText = "DELETE FROM [_ApplicationProperties] WHERE [name] = @key"
            delCmd.Parameters.AddWithValue("@key", matchedKey)
            delCmd.ExecuteNonQuery()
            delCmd.Dispose()

            db.Close()

            ' Successfully authenticated with backup code — set session
            Session("ManageProjectsPassword") = "" & Application("ManageProjectsPassword")
            ' SECURITY: Clear rate limiting on success
            Session("ManagePasswordFailCount") = 0
            Session("ManagePasswordLockout") = Nothing
            Response.Clear()
            Response.Write("")
            Response.End()

        Catch abortEx As Threading.ThreadAbortException
            Throw
        Catch ex2 As Exception
            If db IsNot Nothing Then
                Try
                    db.Close()
                Catch
                    ' Ignore error
                End Try
            End If
            Response.Clear()
            Response.Write("Error: An unexpected error occurred.")
            Response.End()
        End Try
    End Sub

    Public Sub LockProject()
        Dim sRoot As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        ' The form value goes through Visual Basic's string-to-Boolean conversion, so text such as
        ' "True" or "False" decides between locking and unlocking.
        Dim bLock As Boolean = Request.Form("lock")
        ' The request is ignored unless the name points to a folder directly inside the root.
        If Not IsProjectFolderInRoot(sRoot, sProjectName) Then Exit Sub
        If bLock Then
            ' A project counts as locked when data\locked.txt exists. Only the file's existence
            ' matters; the word written into it does not.
            If File.Exists(sRoot & sProjectName & "\data\locked.txt") = False Then
                Using writer As StreamWriter = New StreamWriter(sRoot & sProjectName & "\data\locked.txt")
                    writer.Write("locked")
                End Using
            End If
        Else
            If File.Exists(sRoot & sProjectName & "\data\locked.txt") Then
                File.Delete(sRoot & sProjectName & "\data\locked.txt")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A name passes only when its full path sits directly under the root. With root "C:\sites\",
    ''' "demo" gives parent "C:\sites" and passes. "..\x" gives parent "C:\" and "demo\data" gives
    ''' parent "C:\sites\demo", so both fail. Paths are joined by plain concatenation, as elsewhere
    ''' in this class, which is why the example root ends in a separator.
    ''' </summary>
    Private Function IsProjectFolderInRoot(ByVal sRoot As String, ByVal sProjectName As String) As Boolean
        If String.IsNullOrEmpty(sProjectName) Then Return False
        Try
            ' Trailing separators are trimmed on both sides so that "C:\sites\" and "C:\sites"
            ' compare as equal. An empty root resolves to the current directory.
            Dim rootFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(sRoot), ".", sRoot)).TrimEnd("\"c, "/"c)
            Dim projectFull As String = Path.GetFullPath(sRoot & sProjectName).TrimEnd("\"c, "/"c)
            Dim parentFull As String = Path.GetDirectoryName(projectFull)
            If parentFull Is Nothing Then Return False
            Return String.Equals(parentFull.TrimEnd("\"c, "/"c), rootFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub LoadProjectsForm()

        Dim db As SQLiteConnection = Nothing
        Dim HTML As String = ""
        Dim JS As String = ""
        Dim sHostAcc As String = ""
        Dim sRoot As String = GetRoot_FromEngine(Request)
        Try
            db = OpenAppDb(sRoot)
        Catch ex As Exception
            ShowStartupError(sRoot, "", Response, ex)
            Exit Sub
        End Try
        ' The edition is cleared first, so ValidateKey below runs unless GetAppVariables fills it
        ' in again.
        Session("appedition") = ""
        GetAppVariables(sRoot, Application, db, Page)
        ' Link visibility is set here first and may be overridden later: by the hosted and
        ' test-server checks, and by the login gate, which hides the links for a session that has
        ' not logged in.
        If Application("ManageProjectsPassword") <> "" Then
            lnkPasswordProtect.Visible = False
            lnkRemovePassword.Visible = True
            lnkGenerateBackupCodes.Visible = True
            lnkManageLogout.Visible = True
        Else
            lnkPasswordProtect.Visible = True
            lnkRemovePassword.Visible = False
            lnkGenerateBackupCodes.Visible = False
            lnkManageLogout.Visible = False
        End If
        lnkConfigureSSO.Visible = True
        If LCase("" & Application("ManageSSOEnabled")) = "true" Then
            lnkManageLogout.Visible = True
        End If
        If Session("appedition") = "" Then ValidateKey(Application("key"), Session)


        spanProductVersion.InnerHtml = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).ProductVersion
        If Session("appedition") = "" Then
            divProductEdition.InnerHtml = "Evaluation"
        Else
            divProductEdition.InnerHtml = Session("appedition")
        End If


        ' Check if hosted
        If File.Exists(sRoot & "_engine\hosted.txt") Then
            Dim sHostPass As String = ""
            ' The hosted account name and password are read from cookies. Only the account name is
            ' used in the code shown here.
            If IsNothing(Page.Request.Cookies("obbelia_hostedaccountname")) = False Then sHostAcc = Page.Request.Cookies("obbelia_hostedaccountname").Value
            If IsNothing(Page.Request.Cookies("obbelia_hostedpassword")) = False Then sHostPass = Page.Request.Cookies("obbelia_hostedpassword").Value
            If Not sHostAcc = "" Then
                divSigninProfile.InnerHtml = ShowHostedLoginProfile(Session("hostedaccountid"), sHostAcc, Page)
            End If
            lnkPasswordProtect.Visible = False

            If Not LCase(sHostAcc) = "admin" Then
                divHostedButtons.Visible = False
            End If

            If LCase(sHostAcc) = "admin" Then
                chkshowactive.Checked = False
                chkshowtrials.Checked = False
                chkshowexpired.Checked = False
                chkshowsizes.Checked = False
                ' For the hosted admin, "show active" defaults to checked when the session has no
                ' value yet. The other filters are checked only when their session value is
                ' "true".
                If Session("hosted_showactive") = "true" Or Session("hosted_showactive") = "" Then chkshowactive.Checked = True
                If Session("hosted_showtrials") = "true" Then chkshowtrials.Checked = True
                If Session("hosted_showexpired") = "true" Then chkshowexpired.Checked = True
                If Session("hosted_showsizes") = "true" Then chkshowsizes.Checked = True
            End If
        Else
            divHostedButtons.Visible = False
        End If

        Dim ManageSSO As Boolean = (LCase("" & Application("ManageSSOEnabled")) = "true")
        ' A session counts as logged in when it carries the SSO marker or when it holds the same
        ' value as the Application password.
        Dim ManageSSOFlagged As Boolean = ("" & Session("ManageProjectsPassword") = "SSO_AUTHENTICATED")
        Dim ManagePasswordSet As Boolean = (Application("ManageProjectsPassword") <> "")
        Dim ManagePasswordCorrect As Boolean = (ManagePasswordSet = True AndAlso "" & Session("ManageProjectsPassword") = "" & Application("ManageProjectsPassword"))
        Dim showManagePassword As Boolean = ManageSSOFlagged OrElse ManagePasswordCorrect

        JS = JS & "var ManageSSOEnabled='" & If(ManageSSO, "true", "false") & "';"
        JS = JS & "var ManagePasswordSet='" & If(ManagePasswordSet, "true", "false") & "';"
        ' These values go inside single-quoted JavaScript strings, so each apostrophe is escaped
        ' as \'. The fallback and cloud values are only lowercased.
        JS = JS & "var ManageSSOClientID='" & Replace("" & Application("ManageSSOClientID"), "'", "\'") & "';"
        JS = JS & "var ManageSSOTenant='" & Replace("" & Application("ManageSSOTenant"), "'", "\'") & "';"
        JS = JS & "var ManageSSOGroup='" & Replace("" & Application("ManageSSOGroup"), "'", "\'") & "';"
        JS = JS & "var ManageSSOFallback='" & LCase("" & Application("ManageSSOFallback")) & "';"
        JS = JS & "var ManageSSOCloud='" & LCase("" & Application("ManageSSOCloud")) & "';"

        ' When a password or SSO is configured and this session has not logged in, the client
        ' shows the login prompt and the project buttons and admin links stay hidden. Otherwise
        ' the page shows either the key prompt (no edition) or the project list (an edition is
        ' set).
        If (ManagePasswordSet OrElse ManageSSO) AndAlso Not showManagePassword Then
            JS = JS & "ShowManagePasswordPrompt();"
            divProjectsButtons.Visible = False
            lnkRemovePassword.Visible = False
            lnkGenerateBackupCodes.Visible = False
            lnkManageLogout.Visible = False
        Else
            If Session("appedition") = "" Then
                HTML = HTML & GetKeyPrompt(sRoot, Application)
            Else
                JS = JS & "LoadProjects();"
            End If
        End If

        If File.Exists(sRoot & "_engine\testserver.txt") Then
            ' A testserver.txt file in _engine marks a sandbox server. It shows a banner and hides
            ' the password protection link.
            spanErrorMsg.InnerHtml = "<div style=""background-color:#0094ff;padding:20px;color:#ffffff; font-size:14pt;font-family: 'Segoe UI', Arial;"">Welcome to the Obbelia sandbox. This server is intended for testing only. Projects are cleared off every couple of days.</div>"
            lnkPasswordProtect.Visible = False
        End If

        divProjectList.InnerHtml = HTML
        ' db stays open from the top of this method until here, because GetAppVariables uses it.
        db.Close()
        JS = JS & "var ProjectLockMsg='';"
        spanScripts.InnerHtml = "<script>" + JS + "</script>"

    End Sub

    Public Sub UpgradeProject()
        Dim Message As String = ""
        ' The script timeout is raised to 1200 seconds because the upgrade steps below run one
        ' after another in a single request.
        Server.ScriptTimeout = 1200

        Dim sRoot As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")

        Dim ndb As Object = Nothing
        Dim TemplateName As String = "template_project"
        Try
            ' ndb is declared as Object, so all calls on it are late-bound. Each Upgrade step
            ' returns text that is added to Message in the order the steps run.
            opendb(ndb, sRoot, sProjectName)
            Message = Message & UpgradeLayersTable(ndb)
            Message = Message & UpgradeServiceRequestsTable(ndb)
            Message = Message & UpgradeEmployeesTable(ndb)
            Message = Message & UpgradeSecurityGroupsTable(ndb)
            Message = Message & Upgrade_DesksTable(ndb)
            Message = Message & UpgradeContents(ndb, sProjectName, sRoot)
            Message = Message & Upgrade_Files(sRoot, sProjectName, TemplateName)
            Message = Message & UpdateEncryption(ndb)
            Message = Message & UpgradeAuthTokensTable(ndb)

            ' Reset the theme variable to the standard theme
            Try
                ' The theme is reset by deleting its row and inserting a single 'Standard' row.
                ' Any failure here is ignored, so the upgrade result does not depend on it.
                Dim delcmd = ndb.CreateCommand
                delcmd.CommandText = "DELETE FROM [_Properties] WHERE [property] = 'theme'"
                delcmd.ExecuteNonQuery()
                delcmd.Dispose()
                Dim inscmd = ndb.CreateCommand
                inscmd.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES ('theme','Standard')"
                inscmd.ExecuteNonQuery()
                inscmd.Dispose()
            Catch ex As Exception

            End Try


            ndb.Close()
        Catch ex As Exception
            ' On an error, Message is replaced, and the text from steps already finished is lost.
            ' Newlines in the stack trace are replaced with spaces so the whole report comes back
            ' as one line.
            Message = "UpgradeProject Error: " & ex.Message & " | " & ex.GetType().Name
            If ex.StackTrace IsNot Nothing Then
                Message = Message & " | " & ex.StackTrace.Replace(vbCrLf, " ")
            End If
            If ndb IsNot Nothing Then
                Try
                    ndb.Close()
                Catch
                    ' Ignore error
                End Try
            End If
        End Try

        ' The response body is the combined upgrade text, or the error report.
        Response.Clear()
        Response.Write(Message)
        Response.End()

    End Sub


End Class
