' Serves as the request dispatcher for the project management page. Each load first resolves the
' application root and turns on hosted mode when a marker file exists. It also loads application
' variables into Application state once and makes sure a CSRF token is in the session, emitting it
' as a meta tag. An SSO callback or SSO start is handled before the action switch. Each recognised
' action runs its handler and exits; hosted-only actions on a non-hosted install fall through to
' normal page rendering. AddProject copies an existing folder under the root into a new project
' folder, with IsInsideFolder keeping the source inside the root.
Option Explicit On
Imports System.Data.SQLite
Imports System.IO
Imports System.Web
Imports System.Web.UI


Partial Public Class _default
    Inherits System.Web.UI.Page

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim action As String
        Dim isHosted As Boolean = False

        ' Set AppRoot from ENGINE folder
        Dim ApplicationRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")

        ' The presence of this file is the only switch for hosted mode, and it gates the
        ' hosted-only actions and the sign-in form below.
        If File.Exists(ApplicationRoot & "_engine\hosted.txt") Then
            isHosted = True
            _Hosted.GetHostedAccountFromCookie(ApplicationRoot, Page)
            spanManageProjectsLabel.InnerHtml = "Obbelia.NET"
            LoadSmtpConfig(ApplicationRoot)
        End If

        ' Get basic app variables
        If Application("AppName") = "" Then
            ' Runs only while Application("AppName") is empty, so normally just on the first
            ' request after the application starts; the connection exists only to load the
            ' variables.
            Dim tempConn As SQLiteConnection = _Misc.OpenAppDb(ApplicationRoot)  ' Temporary connection (closed below).
            _Startup.GetAppVariables(ApplicationRoot, Application, tempConn, Page)
            tempConn.Close()
        End If

        ' CSRF-token generating
        _Misc.EnsureCSRFToken(Session, Request, Response, "manage_CSRFToken")
        ' Concatenating with "" turns a missing session value into an empty string before
        ' attribute encoding, so the meta tag is always well formed.
        litCSRFToken.Text = "<meta name=""csrf-token"" content=""" & HttpUtility.HtmlAttributeEncode("" & Session("manage_CSRFToken")) & """ />"

        spanProductVersion.InnerHtml = _Misc.GetProductVersionCached()
        ' The product version is appended as a query string so browsers fetch fresh CSS and
        ' scripts whenever the version changes.
        litAppIncludes.Text = "<link href=""__Obbelia.css?v=" & _Misc.GetProductVersionCached() & """ rel=""stylesheet""/><script src=""___ProjectList.js?v=" & _Misc.GetProductVersionCached() & """></script><script src=""___Project.js?v=" & _Misc.GetProductVersionCached() & """></script><script src=""___Hosted.js?v=" & _Misc.GetProductVersionCached() & """></script>"

        ' SSO callback
        If (Request.Form("state") & "") = "manage_sso" Then
            ' This check comes before the action switch, so a post carrying state=manage_sso never
            ' reaches any action handler.
            ManageSSO_HandleCallback()
            Exit Sub
        End If

        ' SSO login initiation
        If Request.QueryString("sso") = "manage" Then
            ManageSSO_InitLogin()
            Exit Sub
        End If

        ' LCase makes action names case-insensitive, and a posted action takes precedence; the
        ' querystring is read only when the form value is empty.
        action = LCase(Request.Form("action"))
        If action = "" Then action = LCase(Request.QueryString("action"))

        Select Case action

            Case "addproject"
                AddProject()
                Exit Sub

            Case "deleteproject"
                DeleteProject()
                Exit Sub

            Case "loadprojects"
                LoadProjects()
                Exit Sub

            Case "assignmanagepassword"
                AssignManagePassword()
                Exit Sub

            Case "removemanagepassword"
                RemoveManagePassword()
                Exit Sub

            Case "validatemanagepassword"
                ValidateManagePassword()
                Exit Sub

            Case "generatemanagebackupcodes"
                GenerateManageBackupCodes()
                Exit Sub

            Case "checkmanagebackupcodes"
                CheckManageBackupCodes()
                Exit Sub

            Case "validatemanagebackupcode"
                ValidateManageBackupCode()
                Exit Sub

            Case "managelogout"
                ManageLogout()
                Exit Sub

            Case "savemanagesso"
                SaveManageSSO()
                Exit Sub

            Case "removemanagesso"
                RemoveManageSSO()
                Exit Sub

            Case "upgradeproject"

                UpgradeProject()
                Exit Sub

            Case "lockproject"

                LockProject()
                Exit Sub

            Case "activate"
                Activate()
                Exit Sub

            Case "evaluate"
                Evaluate()
                Exit Sub


            ' When the install is not hosted there is no Exit Sub, so control leaves the Select.
            ' Because action is non-empty, LoadProjectsForm then renders.
            Case "signup"
                If isHosted Then
                    ShowSignupForm(ApplicationRoot)
                    Exit Sub
                End If

            Case "hostedsignin"
                If isHosted Then
                    HostedSignIn(ApplicationRoot)
                    Exit Sub
                End If

            Case "hostedsignout"
                If isHosted Then
                    HostedSignOut()
                    Exit Sub
                End If

            Case "createhostedaccount"
                If isHosted Then
                    CreateHostedAccount()
                    Exit Sub
                End If

            ' Unlike the four cases above, these hosted account actions run whether or not
            ' isHosted is set.
            Case "showhostedaccounts"
                ShowHostedAccounts(ApplicationRoot)
                Exit Sub

            Case "recordhostededition"
                RecordHostedEdition(ApplicationRoot)
                Exit Sub

            Case "savehostedaccountdetails"
                SaveHostedAccountDetails(ApplicationRoot)
                Exit Sub

            Case "deletehostedaccount"
                DeleteHostedAccount(ApplicationRoot)
                Exit Sub

            Case "hostedforgotpassword"
                HostedForgotPassword(ApplicationRoot)
                Exit Sub

            Case "resetp"
                ResetHostedAccountPassword(ApplicationRoot)
                Exit Sub

            Case "saveforgotpassword"
                SaveForgotPassword(ApplicationRoot)
                Exit Sub

            Case "applyhostedfilters"
                ApplyHostedFilters()
                Exit Sub

        End Select

        ' The sign-in form appears only with no action, no hosted account in the session, and
        ' hosted mode. For example, hosted with action "foo" still renders the projects form.
        If action = "" And Session("hostedaccountid") = "" And isHosted Then
            ShowSignInForm(ApplicationRoot)
        Else
            LoadProjectsForm()
        End If

    End Sub

    ''' <summary>
    ''' Replies in plain text: an empty body means a plain copy succeeded, "codes:" plus text means
    ''' a template project was initialised, and anything else is an error message. When copyfrom is
    ''' empty, nothing is written and the page renders normally.
    ''' </summary>
    Sub AddProject()

        Dim validate_msg As String
        Dim newprojectname As String
        Dim copyfrom As String
        Dim adminpassword As String

        Dim Root$ = _Misc.GetRoot_FromEngine(Request)
        newprojectname = Trim(Request.Form("projectname"))
        copyfrom = Request.Form("copyfrom")
        adminpassword = Trim(Request.Form("adminpwd"))

        If copyfrom <> "" Then

            Dim isTemplate As Boolean = (copyfrom = "template_project")
            If isTemplate Then
                ' Only template copies require an admin password, at least 8 characters after
                ' trimming.
                If adminpassword = "" OrElse adminpassword.Length < 8 Then
                    Response.Clear()
                    Response.Write("Error: Admin password must be at least 8 characters.")
                    Response.End()
                    Exit Sub
                End If
            End If

            validate_msg = _Startup.ValidateProjectName(newprojectname, Root & newprojectname)

            If validate_msg <> "" Then

                Response.Clear()
                Response.Write(validate_msg)
                Response.End()
                Exit Sub

            End If

            Dim di As New DirectoryInfo(Root$ & copyfrom)

            ' Both conditions must hold; a copyfrom such as "..\other" resolves outside the root
            ' and gets the same not-found error.
            If IsInsideFolder(Root, copyfrom) AndAlso di.Exists Then

                _Misc.CopyDirectory(Root & copyfrom, Root & newprojectname)

                ' In hosted mode with a signed-in account, the new project is tied to that account
                ' and logged, and expired accounts are purged at the same time.
                If File.Exists(Root & "_engine\hosted.txt") And Page.Session("hostedaccountid") <> "" Then

                    _Startup.RecordHostedAccountID(Root, newprojectname, Page)

                    _Hosted.AddEventToHostedLog(Root, "Created project: " & newprojectname, Page)

                    _Hosted.DeleteExpiredAccounts(Root$, Page)

                End If

                If isTemplate Then
                    Dim codes As String
                    Try
                        codes = InitialiseNewProject(Root, newprojectname, adminpassword)
                    Catch ex As Exception
                        Try
                            ' Pooled SQLite connections are released so files in the new folder
                            ' are not held open when the folder is removed. Cleanup failures are
                            ' ignored so the client still gets the error text.
                            SQLiteConnection.ClearAllPools()
                            Directory.Delete(Root & newprojectname, True)
                        Catch
                        End Try
                        Response.Clear()
                        Response.Write("Error: Failed to initialise project. Please try again.")
                        Response.End()
                        Exit Sub
                    End Try
                    Response.Clear()
                    Response.Write("codes:" & codes)
                    Response.End()
                    Exit Sub
                End If

            Else

                Response.Clear()
                Response.Write("Error: 'template_project' folder cannot be found.")
                Response.End()
                Exit Sub

            End If

            ' A successful copy from a non-template folder answers with an empty body.
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Normalises both paths and requires the target to be strictly below the base. A trailing
    ''' separator is added to the base so that "C:\app" does not match "C:\appX". The target is
    ''' built by plain concatenation, so baseFolder must already end with a separator. Example: base
    ''' "C:\app\" with "template_project" gives "C:\app\template_project", which is longer and
    ''' prefixed, so True; "..\x" gives "C:\x", so False; "" gives "C:\app", which is shorter than
    ''' "C:\app\", so False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal relativePath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Dim targetPath As String = Path.GetFullPath(baseFolder & relativePath)
            Return targetPath.Length > basePath.Length AndAlso targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any exception from path resolution, such as invalid characters, is treated as
            ' outside the folder.
            Return False
        End Try
    End Function


End Class
