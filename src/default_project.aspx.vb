Imports System.Data.SQLite
Imports System.Web.UI

Public Class default_project
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The version is added to each URL as a query string, so browsers fetch fresh files after
        ' the version changes.
        Dim cachebust As String = _Misc.GetProductVersionCached
        litAppScripts.Text = "<script src=""../_engine/___Project.js?v=" & cachebust & """></script>" &
                             "<script src=""../_engine/___Floors.js?v=" & cachebust & """></script>" &
                             "<script src=""../_engine/___Forms.js?v=" & cachebust & """></script>"
        litAppCSS.Text = "<link href=""../_engine/__Obbelia.css?v=" & cachebust & """ type=""text/css"" rel=""stylesheet"" />"


        If Not Page.IsPostBack Then
            Dim sRootPath As String = _Misc.GetRoot_FromProject(Request)
            Dim sProjectName As String = _Misc.GetProjectName(Request)

            ' Each sign-in callback exits before DisplayProject, so the project page is never
            ' built on a callback post. The exact state values are checked before the "sso|"
            ' prefix.
            If Request.Form("state") = "AzureAuthCode" Then
                _Import2.AzureAuthCodeReturned(Me.Page, sProjectName)
                Exit Sub
            End If

            If Request.Form("state") = "testazure" Then
                _Import2.TestAzure_Step2(Request.Form("code"), Request.Form("state"), Me.Page)
                Exit Sub
            End If

            ' If(..., "") turns a missing state into an empty string before StartsWith is called.
            If If(Request.Form("state"), "").StartsWith("sso|") Then
                ' The state is "sso|<project>|<nonce>": its second field is the project name.
                Dim sStateProject As String = Request.Form("state").Split("|"c)(1)
                _SSO.SSO_HandleCallback(Me.Page, sStateProject, sRootPath)
                Exit Sub
            End If

            If Request.QueryString("sso") = "init" Then
                _SSO.SSO_InitLogin(Me.Page, sProjectName, sRootPath)
                Exit Sub
            End If

            DisplayProject(sRootPath, sProjectName)
        End If
    End Sub

    Sub DisplayProject(sRootPath As String, sProjectName As String)
        Dim strHTML As String = ""

        Dim cn As Object = Nothing
        Dim regulartheme As String
        Dim localappcn As SQLiteConnection

        ' With none of the three data markers present there is no project to open, so the form is
        ' hidden and nothing else loads.
        If System.IO.File.Exists(sRootPath & sProjectName & "\data\project.sdf") = False And System.IO.File.Exists(sRootPath & sProjectName & "\data\project.db") = False And System.IO.File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") = False Then
            Me.form1.Style("display") = "none"
            Exit Sub
        End If

        ' A missing Obbelia5.txt sends the user to the upgrade dialog before any database is
        ' opened.
        If System.IO.File.Exists(sRootPath & sProjectName & "\data\Obbelia5.txt") = False Then
            Me.spanProjectSetupScripts.InnerHtml = "<script>ShowUpgradeProjectDialog()</script>"
            Exit Sub
        End If

        Try
            _Misc.opendb(cn, sRootPath, sProjectName)
        Catch ex As Exception
            _Startup.ShowStartupError(sRootPath, sProjectName, Response, ex)
            Exit Sub
        End Try

        'This would be a newer project, being accessed from an Older obbelia. Probably can remove once everyone has moved to the newer version.
        If _Misc.TableExists("_ServiceRequests", cn) = False OrElse _Misc.TableExists("_Layers", cn) = False Then
            ' The connection is already open here, so it is closed before leaving. A failed close
            ' is ignored so the upgrade dialog still shows.
            Try
                cn.Close()
            Catch
            End Try
            Me.spanProjectSetupScripts.InnerHtml = "<script>ShowUpgradeProjectDialog()</script>"
            Exit Sub
        End If

        localappcn = _Misc.OpenAppDb(sRootPath)
        _Startup.GetAppVariables(sRootPath, Application, localappcn, Me.Page)
        localappcn.Close()

        _Misc.ReloadSession(sRootPath, sProjectName, Me.Page)

        If System.IO.File.Exists(sRootPath & "_engine\hosted.txt") Then _Hosted.GetProjectHostedAccount(sRootPath, sProjectName, Me.Page)

        'Check for expired key
        If Session("appedition") = "" Then
            ' An empty edition only adds the key prompt. The page still goes on loading.
            Me.spanKeyPrompt.InnerHtml = _Startup.GetKeyPrompt(sRootPath, Application)
        End If

        'Allow override project.js if it exists
        If System.IO.File.Exists(sRootPath & sProjectName & "\project.js") Then
            Me.Header.Controls.AddAt(Me.Header.Controls.Count, New LiteralControl("<script src=""project.js""></script>"))
        End If

        'theming...
        'Add checks to see if Theme CSS files are in the project folder or the engine folder
        'So a customer can add their own theme css file to their project folder and Obbelia will us the file in the project folder.
        'New Variable ThemeCSSFile used for all themes - Floors.aspx - standard. Any new theme css file should just apply to FLoors.aspx (or engine has the more generic file). Don't apply to default.aspx so don't repeat having to add all the same classes over and over.

        regulartheme = Session(sProjectName & "_Settings").theme
        If regulartheme = "" Then regulartheme = "standard"
        ' A theme file in the project folder wins over the engine copy. For example, theme "dark"
        ' uses dark.css in the project folder if it exists, otherwise ../_engine/Themes/dark.css.
        If System.IO.File.Exists(sRootPath & sProjectName & "\" & regulartheme & ".css") Then
            strHTML = "href=""" & regulartheme & ".css"""
        Else
            strHTML = "href=""../_engine/themes/" & regulartheme & ".css"""
        End If

        ' The id and the currenttheme attribute let page scripts find the active theme link.
        Me.Header.Controls.AddAt(Me.Header.Controls.Count, New LiteralControl("<link id=""ThemeCSSFile"" " & strHTML & " currenttheme=""" & regulartheme & """ rel=""stylesheet"" type=""text/css""/>"))

        form1.Attributes("projectname") = sProjectName

        ' Prefixing "" turns a missing token into an empty string before it is encoded.
        litCSRFToken.Text = "<meta name=""csrf-token"" content=""" & System.Web.HttpUtility.HtmlAttributeEncode("" & Session(sProjectName & "_CSRFToken")) & """ />"

        'if sso enabled, set flag on form1 so FF can handle login if user not logged in
        If LCase("" & Session(sProjectName & "_Settings").ssoenabled) = "true" Then
            form1.Attributes("data-ssoenabled") = "true"
            ' SSO-only mode applies unless fallback is exactly "true", ignoring case.
            If LCase("" & Session(sProjectName & "_Settings").ssofallbackenabled) <> "true" Then
                form1.Attributes("data-ssoonlymode") = "true"
            End If
        End If

        ' AddScripts reads from cn, so it must run before the close below.
        AddScripts(sRootPath, sProjectName, cn)

        cn.Close()
    End Sub

    Sub AddScripts(sRootPath As String, sProjectName As String, cn As Object)
        Dim strScript As String = ""

        'set variables for project. Some eventually to move from this to server side but for now we do in javascript
        strScript = strScript & "var ProjectLockMsg=""" & _Misc.GetLockMsg(sRootPath, sProjectName) & """;"
        ' LCase turns "True" or "False" into the JavaScript literals true and false.
        strScript = strScript & "var ShowBookingFilter=" & LCase(_Asset.GetBookingFilterFlag(sRootPath, sProjectName, cn)) & ";"
        'settings
        strScript = strScript & "var GoogleMapKey=""" & Session(sProjectName & "_Settings").mapkey & """;"
        strScript = strScript & "ShowSideMenu=""" & Session(sProjectName & "_Settings").showsidemenu & """;"
        strScript = strScript & "AutoRefresh=""" & Session(sProjectName & "_Settings").autorefresh & """;"
        strScript = strScript & "TeamsPresence=""" & LCase("" & Session(sProjectName & "_Settings").teamspresence) & """;"
        strScript = strScript & "RestrictBookings=""" & Session(sProjectName & "_Settings").restrictbookings & """;"

        'BookingRules
        Dim BR As BookingRules = Session(sProjectName & "_BookingRules")
        ' Without booking rules the variables are still set, as empty strings.
        If Not BR Is Nothing Then
            strScript = strScript & "BookingAllowedDays=""" & BR.Booking_Allowed_Days & """;"
            strScript = strScript & "BookingMaxAdvanceDays=""" & BR.Booking_Max_Advance_Days & """;"
            strScript = strScript & "BookingMaxActive=""" & BR.Booking_Max_Active & """;"
        Else
            strScript = strScript & "BookingAllowedDays="""";"
            strScript = strScript & "BookingMaxAdvanceDays="""";"
            strScript = strScript & "BookingMaxActive="""";"
        End If

        strScript = strScript & "ProjectDateFormat=""" & Session(sProjectName & "_Settings").dateformat & """;"
        strScript = strScript & "edition=""" & LCase("" & Page.Session("appedition")) & """;"

        strScript = strScript & "EmpLimitMsg=""" & _Employee.EmpLimitExceeded(cn, Page) & """;"

        strScript = strScript & "appliedlayers=""" & String.Join(",", _Misc.GetProjectLayers(sProjectName, cn, Page)) & """;"

        Dim sUsername As String = LCase("" & Session(sProjectName & "_username"))

        ' The login prompt appears only for restricted projects when the user is public or not yet
        ' named. Every other case goes straight to ProjectStartup.
        If LCase(Session(sProjectName & "_Settings").Restricted) = "true" AndAlso (sUsername = "public" OrElse sUsername = "") Then
            'only allow login if public login, or not yet logged in
            strScript = strScript & "ShowLogin();"
        Else
            'no login prompt needed
            strScript = strScript & "ProjectStartup();"
        End If

        Me.spanProjectSetupScripts.InnerHtml = "<script>" & strScript & "</script>"
    End Sub

End Class

Public Class default_project_redirect
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Server.Transfer runs the engine page on the server, so the browser URL stays the same.
        Server.Transfer("../_engine/default_project.aspx")
    End Sub

End Class
