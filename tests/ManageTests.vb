' The manage screen (_engine/default.aspx): projects, licence, manage password and SSO,
' hosted accounts. Tests that change site-wide settings run in a collection of their own, alone.
Imports System.IO
Imports System.Net

''' <summary>
''' Tests in this class change nothing shared by other sessions, so they run in parallel. Each one
''' makes its own Site (one browser session) and either fresh project names from NewProject or
''' UniqueName, so no two tests touch the same folder.
''' </summary>
Public Class ManageTests
    ''' <summary>
    ''' Relative to Site.BaseUrl. Site.Get and Site.Post resolve it against the base address, the
    ''' same way for every action posted below.
    ''' </summary>
    Private Const Manage = "_engine/default.aspx"

    <Fact>
    Public Sub ManageScreenShowsTheKeyPromptAndListsProjects()
        Dim s As New Site()
        ' A session that has just been made, viewing the page for the first time, gets the key
        ' prompt element in the markup.
        Assert.Contains("id=""divKeyPrompt""", s.Get(Manage))
        Dim sName = s.NewProject()
        ' The project list is not in the page itself. It comes back from the "loadprojects"
        ' action, and each project links one folder up from _engine, hence the "../name/" href.
        Assert.Contains("href=""../" & sName & "/""", s.Post(Manage, "action", "loadprojects"))
    End Sub

    <Fact>
    Public Sub AddProjectFromTemplateAnswersTheBackupCodes()
        Dim s As New Site()
        Dim sName = Site.UniqueName("a")
        ' "short" has 5 characters, under the 8 required. The password check answers before
        ' anything is written, and the next line confirms that no project folder was made for the
        ' name.
        Assert.Equal("Error: Admin password must be at least 8 characters.", s.Post(Manage, "action", "addproject", "projectname", sName, "copyfrom", "template_project", "adminpwd", "short"))
        Assert.False(Directory.Exists(Path.Combine(Site.Root, sName)))
        ' An empty project name is refused with the name quoted as '', even though the password is
        ' valid.
        Assert.Equal("The project name '' is not valid.", s.Post(Manage, "action", "addproject", "projectname", "", "copyfrom", "template_project", "adminpwd", "Admin-pass-1"))
        Dim sReply = s.Post(Manage, "action", "addproject", "projectname", sName, "copyfrom", "template_project", "adminpwd", "Admin-pass-1")
        ' The reply is "codes:" then eight backup codes separated by commas: the pattern has seven
        ' code-plus-comma groups and one final code. Each code is three groups of four characters
        ' from A–Z and 2–9, joined by hyphens.
        Assert.Matches("^codes:([A-Z2-9]{4}-[A-Z2-9]{4}-[A-Z2-9]{4},){7}[A-Z2-9]{4}-[A-Z2-9]{4}-[A-Z2-9]{4}$", sReply)
        ' The new project's database sits under its data folder once the template has been copied.
        Assert.True(File.Exists(Path.Combine(Site.Root, sName, "data", "project.db")))
    End Sub

    <Fact>
    Public Sub CopyProject()
        Dim s As New Site()
        Dim sFrom = s.NewProject()
        Dim sCopy = Site.UniqueName("c")
        ' A copy from an existing project needs no admin password field and answers with an empty
        ' string on success.
        Assert.Equal("", s.Post(Manage, "action", "addproject", "projectname", sCopy, "copyfrom", sFrom))
        Assert.True(File.Exists(Path.Combine(Site.Root, sCopy, "data", "project.db")))
        ' When the source project does not exist, the message names the template folder rather
        ' than the name that was asked for. The assertion fixes that wording.
        Assert.Equal("Error: 'template_project' folder cannot be found.", s.Post(Manage, "action", "addproject", "projectname", Site.UniqueName("c"), "copyfrom", "nosuchproject"))
    End Sub

    <Fact>
    Public Sub DeleteProject()
        Dim s As New Site()
        Dim sName = s.NewProject()
        ' deleteproject answers empty, and the next line checks that the whole project folder is
        ' gone, not only its data.
        Assert.Equal("", s.Post(Manage, "action", "deleteproject", "projectname", sName))
        Assert.False(Directory.Exists(Path.Combine(Site.Root, sName)))
    End Sub

    <Fact>
    Public Sub UpgradeProjectRestoresTheMarkerAndThePage()
        Dim s As New Site()
        Dim sName = s.NewProject()
        ' Removing the marker file and the project's own page makes the project count as out of
        ' date. The list then carries the upgrade icon.
        File.Delete(Path.Combine(Site.Root, sName, "data", "Obbelia5.txt"))
        File.Delete(Path.Combine(Site.Root, sName, "default.aspx"))
        Assert.Contains("images/upgradeproject.png", s.Post(Manage, "action", "loadprojects"))
        ' upgradeproject writes both files back. The report count must be exactly 1, so the
        ' 'openrequests' row exists afterwards without being duplicated. COUNT comes back from
        ' SQLite as a 64-bit integer, hence 1L.
        Assert.Equal("", s.Post(Manage, "action", "upgradeproject", "projectname", sName))
        Assert.True(File.Exists(Path.Combine(Site.Root, sName, "data", "Obbelia5.txt")))
        Assert.True(File.Exists(Path.Combine(Site.Root, sName, "default.aspx")))
        Assert.Equal(1L, Site.Sql(sName, "SELECT COUNT(*) FROM [_Reports] WHERE [id] = 'openrequests'"))
    End Sub

    <Fact>
    Public Sub LockAndUnlockShowInTheProjectMenu()
        Dim s As New Site()
        Dim sName = s.NewProject()
        ' The lock reply is not checked. Its effect is read through the project menu dialog, which
        ' then offers unlock and no lock.
        s.Post(Manage, "action", "lockproject", "projectname", sName, "lock", "true")
        Dim sMenu = s.Post("_engine/dialog_project_menu.aspx", "parm1", sName)
        Assert.Contains("id=""divProjectMenuUnLock""", sMenu)
        Assert.DoesNotContain("id=""divProjectMenuLock""", sMenu)
        ' Unlocking removes data/locked.txt, and the menu offers lock again.
        s.Post(Manage, "action", "lockproject", "projectname", sName, "lock", "false")
        Assert.False(File.Exists(Path.Combine(Site.Root, sName, "data", "locked.txt")))
        Assert.Contains("id=""divProjectMenuLock""", s.Post("_engine/dialog_project_menu.aspx", "parm1", sName))
    End Sub

    <Fact>
    Public Sub ActivateRefusesAKeyThatIsNotValid()
        ' "123456789" is refused with the fixed message; no key is stored by this test.
        Assert.Equal("The key entered is not valid", New Site().Post(Manage, "action", "activate", "key", "123456789"))
    End Sub

    <Fact>
    Public Sub EvaluateGivesTheSessionTheChosenEdition()
        Dim s As New Site()
        Dim sName = s.NewProject()
        ' The chosen edition belongs to this session. Tools_About, asked for a project in the same
        ' session, then names it, preceded by ">" as it appears after a tag.
        s.Post(Manage, "action", "evaluate", "edition", "Standard Edition")
        Assert.Contains(">Standard Edition", s.Post("_engine/Tools_About.aspx", "projectname", sName))
    End Sub
End Class

''' <summary>
''' Every class marked with this collection name runs one test at a time and never alongside other
''' collections. These tests change application.db and files under _engine that every session reads.
''' The empty class only carries the attribute for xUnit.
''' </summary>
<CollectionDefinition("Site-wide manage settings", DisableParallelization:=True)>
Public Class SiteWideManageSettings
End Class

