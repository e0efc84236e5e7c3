Imports System.Data.SQLite
Imports System.Web.UI

' Hosted edition handlers of the manage screen (dispatched from Page_Load in default.aspx.vb).
Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads the SMTP settings used for hosted mails (HostedSendEmail) from _ApplicationProperties:
    ''' HostedSMTPServer, HostedSMTPUsername, HostedSMTPPassword (Crypto.EncryptSecure) and HostedSMTPPort.
    ''' </summary>
    Sub LoadSmtpConfig(ByVal sRootPath As String)
        ' Each setting is reset to an empty string before the read, so a row missing from the
        ' table leaves "" and not a value left over from an earlier load.
        Application("HostedSMTPServer") = ""
        Application("HostedSMTPUsername") = ""
        Application("HostedSMTPPassword") = ""
        Application("HostedSMTPPort") = ""

        ' The query selects only rows whose name starts with HostedSMTP. Names are upper-cased
        ' before matching, so the stored casing does not matter, and other names with that prefix
        ' are skipped.
        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [name], [value] FROM [_ApplicationProperties] WHERE [name] LIKE 'HostedSMTP%'"
        Dim reader = cmd.ExecuteReader
        Do While reader.Read
            Select Case UCase("" & reader.Item("name"))
                Case "HOSTEDSMTPSERVER" : Application("HostedSMTPServer") = "" & reader.Item("value")
                Case "HOSTEDSMTPUSERNAME" : Application("HostedSMTPUsername") = "" & reader.Item("value")
                ' Only the password is stored encrypted. It is decrypted here, so Application
                ' holds the plain value that HostedForgotPassword later hands to SendEmail.
                Case "HOSTEDSMTPPASSWORD" : Application("HostedSMTPPassword") = _Misc.Crypto.DecryptSecure("" & reader.Item("value"))
                Case "HOSTEDSMTPPORT" : Application("HostedSMTPPort") = "" & reader.Item("value")
            End Select
        Loop
        ' The reader is closed before its command is disposed, and the command before the
        ' connection it runs on is closed.
        reader.Close()
        cmd.Dispose()
        cn.Close()
    End Sub

    Sub ShowSignInForm(ByVal sRootPath As String)

        ' The markup is a fixed string with no request or database values in it, so nothing needs
        ' encoding. Both buttons are submit buttons named action: when the page script defines
        ' HostedSignIn or HostedForgotPassword, onclick calls it and returns false, which cancels
        ' the post; otherwise the browser posts action=hostedsignin or
        ' action=hostedforgotpassword.
        Dim sb As New System.Text.StringBuilder
        sb.Append("<div id=""divHostedSignIn"" class=""HostedSignIn"">")
        sb.Append("<h3>Sign in to Obbelia.NET</h3>")
        sb.Append("<label for=""txtHostedSignInEmail"">Email</label>")
        sb.Append("<input type=""text"" id=""txtHostedSignInEmail"" name=""email"" class=""form-control"" autocomplete=""username"" />")
        sb.Append("<label for=""txtHostedSignInPassword"">Password</label>")
        sb.Append("<input type=""password"" id=""txtHostedSignInPassword"" name=""password"" class=""form-control"" autocomplete=""current-password"" />")
        sb.Append("<br/><button type=""submit"" id=""btnHostedSignIn"" name=""action"" value=""hostedsignin"" class=""btn btn-primary"" onclick=""if (typeof HostedSignIn === 'function') { HostedSignIn(); return false; }"">Sign In</button> ")
        sb.Append("<a href=""default.aspx?action=signup"">Create an account</a> | ")
        sb.Append("<button type=""submit"" id=""btnHostedForgotPassword"" name=""action"" value=""hostedforgotpassword"" class=""btn btn-link"" onclick=""if (typeof HostedForgotPassword === 'function') { HostedForgotPassword(); return false; }"">Forgot password?</button>")
        sb.Append("<div id=""divHostedSignInMessage""></div>")
        sb.Append("</div>")

        ' The form replaces the project list through ShowHostedForm, which also hides the manage
        ' links.
        ShowHostedForm(sb.ToString)

    End Sub

    ' A hosted form takes the place of the project list, with none of the manage links.
    Private Sub ShowHostedForm(sHTML As String)

        ' InnerHtml takes the markup as it is, so every caller must encode the values it places in
        ' it, as ResetHostedAccountPassword does with the email and token.
        divProjectList_Container.InnerHtml = sHTML
        divHostedButtons.Visible = False

        ' These links are hidden so that the sign-in and reset forms show none of the manage
        ' actions.
        lnkPasswordProtect.Visible = False
        lnkRemovePassword.Visible = False
        lnkGenerateBackupCodes.Visible = False
        lnkManageLogout.Visible = False
        lnkConfigureSSO.Visible = False

    End Sub

    ''' <summary>
    ''' Writes the whole account list as an HTML table that makes up the entire response, for a
    ''' client script to insert. Only the admin session is allowed to call it.
    ''' </summary>
    Sub ShowHostedAccounts(ByVal sRootPath As String)

        Dim sb As New System.Text.StringBuilder

        ' Only a session whose hostedaccountid is "admin", in any casing, may list accounts. Any
        ' other caller gets only the error text, because Response.End ends the request.
        If LCase("" & Session("hostedaccountid")) <> "admin" Then
            Response.Clear()
            Response.Write("Error: Not authorised.")
            Response.End()
            Exit Sub
        End If

        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        Dim cmd = cn.CreateCommand
        ' SELECT * is used because id, AccountName, full name, company, hosted edition and payment
        ' are all read by name below.
        cmd.CommandText = "SELECT * FROM [_Accounts] ORDER BY [AccountName]"
        Dim reader = cmd.ExecuteReader

        sb.Append("<table id=""tblHostedAccounts"" class=""row-border"" cellspacing=""0"" width=""100%"">")
        sb.Append("<thead><tr><th>Account</th><th>Name</th><th>Company</th><th>Edition</th><th>Status</th><th>Payment</th></tr></thead><tbody>")
        Do While reader.Read
            Dim sID As String = "" & reader.Item("id")
            ' The id goes inside a quoted JavaScript argument within a double-quoted attribute. It
            ' is therefore JavaScript-string-encoded first and attribute-encoded second, so
            ' neither a quote nor an apostrophe in an id can end the argument or the attribute.
            sb.Append("<tr onclick=""ShowHostedAccountDetail('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sID)) & "')"">")
            sb.Append("<td>" & HttpUtility.HtmlEncode("" & reader.Item("AccountName")) & "</td>")
            sb.Append("<td>" & HttpUtility.HtmlEncode("" & reader.Item("full name")) & "</td>")
            sb.Append("<td>" & HttpUtility.HtmlEncode("" & reader.Item("company")) & "</td>")
            sb.Append("<td>" & HttpUtility.HtmlEncode("" & reader.Item("hosted edition")) & "</td>")
            ' Status is not a column. It is computed per row by _Startup.GetHostedAccountStatus on
            ' the same connection, while this reader is still open on it.
            sb.Append("<td>" & HttpUtility.HtmlEncode(_Startup.GetHostedAccountStatus(sID, cn, "", "")) & "</td>")
            sb.Append("<td>" & HttpUtility.HtmlEncode("" & reader.Item("payment")) & "</td>")
            sb.Append("</tr>")
        Loop
        sb.Append("</tbody></table>")
        reader.Close()
        cmd.Dispose()
        cn.Close()

        ' Clear drops any page output buffered so far, so the reply holds the table alone.
        Response.Clear()
        Response.Write(sb.ToString)
        Response.End()

    End Sub

    ''' <summary>
    ''' The edition chosen in the account info (lstSelectHostedEdition) while the account is on
    ''' trial. Paid accounts keep the edition recorded by SubscriptionCreated.
    ''' </summary>
    Sub RecordHostedEdition(ByVal sRootPath As String)

        ' The edition is posted by the account-info selector, and the account comes from the
        ' session, not from the form.
        Dim sEdition As String = "" & Request.Form("edition")
        Dim sAccountID As String = "" & Session("hostedaccountid")
        Dim sReturn As String = ""

        If sAccountID = "" Then
            sReturn = "Error: Not signed in."
        ElseIf Array.IndexOf({"standard edition", "professional edition", "enterprise edition"}, LCase(sEdition)) < 0 Then
            sReturn = "Error: Unknown edition."
        Else
            Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
            Dim cmd = cn.CreateCommand
            ' The payment condition leaves paid accounts untouched. For them the update changes 0
            ' rows, so the session and the log are left alone, yet the reply is still the empty
            ' string.
            cmd.CommandText = "UPDATE [_Accounts] SET [hosted edition] = @edition WHERE [id] = @id AND ([payment] IS NULL OR [payment] = '')"
            cmd.Parameters.AddWithValue("@edition", sEdition)
            cmd.Parameters.AddWithValue("@id", sAccountID)
            If cmd.ExecuteNonQuery() > 0 Then
                ' The session edition follows the database only when a row really changed.
                Session("appedition") = sEdition
                _Hosted.AddEventToHostedLog(sRootPath, "Edition selected: " & sEdition, Page)
            End If
            cmd.Dispose()
            cn.Close()
        End If

        ' An empty reply means success or a paid account left unchanged. Any other reply is an
        ' error text.
        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>
    ''' Saves the account detail dialog (HostedAccountDetail.aspx). An account edits its own profile;
    ''' the administrator edits any account, its admin fields, or adds one (empty accountid).
    ''' </summary>
    Sub SaveHostedAccountDetails(ByVal sRootPath As String)

        ' The id and the name are trimmed. The password is not, so leading or trailing spaces stay
        ' part of it.
        Dim sAccountID As String = Trim("" & Request.Form("accountid"))
        Dim sAccountName As String = Trim("" & Request.Form("accountname"))
        Dim sPassword As String = "" & Request.Form("password")
        Dim bAdmin As Boolean = (LCase("" & Session("hostedaccountid")) = "admin")
        Dim bNewRecord As Boolean = (sAccountID = "")
        Dim sReturn As String = ""

        ' A non-admin may save only its own record and may never add one. For example, a session
        ' "A1" posting accountid "B2", or an empty accountid, is refused.
        If Not bAdmin AndAlso (bNewRecord OrElse sAccountID <> "" & Session("hostedaccountid")) Then
            Response.Clear()
            Response.Write("Error: Not authorised.")
            Response.End()
            Exit Sub
        End If

        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        ' ValidateHostedAccountInfo returns "" when the data is accepted, and only then is the
        ' password checked. An empty password keeps the current one, while "abc" is refused for
        ' being 3 characters long.
        sReturn = _Hosted.ValidateHostedAccountInfo(sAccountID, sAccountName, bNewRecord, cn)
        If sReturn = "" AndAlso sPassword <> "" AndAlso sPassword.Length < 4 Then sReturn = "Error: The password must be 4 characters or longer."

        If sReturn = "" Then
            ' One late-bound command variable is reused for each statement below, and each
            ' statement is disposed before the next is created.
            Dim cmd As Object
            If bNewRecord Then
                ' A new record gets a fresh id, Enterprise Edition and a trial start of now. The
                ' update that follows fills the profile fields, so new and existing records share
                ' the same path from there on.
                sAccountID = _Misc.GetUniqueID
                cmd = cn.CreateCommand
                cmd.CommandText = "INSERT INTO [_Accounts] ([id],[AccountName],[hosted edition],[hosted trial start]) VALUES (@id, @accountname, @edition, @hostedstart)"
                cmd.Parameters.AddWithValue("@id", sAccountID)
                cmd.Parameters.AddWithValue("@accountname", sAccountName)
                cmd.Parameters.AddWithValue("@edition", "Enterprise Edition")
                cmd.Parameters.AddWithValue("@hostedstart", Now)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If

            cmd = cn.CreateCommand
            cmd.CommandText = "UPDATE [_Accounts] SET [AccountName] = @accountname, [full name] = @fullname, [company] = @company WHERE [id] = @id"
            cmd.Parameters.AddWithValue("@accountname", sAccountName)
            cmd.Parameters.AddWithValue("@fullname", "" & Request.Form("fullname"))
            cmd.Parameters.AddWithValue("@company", "" & Request.Form("company"))
            cmd.Parameters.AddWithValue("@id", sAccountID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            If sPassword <> "" Then
                cmd = cn.CreateCommand
                cmd.CommandText = "UPDATE [_Accounts] SET [password] = @password WHERE [id] = @id"
                ' A password is written only when one was posted, and it is stored as the
                ' HashPassword result, never as plain text.
                cmd.Parameters.AddWithValue("@password", _Misc.Crypto.HashPassword(sPassword))
                cmd.Parameters.AddWithValue("@id", sAccountID)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If

            ' The admin fields are written only for the admin. For an account the admin has just
            ' added, this overwrites the inserted edition and trial start with the posted values.
            If bAdmin Then
                Dim sTrialStart As String = "" & Request.Form("trialstart")
                cmd = cn.CreateCommand
                cmd.CommandText = "UPDATE [_Accounts] SET [payment] = @payment, [code] = @code, [hosted edition] = @edition, [hosted trial start] = @hostedstart WHERE [id] = @id"
                cmd.Parameters.AddWithValue("@payment", "" & Request.Form("payment"))
                cmd.Parameters.AddWithValue("@code", "" & Request.Form("code"))
                cmd.Parameters.AddWithValue("@edition", "" & Request.Form("edition"))
                ' A blank or unparseable trialstart stores DBNull, which clears the date. IsDate
                ' and CDate parse the text using the current culture.
                cmd.Parameters.AddWithValue("@hostedstart", If(IsDate(sTrialStart), CObj(CDate(sTrialStart)), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", sAccountID)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If

            ' An account renaming itself keeps its sign-in cookie in step with the new name.
            If sAccountID = "" & Session("hostedaccountid") Then
                ' When the admin saves another account the ids differ, so the admin's own cookie
                ' is left unchanged.
                _Misc.SetSecureCookie(Response, "obbelia_hostedaccountname", sAccountName, 60)
            End If

            _Hosted.AddEventToHostedLog(sRootPath, "Account saved: " & sAccountName & "(" & sAccountID & ")", Page)
        End If
        ' The connection is closed on both the success path and the error path. An empty reply
        ' means the save succeeded.
        cn.Close()

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    Sub DeleteHostedAccount(ByVal sRootPath As String)

        Dim sAccountID As String = Trim("" & Request.Form("accountid"))
        Dim sReturn As String = ""

        ' Only the admin session may delete accounts, and the admin record itself (empty id or
        ' "admin", in any casing) is always refused.
        If LCase("" & Session("hostedaccountid")) <> "admin" Then
            sReturn = "Error: Not authorised."
        ElseIf sAccountID = "" OrElse LCase(sAccountID) = "admin" Then
            ' never delete the admin account
            sReturn = "Error: This account cannot be deleted."
        Else
            Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
            Dim cmd = cn.CreateCommand
            ' An id that matches no row deletes nothing, but the deletion is still logged and the
            ' reply is still empty.
            cmd.CommandText = "DELETE FROM [_Accounts] WHERE [id] = @accountid"
            cmd.Parameters.AddWithValue("@accountid", sAccountID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cn.Close()
            _Hosted.AddEventToHostedLog(sRootPath, "Deleted account: " & sAccountID, Page)
        End If

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>
    ''' Mails a link (action resetp) carrying the account name and a freshly issued hosted token.
    ''' The token changes again at the next sign-in or password save, which ends the link.
    ''' </summary>
    Sub HostedForgotPassword(ByVal sRootPath As String)

        ' The posted email is matched against AccountName, so the account name is expected to be
        ' the email address.
        Dim sEmail As String = Trim("" & Request.Form("email"))
        Dim sReturn As String = ""
        Dim sAccountID As String = ""
        Dim sFullName As String = ""

        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        ' With an empty email no lookup runs, sAccountID stays "", and the reply is empty.
        If sEmail <> "" Then
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [id], [full name] FROM [_Accounts] WHERE [AccountName] = @accountname"
            cmd.Parameters.AddWithValue("@accountname", sEmail)
            Dim reader = cmd.ExecuteReader
            ' Only the first matching row is read.
            If reader.Read Then
                sAccountID = "" & reader.Item("id")
                sFullName = "" & reader.Item("full name")
            End If
            reader.Close()
            cmd.Dispose()
        End If

        ' For an unknown name nothing is mailed and the reply is empty.
        If sAccountID <> "" Then
            ' The token is issued on this same connection, and the link carries it.
            ' ValidateHostedToken later checks it together with the account name.
            Dim sToken As String = _Hosted.IssueHostedToken(sAccountID, cn)
            ' GetLeftPart(UriPartial.Path) keeps the scheme, host and path but drops the current
            ' query string. The link therefore returns to this page carrying only action, e and t,
            ' and both values are URL-encoded.
            Dim sLink As String = Request.Url.GetLeftPart(UriPartial.Path) & "?action=resetp&e=" & HttpUtility.UrlEncode(sEmail) & "&t=" & HttpUtility.UrlEncode(sToken)
            ' The name and email are HTML-encoded in the body, and the link is attribute-encoded
            ' in href and HTML-encoded as visible text.
            Dim sBody As String = "<p>Hello " & HttpUtility.HtmlEncode(sFullName) & ",</p>" &
                "<p>Follow this link to choose a new password for " & HttpUtility.HtmlEncode(sEmail) & ":</p>" &
                "<p><a href=""" & HttpUtility.HtmlAttributeEncode(sLink) & """>" & HttpUtility.HtmlEncode(sLink) & "</a></p>"
            ' The SMTP values come from Application, so LoadSmtpConfig must have run before this
            ' point or they are empty. Whatever SendEmail returns becomes the reply.
            sReturn = _Misc.SendEmail(sEmail, "sales@mapvendor.example", "Obbelia.net Password Reset", sBody,
                                      Application("HostedSMTPServer"), Application("HostedSMTPUsername"), Application("HostedSMTPPassword"), "false", Application("HostedSMTPPort"))
            _Hosted.AddEventToHostedLog(sRootPath, "Password reset requested: " & sEmail, Page)
        End If
        cn.Close()

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>The page the reset link opens: a new-password form when the link is still valid.</summary>
    Sub ResetHostedAccountPassword(ByVal sRootPath As String)

        ' The email and the token come from the query string of the mailed link.
        Dim sEmail As String = "" & Request.QueryString("e")
        Dim sToken As String = "" & Request.QueryString("t")

        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        ' ValidateHostedToken yields the account id, or "" when the pair is not valid. The
        ' connection is closed before the markup is built.
        Dim sAccountID As String = _Hosted.ValidateHostedToken(sEmail, sToken, cn)
        cn.Close()

        Dim sb As New System.Text.StringBuilder
        sb.Append("<div id=""divHostedResetPassword"" class=""HostedSignIn"">")
        If sAccountID = "" Then
            sb.Append("<h3>This password reset link is not valid or has expired.</h3>")
            sb.Append("<a href=""default.aspx"">Back to sign in</a>")
        Else
            sb.Append("<h3>Choose a new password for " & HttpUtility.HtmlEncode(sEmail) & "</h3>")
            ' The email and token travel on in hidden fields so that SaveForgotPassword can
            ' validate them again. Both are attribute-encoded because they come from the query
            ' string.
            sb.Append("<input type=""hidden"" id=""txtResetEmail"" name=""email"" value=""" & HttpUtility.HtmlAttributeEncode(sEmail) & """ />")
            sb.Append("<input type=""hidden"" id=""txtResetToken"" name=""token"" value=""" & HttpUtility.HtmlAttributeEncode(sToken) & """ />")
            sb.Append("<label for=""txtResetPassword"">New password</label>")
            sb.Append("<input type=""password"" id=""txtResetPassword"" name=""password"" class=""form-control"" autocomplete=""new-password"" />")
            ' This uses the same onclick pattern as the sign-in form: SaveForgotPassword is called
            ' when it is defined, and the form is posted otherwise.
            sb.Append("<br/><button type=""submit"" id=""btnSaveForgotPassword"" name=""action"" value=""saveforgotpassword"" class=""btn btn-primary"" onclick=""if (typeof SaveForgotPassword === 'function') { SaveForgotPassword(); return false; }"">Save Password</button>")
            sb.Append("<div id=""divHostedResetMessage""></div>")
        End If
        sb.Append("</div>")

        ShowHostedForm(sb.ToString)

    End Sub

    Sub SaveForgotPassword(ByVal sRootPath As String)

        Dim sEmail As String = "" & Request.Form("email")
        Dim sToken As String = "" & Request.Form("token")
        Dim sPassword As String = "" & Request.Form("password")
        Dim sReturn As String = ""

        Dim cn As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        ' The token is validated again on save, because the posted values need not match what the
        ' form showed.
        Dim sAccountID As String = _Hosted.ValidateHostedToken(sEmail, sToken, cn)

        If sAccountID = "" Then
            sReturn = "Error: This password reset link is not valid or has expired."
        ElseIf sPassword.Length < 4 Then
            sReturn = "Error: The password must be 4 characters or longer."
        ElseIf InStr(sPassword, Chr(34)) > 0 Then
            sReturn = "Error: The password cannot contain double quotes."
        Else
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "UPDATE [_Accounts] SET [password] = @password WHERE [id] = @id"
            ' The new password is stored as the HashPassword result, as in
            ' SaveHostedAccountDetails.
            cmd.Parameters.AddWithValue("@password", _Misc.Crypto.HashPassword(sPassword))
            cmd.Parameters.AddWithValue("@id", sAccountID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            ' a new token ends the reset link (and signs out other devices)
            _Hosted.IssueHostedToken(sAccountID, cn)
            ' The reset is logged only after both the password and the token have changed.
            _Hosted.AddEventToHostedLog(sRootPath, "Password reset: " & sEmail, Page)
        End If
        cn.Close()

        Response.Clear()
        Response.Write(sReturn)
        Response.End()

    End Sub

    ''' <summary>The project-list filters of the hosted administrator (chkshowactive ... chkshowsizes).</summary>
    Sub ApplyHostedFilters()

        ' Each filter is stored lower-cased in the session. A box that was not posted stores "".
        Session("hosted_showactive") = LCase("" & Request.Form("showactive"))
        Session("hosted_showtrials") = LCase("" & Request.Form("showtrials"))
        Session("hosted_showexpired") = LCase("" & Request.Form("showexpired"))
        Session("hosted_showsizes") = LCase("" & Request.Form("showsizes"))

        ' The empty reply only tells the client script that the filters are stored.
        Response.Clear()
        Response.Write("")
        Response.End()

    End Sub

End Class
