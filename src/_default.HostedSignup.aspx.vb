Imports System.Data.SQLite
Imports System.Drawing.Text
Imports System.Web.UI
Imports System.IO
Imports System.Drawing
Imports Newtonsoft
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Mail

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Answers an activation request with a plain text or HTML fragment. The key is checked by
    ''' _Startup.ValidateKey before anything is written, and an invalid key ends the response with
    ''' an error. A valid key replaces the stored 'Key' row in the application database and is also
    ''' published in Application("key").
    ''' </summary>
    Sub Activate()
        Dim sRootPath As String
        Dim Cn_Application As SQLiteConnection = Nothing
        Dim SQL As String

        sRootPath = _Misc.GetRoot_FromEngine(Request)
        Dim sKey As String = Request.Form("key")

        ' Response.End stops the request, so Exit Sub only matters if End returns without
        ' throwing.
        If _Startup.ValidateKey(sKey, Session) = False Then
            Response.Clear()
            Response.Write("The key entered is not valid")
            Response.End()
            Exit Sub
        End If

        'fine. we got here. save the key
        Cn_Application = _Misc.OpenAppDb(sRootPath)

        ' Any previous key row is removed before either branch runs, so there is at most one 'Key'
        ' row, and a RESET leaves none.
        SQL = "DELETE from [_ApplicationProperties] where [name] = 'Key'"
        Dim cmdDelete = Cn_Application.CreateCommand
        cmdDelete.CommandText = SQL
        cmdDelete.ExecuteNonQuery()
        cmdDelete.Dispose()

        Dim sReturn As String

        ' The comparison ignores case, so "reset" and "Reset" also restart the evaluation by
        ' removing the stored 'eval start' row. Evaluate writes that row again the next time it
        ' runs while Application("Eval_Start") is not a date.
        If UCase(sKey) = "RESET" Then
            SQL = "DELETE from [_ApplicationProperties] where [name] = 'eval start'"
            cmdDelete = Cn_Application.CreateCommand
            cmdDelete.CommandText = SQL
            cmdDelete.ExecuteNonQuery()
            cmdDelete.Dispose()
            sReturn = "Reset Successful. 30 day evaluation restarted."
        Else
            SQL = "INSERT INTO [_ApplicationProperties] ([name],[value]) SELECT 'Key', @key"
            Dim Cmd = Cn_Application.CreateCommand
            Cmd.CommandText = SQL
            Cmd.Parameters.AddWithValue("@key", sKey)
            Cmd.ExecuteNonQuery()
            Cmd.Dispose()

            'max, fine. lets see what we set the license for.
            Dim sMaxUsers As String
            ' MaxUsers and appedition are read from the session and are not set in this method.
            ' Evaluate writes both, using "999" for the enterprise and professional editions. For
            ' example, "999" becomes "Unlimited", giving "Activation Successful: Enterprise
            ' Edition (Unlimited users)".
            sMaxUsers = Session("MaxUsers")
            If sMaxUsers = "999" Then
                sMaxUsers = "Unlimited"
            End If

            sReturn = "<span style=""color:green"">Activation Successful: " & Session("appedition") & " (" & sMaxUsers & " users)</span>"

        End If
        Cn_Application.Close()

        ' The raw key is stored even for RESET, so after a reset Application("key") holds "RESET"
        ' rather than "eval".
        Application("key") = sKey    'make this available to the rest of the appliction right away

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>
    ''' Starts an evaluation. It marks the application key as "eval", stores the chosen edition in
    ''' the session and sets the user limit from that edition. It records the evaluation start time
    ''' in the database only while Application("Eval_Start") does not already hold a date.
    ''' </summary>
    Sub Evaluate()
        Dim sRootPath As String
        sRootPath = _Misc.GetRoot_FromEngine(Request)

        Dim sAppEdition As String
        sAppEdition = Request.Form("edition")

        Application("key") = "eval"
        Session("appedition") = sAppEdition

        ' The edition is compared in lower case. "Enterprise Edition" or "professional edition"
        ' give 999 users, and any other value, including a blank one, gives 1.
        If LCase(sAppEdition) = "enterprise edition" Or LCase(sAppEdition) = "professional edition" Then
            Session.Item("MaxUsers") = "999"
        Else
            Session("MaxUsers") = "1"
        End If

        'set the evaluation date
        If IsDate(Application("Eval_Start")) = False Then

            Dim Cn_Application As SQLiteConnection = Nothing
            Cn_Application = _Misc.OpenAppDb(sRootPath)

            'save the eval start date
            Dim SQL As String = "DELETE from [_ApplicationProperties] where [name] = 'eval start'"
            Dim cmdDelete = Cn_Application.CreateCommand
            cmdDelete.CommandText = SQL
            cmdDelete.ExecuteNonQuery()
            cmdDelete.Dispose()

            SQL = "INSERT INTO [_ApplicationProperties] ([name],[value]) SELECT 'eval start','" & Now() & "'"
            Dim cmd = Cn_Application.CreateCommand
            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing
            Cn_Application.Close()
        End If

    End Sub

    ''' <summary>
    ''' Replaces the project list container with the static signup page and hides the hosted buttons
    ''' and the password and logout links. The sRootpath argument is overwritten at once with the
    ''' root path taken from the request, so the value passed in is never used.
    ''' </summary>
    Sub ShowSignupForm(ByVal sRootpath As String)

        sRootpath = _Misc.GetRoot_FromEngine(Request)
        Dim FileReader As New StreamReader(sRootpath & "\_engine\system_signup.htm")
        Dim sSignupHTML As String = FileReader.ReadToEnd()
        FileReader.Close()

        divProjectList_Container.InnerHtml = sSignupHTML
        divHostedButtons.Visible = False

        lnkPasswordProtect.Visible = False
        lnkRemovePassword.Visible = False
        lnkGenerateBackupCodes.Visible = False
        lnkManageLogout.Visible = False

    End Sub

    ''' <summary>
    ''' Signs in a hosted account from the posted email and password, with a per-session lockout.
    ''' Five consecutive failures lock the session for 15 minutes. The response body is empty on
    ''' success and an "Error: ..." text on failure.
    ''' </summary>
    Sub HostedSignIn(sRootPath As String)

        ' Concatenating "0" with the session value turns a missing count into "0" and a stored 3
        ' into "03". Both then convert to integers, 0 and 3.
        Dim failedAttempts As Integer = 0 & Session("HostedLoginFailCount")
        Dim lockoutUntil As DateTime = If(Session("HostedLoginLockout") IsNot Nothing, Session("HostedLoginLockout"), DateTime.MinValue)
        ' Only a count of at least 5 together with an unexpired lockout time blocks the attempt.
        ' Nothing is read from the database while the session is locked.
        If failedAttempts >= 5 AndAlso DateTime.Now < lockoutUntil Then
            Response.Clear()
            Response.Write("Error: Too many failed attempts. Please try again later.")
            Response.End()
            Exit Sub
        End If

        ' Once a lockout time has passed, the counter and the lockout are cleared. The user then
        ' gets a fresh run of five attempts rather than one.
        If lockoutUntil <> DateTime.MinValue AndAlso DateTime.Now >= lockoutUntil Then
            failedAttempts = 0
            Session("HostedLoginFailCount") = 0
            Session("HostedLoginLockout") = Nothing
        End If

        Dim sReturn As String = ""
        Dim accountid As String = ""
        Dim sUsername = Request.Form("email")
        Dim sPassword = Request.Form("password")
        Dim Cn_Application As SQLiteConnection = _Misc.OpenAppDb(sRootPath)

        ' A blank email skips the lookup, leaving accountid empty, so it counts as a failed
        ' attempt. The password is passed through EncryptSecure before the account check.
        If Trim(sUsername) <> "" Then
            accountid = _Hosted.ValidateHostedAccountName(sUsername, _Misc.Crypto.EncryptSecure(sPassword), Cn_Application)
        End If

        If accountid <> "" Then
            'password match
            Session("HostedLoginFailCount") = 0
            Session("HostedLoginLockout") = Nothing
            ' On success a hosted token is issued and stored in a cookie beside the account name.
            ' Any old password cookie is expired with a negative lifetime.
            Dim sHostedToken As String = _Hosted.IssueHostedToken(accountid, Cn_Application)
            _Misc.SetSecureCookie(Response, "obbelia_hostedaccountname", sUsername, 60)
            _Misc.SetSecureCookie(Response, "obbelia_hostedtoken", sHostedToken, 60)
            _Misc.SetSecureCookie(Response, "obbelia_hostedpassword", "", -1)
            Session("hostedaccountid") = accountid
        Else
            'mismatch
            failedAttempts += 1
            Session("HostedLoginFailCount") = failedAttempts
            If failedAttempts >= 5 Then
                ' The fifth failure sets the lockout. Later failures during the lockout never
                ' reach here because of the check at the top, and failures after it expires start
                ' from a count of 0.
                Session("HostedLoginLockout") = DateTime.Now.AddMinutes(15)
            End If
            _Misc.SetSecureCookie(Response, "obbelia_hostedaccountname", "", -1)
            _Misc.SetSecureCookie(Response, "obbelia_hostedpassword", "", -1)
            Session("hostedaccountid") = accountid
            sReturn = "Error: Account name or password not valid."
        End If

        Cn_Application.Close()

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>
    ''' Signs out of the hosted account by expiring the name, token and password cookies and
    ''' blanking the session account id. It returns an empty body.
    ''' </summary>
    Sub HostedSignOut()

        _Misc.SetSecureCookie(Response, "obbelia_hostedaccountname", "", -1)
        _Misc.SetSecureCookie(Response, "obbelia_hostedtoken", "", -1)
        _Misc.SetSecureCookie(Response, "obbelia_hostedpassword", "", -1)
        Session("hostedaccountid") = ""

        Response.Clear()
        Response.Write("")
        Response.End()

    End Sub

    ''' <summary>
    ''' Creates a hosted account from the posted signup form. It validates the fields first and does
    ''' nothing more if validation returns a message. Otherwise it inserts the account with a hashed
    ''' password, signs the user in with a token cookie, emails the account details, logs the event
    ''' and adds the address to the mailing list. The body written back is the result of
    ''' HostedSendEmail.
    ''' </summary>
    Sub CreateHostedAccount()

        Dim sRootPath As String
        Dim Cn_Application As SQLiteConnection = Nothing
        sRootPath = _Misc.GetRoot_FromEngine(Request)

        Dim projectName As String = Trim(Request.Form("projectname"))
        Dim fullName As String = Request.Form("fullname")
        Dim company As String = Request.Form("company")
        Dim email = Request.Form("email")
        Dim password = Request.Form("password")
        ' The new account id is generated before validation, so one is produced even for signups
        ' that are rejected.
        Dim accountid As String = _Misc.GetUniqueID
        Dim encpassword As String

        Cn_Application = _Misc.OpenAppDb(sRootPath)

        Dim sReturn As String = ValidateSignupFields(fullName, company, email, password, Cn_Application)
        If sReturn = "" Then
            encpassword = _Misc.Crypto.HashPassword(password)

            ' Every new hosted account is created as "Enterprise Edition", with its trial starting
            ' now. The email address is stored as AccountName, which ValidateSignupFields checks
            ' for duplicates.
            Dim sql = "INSERT INTO [_Accounts] ([id],[AccountName],[password],[full name],[company],[hosted edition],[hosted trial start]) " & _
                        "SELECT @id, @email, @password, @fullname, @company, @edition, @hostedstart"
            Dim cmd = Cn_Application.CreateCommand
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@id", accountid)
            cmd.Parameters.AddWithValue("@email", email)
            cmd.Parameters.AddWithValue("@password", encpassword)
            cmd.Parameters.AddWithValue("@fullname", fullName)
            cmd.Parameters.AddWithValue("@company", company)
            cmd.Parameters.AddWithValue("@edition", "Enterprise Edition")
            cmd.Parameters.AddWithValue("@hostedstart", Now)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'We have a sign-in!
            Dim sHostedToken As String = _Hosted.IssueHostedToken(accountid, Cn_Application)
            _Misc.SetSecureCookie(Response, "obbelia_hostedaccountname", email, 30)
            _Misc.SetSecureCookie(Response, "obbelia_hostedtoken", sHostedToken, 30)
            Session("hostedaccountid") = accountid

            'Send an email with the password and account info
            sReturn = HostedSendEmail(sRootPath, email, password, fullName)

            'then add the event to the log
            _Hosted.AddEventToHostedLog(sRootPath, "Account Created: " & email & "(" & accountid & ")", Page)

            'Now add the email to the email list so we can keep in touch
            _Hosted.AddtoHostedEmailList(sRootPath, email, company, fullName)

        End If

        Cn_Application.Close()

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>
    ''' Returns "" when all fields pass, otherwise "Error: " followed by a single message. Each
    ''' check overwrites sErrMessage, so when several fields fail only the last failing check is
    ''' reported. For example, a bad email with a blank company reports the company. The
    ''' duplicate-account query runs only when no earlier check failed.
    ''' </summary>
    Function ValidateSignupFields(ByVal sFullName As String, ByVal sCompany As String, ByVal sEmail As String, ByVal sPassword As String, ByVal cn_Application As Object) As String

        Dim sReturn As String
        Dim cmdLogin As Object
        Dim sErrMessage As String

        'Validate the name, company, email, & password fields
        Try
            ' MailAddress throws on a malformed address, and that exception is the only signal of
            ' a bad email format.
            Dim address As New System.Net.Mail.MailAddress(sEmail)
        Catch ex As Exception
            sErrMessage = "invalid Email address format"
        End Try

        If InStr(sFullName, Chr(34)) > 0 Then
            sErrMessage = "The name cannot contain double quotes."
        Else
            If Trim(sFullName) = "" Then sErrMessage = "The name field cannot be blank."
        End If

        If InStr(sCompany, Chr(34)) > 0 Then
            sErrMessage = "The company cannot contain double quotes."
        Else
            If Trim(sCompany) = "" Then sErrMessage = "The company field cannot be blank."
        End If


        ' The length check runs before the quote check, so a password shorter than 4 characters is
        ' reported as too short even if it contains a double quote.
        If sPassword.Length < 4 Then
            sErrMessage = "The password must be 4 characters or longer."
        Else
            If InStr(sPassword, Chr(34)) > 0 Then
                sErrMessage = "The password cannot contain double quotes."
            End If
        End If

        'if everything checks out so far, lets check that the email does not exist
        If sErrMessage = "" Then
            cmdLogin = cn_Application.CreateCommand
            cmdLogin.CommandText = "SELECT * FROM [_Accounts] WHERE [AccountName] = @accountname"
            cmdLogin.Parameters.AddWithValue("@accountname", sEmail)
            Dim ReadLogin = cmdLogin.ExecuteReader
            If ReadLogin.Read = True Then
                'account already exists
                sErrMessage = "The account '" & sEmail & "' already exists."
            End If
            ReadLogin.Close()
            cmdLogin.Dispose()
        End If


        If sErrMessage <> "" Then
            sErrMessage = "Error: " & sErrMessage
        End If

        Return sErrMessage

    End Function

    ''' <summary>
    ''' Fills the signup email template with the username, the partly masked password and the full
    ''' name, then sends it with the hosted SMTP settings held in the Application object. It returns
    ''' the error text from _Misc.SendEmail when that is not blank.
    ''' </summary>
    Function HostedSendEmail(ByVal sRootPath As String, ByVal sHostedEmail As String, ByVal sHostedPassword As String, ByVal sHostedFullName As String) As String

        Dim sReturn As String
        Dim sError As String = ""

        'Send an email if so
        Dim FileReader As New StreamReader(sRootPath & "_engine\System_HostedSignupEmail.htm")
        Dim sBody As String = FileReader.ReadToEnd
        FileReader.Close()

        Dim sPW As String = (sHostedPassword)

        'mask all but the last three characters
        If Len(sPW) > 3 Then
            ' For "secret12" (8 characters) this gives five "?" followed by "t12". Passwords of 3
            ' characters or fewer are not masked, although signup validation already requires at
            ' least 4.
            sPW = StrDup(sPW.Length - 3, "?")
            sPW = sPW & Right(sHostedPassword, 3)
        End If

        ' The placeholders are replaced without regard to case, so "[Username]" in the template is
        ' also filled.
        sBody = Replace(sBody, "[username]", sHostedEmail, , , CompareMethod.Text)
        sBody = Replace(sBody, "[password]", sPW, , , CompareMethod.Text)
        sBody = Replace(sBody, "[fullname]", sHostedFullName, , , CompareMethod.Text)

        sError = _Misc.SendEmail(sHostedEmail, "sales@mapvendor.example", "Obbelia.net Account Information", sBody,
                                 Application("HostedSMTPServer"), Application("HostedSMTPUsername"), Application("HostedSMTPPassword"), "false", Application("HostedSMTPPort"))
        If sError <> "" Then sReturn = sError

        Return sReturn

    End Function

End Class