' Direct access to the application database (what an operator or the mail would provide).
Friend Module AppDb
    Function Scalar(sSQL As String, ParamArray args() As Object) As Object
        ' The path is built from Site.Root, so these tests and the site under test share one file.
        ' Using closes the connection on every return.
        Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(Site.Root, "_engine", "application.db"))
            cn.Open()
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            For i = 0 To args.Length - 1
                ' Parameter names must match the @p markers in the SQL text; arguments beyond
                ' those are bound but unused.
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module

''' <summary>
''' These tests change the evaluation start, the manage password and manage SSO. Every other session
''' sees those settings, so the class runs in the non-parallel collection.
''' </summary>
<Collection("Site-wide manage settings")>
Public Class ManageSettingsTests
    Private Const Manage = "_engine/default.aspx"

    <Fact>
    Public Sub ExpiredEvaluationStaysExpired()
        ' Keeps the current value, or Nothing if there is none, so the Finally block can put back
        ' exactly what was there.
        Dim sOld = AppDb.Scalar("SELECT [value] FROM [_ApplicationProperties] WHERE [name] = 'eval start'")
        ' DELETE then INSERT leaves one row whether or not one existed. The start is 40 days back,
        ' in the yyyy-MM-dd HH:mm:ss form, which is past the 30 days named in the expected
        ' message.
        AppDb.Scalar("DELETE FROM [_ApplicationProperties] WHERE [name] = 'eval start'; INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES ('eval start', @p0)", Now.AddDays(-40).ToString("yyyy-MM-dd HH:mm:ss"))
        Try
            Dim s As New Site()
            Assert.Contains("30-Day Evaluation Has Expired", s.Get(Manage))
            ' Choosing an edition after expiry does not lift it: the next view still shows the
            ' expired notice.
            s.Post(Manage, "action", "evaluate", "edition", "Enterprise Edition")
            Assert.Contains("30-Day Evaluation Has Expired", s.Get(Manage))
        Finally
            AppDb.Scalar("DELETE FROM [_ApplicationProperties] WHERE [name] = 'eval start'")
            ' The old value is restored only if one existed. A site that had no start row is left
            ' without one, rather than with a Nothing value.
            If sOld IsNot Nothing Then AppDb.Scalar("INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES ('eval start', @p0)", sOld)
        End Try
    End Sub

    <Fact>
    Public Sub ManagePasswordAssignValidateLogoutRemove()
        Dim s As New Site()
        s.Get(Manage)
        ' From here on, every new session meets the password prompt. The Finally must remove it,
        ' or later tests would find the manage screen closed.
        Assert.Equal("OK", s.Post(Manage, "action", "assignmanagepassword", "password", "Manage-pw-1"))
        Try
            Dim other As New Site()
            ' A second session, which never entered the password, is shown the prompt in the page
            ' script.
            Assert.Contains("ShowManagePasswordPrompt();", other.Get(Manage))
            Assert.Equal("The password entered is not correct", other.Post(Manage, "action", "validatemanagepassword", "password", "nope"))
            ' The right password answers empty and opens the screen for that session only. The
            ' next line shows the prompt gone for it.
            Assert.Equal("", other.Post(Manage, "action", "validatemanagepassword", "password", "Manage-pw-1"))
            Assert.DoesNotContain("ShowManagePasswordPrompt();", other.Get(Manage))
            ' managelogout closes the screen for that session again, and the prompt returns on the
            ' following view.
            Assert.Equal("OK", other.Post(Manage, "action", "managelogout"))
            Assert.Contains("ShowManagePasswordPrompt();", other.Get(Manage))
        Finally
            s.Post(Manage, "action", "removemanagepassword")
        End Try
        ' After removal, a brand-new session is no longer prompted, so no site-wide password is
        ' left behind.
        Assert.DoesNotContain("ShowManagePasswordPrompt();", New Site().Get(Manage))
    End Sub

    <Fact>
    Public Sub BackupCodesGenerateCheckAndValidateOnce()
        Dim s As New Site()
        s.Get(Manage)
        s.Post(Manage, "action", "assignmanagepassword", "password", "Manage-pw-1")
        Try
            ' Generating codes uses the session that set the password. The reply has the same
            ' "codes:" form as a new project's codes.
            Dim sCodes = s.Post(Manage, "action", "generatemanagebackupcodes")
            Assert.StartsWith("codes:", sCodes)
            Assert.Equal("true", s.Post(Manage, "action", "checkmanagebackupcodes"))
            Dim other As New Site()
            ' A session without manage access may not generate codes.
            Assert.Equal("Error: Not authorised.", other.Post(Manage, "action", "generatemanagebackupcodes"))
            ' Substring(6) drops "codes:" (6 characters) and Split gives the single codes; index 3
            ' is the fourth of them.
            Dim sCode = sCodes.Substring(6).Split(","c)(3)
            ' Sent in lower case and still accepted, so the code check ignores case. The code then
            ' opens the screen for that session.
            Assert.Equal("", other.Post(Manage, "action", "validatemanagebackupcode", "code", sCode.ToLower()))
            Assert.DoesNotContain("ShowManagePasswordPrompt();", other.Get(Manage))
            ' The same code from yet another session is refused, so each code works once.
            Assert.Equal("Error: Invalid backup code.", New Site().Post(Manage, "action", "validatemanagebackupcode", "code", sCode))
        Finally
            s.Post(Manage, "action", "removemanagepassword")
        End Try
        ' With the password removed, the check answers "false": the codes go with the password.
        Assert.Equal("false", s.Post(Manage, "action", "checkmanagebackupcodes"))
    End Sub

    <Fact>
    Public Sub ManagePasswordLocksOutAfterFiveWrongTries()
        Dim s As New Site()
        s.Get(Manage)
        s.Post(Manage, "action", "assignmanagepassword", "password", "Manage-pw-1")
        Try
            Dim other As New Site()
            ' Five wrong tries, each with a different password, all get the plain "not correct"
            ' reply.
            For i = 1 To 5
                Assert.Equal("The password entered is not correct", other.Post(Manage, "action", "validatemanagepassword", "password", "wrong" & i))
            Next
            ' The sixth try is refused with the lockout message even though the password is right.
            Assert.Equal("Too many failed attempts. Please try again later.", other.Post(Manage, "action", "validatemanagepassword", "password", "Manage-pw-1"))
            ' A new session with the right password gets in. The lockout shown here applies to the
            ' session that failed, not to the whole site.
            Assert.Equal("", New Site().Post(Manage, "action", "validatemanagepassword", "password", "Manage-pw-1"))
        Finally
            s.Post(Manage, "action", "removemanagepassword")
        End Try
    End Sub

    <Fact>
    Public Sub ManageSSOSaveAndRemove()
        Dim s As New Site()
        ' Enables manage SSO with a client id, secret and tenant, an empty group id and cloud, and
        ' fallback on; the reply is "OK".
        Assert.Equal("OK", s.Post(Manage, "action", "savemanagesso", "enabled", "true", "clientid", "client-1", "clientsecret", "secret", "tenant", "tenant-1", "groupid", "", "fallback", "true", "cloud", ""))
        Try
            ' Any new session now gets the page with the SSO flag set to 'true' and the password
            ' prompt still shown.
            Dim sPage = New Site().Get(Manage)
            Assert.Contains("var ManageSSOEnabled='true';", sPage)
            Assert.Contains("ShowManagePasswordPrompt();", sPage)
            ' The sign-in goes to Entra ID (not called here): the redirect names the tenant and client.
            Dim r = New Site().Client.GetAsync(Manage & "?sso=manage").Result
            ' Site.Client returns the redirect itself rather than following it (ProjectTests
            ' checks its Redirect status). Location therefore starts with the Entra ID sign-in
            ' address for the saved tenant and carries the saved client id.
            Assert.StartsWith("https://login.microsoftonline.com/tenant-1/", r.Headers.Location.ToString())
            Assert.Contains("client_id=client-1", r.Headers.Location.ToString())
        Finally
            ' Asserted inside Finally so that a failed removal is reported instead of silently
            ' leaving SSO on for later tests.
            Assert.Equal("OK", s.Post(Manage, "action", "removemanagesso"))
        End Try
        ' After removal, new sessions see the flag as 'false'.
        Assert.Contains("var ManageSSOEnabled='false';", New Site().Get(Manage))
    End Sub
End Class

' Hosted mode is on while _engine/hosted.txt exists: for this class only.
Public Class HostedMode
    Implements IDisposable
    ''' <summary>
    ''' A new 32-hex-digit token (format "N", no hyphens) for each fixture instance.
    ''' HostedTests.Admin sends it in a cookie, and the constructor stores it on the admin account.
    ''' </summary>
    Public ReadOnly AdminToken As String = Guid.NewGuid().ToString("N")
    Private ReadOnly sFlag As String = Path.Combine(Site.Root, "_engine", "hosted.txt")

    Public Sub New()
        ' While this file exists, every session of the site is in hosted mode, until Dispose
        ' deletes it.
        File.WriteAllText(sFlag, "hosted")
        ' The administrator account (id and name 'admin') is made by the operator, not by the program.
        If CInt(AppDb.Scalar("UPDATE [_Accounts] SET [hosted_token] = @p0 WHERE [id] = 'admin'; SELECT changes()", AdminToken)) = 0 Then
            AppDb.Scalar("INSERT INTO [_Accounts] ([id],[AccountName],[hosted_token]) VALUES ('admin','admin',@p0)", AdminToken)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the flag file is removed; the admin row and its token stay in the application
        ' database.
        File.Delete(sFlag)
    End Sub
End Class

''' <summary>
''' xUnit makes one HostedMode before the first test of this class and disposes it after the last,
''' so hosted mode covers exactly these tests. The collection keeps the other site-wide tests from
''' running while it is on.
''' </summary>
<Collection("Site-wide manage settings")>
Public Class HostedTests
    Implements IClassFixture(Of HostedMode)
    Private Const Manage = "_engine/default.aspx"
    Private ReadOnly Hosted As HostedMode

    Public Sub New(fixture As HostedMode)
        ' The fixture comes through the constructor; it is kept only for AdminToken.
        Hosted = fixture
    End Sub

    ' Signs up a new account in the site's session; returns its e-mail. No SMTP server is set, so
    ' the mail is refused after the account is made.
    Private Shared Function SignUp(s As Site) As String
        ' UniqueName gives a new address on each call, so signups never meet "already exists".
        Dim sEmail = Site.UniqueName("u") & "@example.com"
        ' This reply is expected after the account has been made. Callers read the account back by
        ' e-mail or use the signed-in session.
        Assert.Equal("SMTP Server field cannot be blank", s.Post(Manage, "action", "createhostedaccount", "fullname", "Ann", "company", "Acme", "email", sEmail, "password", "pw-1234"))
        Return sEmail
    End Function

    Private Function Admin() As Site
        Dim s As New Site()
        ' Both cookies are put into the session's container for the base URL, so every request
        ' from this Site carries the admin name and the fixture's token.
        s.Cookies.Add(New Uri(Site.BaseUrl), New Cookie("obbelia_hostedaccountname", "admin"))
        s.Cookies.Add(New Uri(Site.BaseUrl), New Cookie("obbelia_hostedtoken", Hosted.AdminToken))
        Return s
    End Function

    Private Shared Function AccountID(sEmail As String) As String
        ' Accounts are named by their e-mail. CStr of Nothing is Nothing when no account has that
        ' name.
        Return CStr(AppDb.Scalar("SELECT [id] FROM [_Accounts] WHERE [AccountName] = @p0", sEmail))
    End Function

    <Fact>
    Public Sub SignUpMakesAnAccountAndSignsIn()
        Dim s As New Site()
        ' The "signup" query value makes the page show the signup form.
        Assert.Contains("id=""divHostedSignup""", s.Get(Manage & "?action=signup"))
        Dim sEmail = SignUp(s)
        ' After signup, the same session's page header shows the e-mail before the dropdown caret,
        ' so signup also signs in.
        Assert.Contains(">" & sEmail & " <span class=""caret"">", s.Get(Manage))
        ' A second signup with the same e-mail is refused, with the e-mail quoted.
        Assert.Equal("Error: The account '" & sEmail & "' already exists.", s.Post(Manage, "action", "createhostedaccount", "fullname", "Ann", "company", "Acme", "email", sEmail, "password", "pw-1234"))
        Dim sProject = s.NewProject()
        ' A project made while signed in stores the account's id, and nothing else, in
        ' data/hostedaccountid.txt.
        Assert.Equal(AccountID(sEmail), File.ReadAllText(Path.Combine(Site.Root, sProject, "data", "hostedaccountid.txt")))
    End Sub

    <Fact>
    Public Sub SignUpMailGoesThroughTheHostedSmtpSettings()
        ' Points the hosted mail settings at port 1 on the local machine. Sending then fails with
        ' the connection-check message instead of the blank-server one, which shows that signup
        ' mail uses these hosted settings. The Finally block deletes both rows.
        AppDb.Scalar("INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES ('HostedSMTPServer','127.0.0.1'), ('HostedSMTPPort','1')")
        Try
            Assert.Contains("Confirm that the server name, username, password and port are correct.", New Site().Post(Manage, "action", "createhostedaccount", "fullname", "Bo", "company", "Acme", "email", Site.UniqueName("u") & "@example.com", "password", "pw-1234"))
        Finally
            AppDb.Scalar("DELETE FROM [_ApplicationProperties] WHERE [name] IN ('HostedSMTPServer','HostedSMTPPort')")
        End Try
    End Sub

    <Fact>
    Public Sub SignInAndOut()
        Dim sEmail = SignUp(New Site())
        Dim s As New Site()
        Assert.Contains("id=""divHostedSignIn""", s.Get(Manage))
        ' A wrong password is refused with the same message that an unknown account name would
        ' get.
        Assert.Equal("Error: Account name or password not valid.", s.Post(Manage, "action", "hostedsignin", "email", sEmail, "password", "wrong"))
        Assert.Equal("", s.Post(Manage, "action", "hostedsignin", "email", sEmail, "password", "pw-1234"))
        ' Once signed in, the sign-in element is no longer in the page; signing out brings it
        ' back.
        Assert.DoesNotContain("id=""divHostedSignIn""", s.Get(Manage))
        Assert.Equal("", s.Post(Manage, "action", "hostedsignout"))
        Assert.Contains("id=""divHostedSignIn""", s.Get(Manage))
    End Sub

    <Fact>
    Public Sub TrialAccountRecordsItsEdition()
        Dim s As New Site()
        ' SignUp leaves this session signed in as the new trial account.
        SignUp(s)
        ' Only known editions are taken; "Gold Edition" is refused.
        Assert.Equal("Error: Unknown edition.", s.Post(Manage, "action", "recordhostededition", "edition", "Gold Edition"))
        Assert.Equal("", s.Post(Manage, "action", "recordhostededition", "edition", "Standard Edition"))
        ' The recorded edition comes back selected in the edition dropdown of the project list.
        Assert.Contains("<option selected>Standard Edition</option>", s.Post(Manage, "action", "loadprojects"))
    End Sub

    <Fact>
    Public Sub AdminListsOpensAndSavesAccounts()
        Dim user As New Site()
        Dim sEmail = SignUp(user)
        Dim sID = AccountID(sEmail)
        ' An ordinary account gets "Not authorised" for the account list.
        Assert.Equal("Error: Not authorised.", user.Post(Manage, "action", "showhostedaccounts"))
        Dim a = Admin()
        ' The admin list has a link calling ShowHostedAccountDetail with the account's id. The
        ' detail page shows the e-mail as an input value.
        Assert.Contains("ShowHostedAccountDetail('" & sID & "')", a.Post(Manage, "action", "showhostedaccounts"))
        Assert.Contains("value=""" & sEmail & """", a.Post("_engine/HostedAccountDetail.aspx", "action", "gethostedaccountdetails", "parm1", sID))
        ' The admin account's name in a cookie, without its token, is no admin.
        Dim spoof As New Site()
        spoof.Cookies.Add(New Uri(Site.BaseUrl), New Cookie("obbelia_hostedaccountname", "admin"))
        Dim sDetail = spoof.Post("_engine/HostedAccountDetail.aspx", "action", "gethostedaccountdetails", "parm1", sID)
        Assert.DoesNotContain("divHostedProfileAdminFields", sDetail)
        Assert.DoesNotContain("divDeleteHostedAccountLink", sDetail)
        ' The trial runs 30 days from its start: moved back 40 days, the account has expired.
        Assert.Equal("", a.Post(Manage, "action", "savehostedaccountdetails", "accountid", sID, "accountname", sEmail, "fullname", "Ann B", "company", "Acme",
                                "payment", "", "code", "", "edition", "Enterprise Edition", "trialstart", Now.AddDays(-40).ToString("yyyy-MM-dd")))
        ' The user's own session sees the change at once: loadprojects now reports the trial as
        ' expired.
        Assert.Contains("Trial Expired", user.Post(Manage, "action", "loadprojects"))
        ' Renaming an account to a name that is already taken ('admin') is refused with the
        ' duplicate-name message.
        Assert.Equal("Error: Account name 'admin' already exists.", user.Post(Manage, "action", "savehostedaccountdetails", "accountid", sID, "accountname", "admin"))
    End Sub

    <Fact>
    Public Sub AdminDeletesAnAccount()
        Dim sID = AccountID(SignUp(New Site()))
        Dim a = Admin()
        ' The admin account itself cannot be deleted, not even by the admin.
        Assert.Equal("Error: This account cannot be deleted.", a.Post(Manage, "action", "deletehostedaccount", "accountid", "admin"))
        Assert.Equal("", a.Post(Manage, "action", "deletehostedaccount", "accountid", sID))
        ' After deletion there is no row, so Scalar returns Nothing.
        Assert.Null(AppDb.Scalar("SELECT [id] FROM [_Accounts] WHERE [id] = @p0", sID))
    End Sub

    <Fact>
    Public Sub AdminFiltersTheProjectList()
        Dim a = Admin()
        ' Filter values go as "true"/"false" strings; the reply is empty.
        Assert.Equal("", a.Post(Manage, "action", "applyhostedfilters", "showactive", "false", "showtrials", "true", "showexpired", "true", "showsizes", "false"))
        Dim sPage = a.Get(Manage)
        ' [^>]* keeps each match inside one input tag: the trials box is checked and the active
        ' box is not.
        Assert.Matches("id=""chkshowtrials""[^>]*checked", sPage)
        Assert.DoesNotMatch("id=""chkshowactive""[^>]*checked", sPage)
    End Sub

    <Fact>
    Public Sub ForgotPasswordResetsThroughTheMailedLink()
        Dim sEmail = SignUp(New Site())
        Dim s As New Site()
        ' The link goes out by mail (refused here: no SMTP server); its token is the account's.
        Assert.Equal("SMTP Server field cannot be blank", s.Post(Manage, "action", "hostedforgotpassword", "email", sEmail))
        ' The token is read straight from the database, as the mailed link would carry it.
        Dim sToken = CStr(AppDb.Scalar("SELECT [hosted_token] FROM [_Accounts] WHERE [AccountName] = @p0", sEmail))
        ' The reset page takes the e-mail and token from the query, both escaped.
        Assert.Contains("Choose a new password", s.Get(Manage & "?action=resetp&e=" & Uri.EscapeDataString(sEmail) & "&t=" & Uri.EscapeDataString(sToken)))
        Assert.Equal("", s.Post(Manage, "action", "saveforgotpassword", "email", sEmail, "token", sToken, "password", "new-pw-1"))
        ' A second use of the same link is refused, and the sign-in on the next line works with
        ' the first new password.
        Assert.Equal("Error: This password reset link is not valid or has expired.", s.Post(Manage, "action", "saveforgotpassword", "email", sEmail, "token", sToken, "password", "new-pw-2"))
        Assert.Equal("", s.Post(Manage, "action", "hostedsignin", "email", sEmail, "password", "new-pw-1"))
    End Sub

    <Fact>
    Public Sub SubscriptionCreatedRecordsThePayment()
        Dim sID = AccountID(SignUp(New Site()))
        ' The account id, amount and transaction code go in the query (cm, amt, tx), and the item
        ' name goes in the form.
        Dim sPage = New Site().Post("_engine/SubscriptionCreated.aspx?cm=" & sID & "&amt=10.00&tx=TX-1", "item_name", "Obbelia Professional")
        Assert.Contains("Subscription successfully activated", sPage)
        ' SQLite's || joins edition, payment and code with "|". The edition "Professional Edition"
        ' follows from the item name ending in "Professional".
        Assert.Equal("Professional Edition|10.00|TX-1", AppDb.Scalar("SELECT [hosted edition] || '|' || [payment] || '|' || [code] FROM [_Accounts] WHERE [id] = @p0", sID))
    End Sub
End Class
