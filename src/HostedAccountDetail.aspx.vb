Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SQLite
Imports HtmlAgilityPack

Public Class HostedAccountDetail1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only a form field action equal, ignoring case, to "gethostedaccountdetails" fills the page;
    ''' any other request gets an empty response, and Response.End stops further page processing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If LCase(Request.Form("action")) = "gethostedaccountdetails" Then
            GetHostedAccountDetails()
        Else
            Response.Clear()
            Response.Write("")
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Loads the account whose id comes from form field parm1, copies its columns into the page
    ''' controls, and hides the admin-only sections unless the session's account id is "admin".
    ''' </summary>
    Sub GetHostedAccountDetails()
        Dim sql As String
        Dim r As Object
        Dim cmd As Object
        Dim connAppDb As SQLiteConnection = Nothing
        Dim strUserId As String = ""
        Dim strPassword As String
        Dim strHostedAccountID As String = ""
        Dim root As String

        root = _Misc.GetRoot_FromEngine(Request)

        strUserId = Request.Form("parm1")

        ' The requested id is exposed on the HostedAccountDetail element as its accountid
        ' attribute.
        HostedAccountDetail.Attributes("accountid") = strUserId

        ' The account id that the manage page validated from the account's token cookie.
        strHostedAccountID = "" & Session("hostedaccountid")

        ' The check ignores case, so "Admin" also passes; a missing session value becomes ""
        ' through the concatenation above, which hides both sections.
        If LCase(strHostedAccountID) <> "admin" Then
            divHostedProfileAdminFields.Visible = False
            divDeleteHostedAccountLink.Visible = False
        End If

        connAppDb = _Misc.OpenAppDb(root)

        ' The id is bound as a parameter rather than pasted into the SQL text.
        sql = "Select * from [_Accounts] where [id] = @accountid"
        cmd = connAppDb.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@accountid", strUserId)
        r = cmd.ExecuteReader

        ' If no row matches, the controls keep their markup defaults, and the reader, command and
        ' connection are still closed below.
        If r.Read = True Then
            ' Concatenating with "" turns a DBNull column into an empty string, so an empty
            ' password skips decryption.
            strPassword = "" & r.Item("password")
            If strPassword <> "" Then
                ' this string is stored as encrypted...but must be decrypted before display
                strPassword = _Misc.Crypto.DecryptSecure(strPassword)
            End If

            txtHostedAccountName.Value = "" & r.Item("accountname")

            txtHostedFullName.Value = "" & r.Item("full name")
            txtHostedCompany.Value = "" & r.Item("company")
            txtHostedPassword.Value = strPassword

            ' this hides the password instead of displaying it
            txtHostedPassword.Attributes("type") = "password"

            txtHostedPaypalCode.Value = "" & r.Item("code")
            txtHostedPayment.Value = "" & r.Item("payment")
            lstHostedEdition.Value = "" & r.Item("hosted edition")
            txtHostedTrialStart.Value = "" & r.Item("hosted trial start")
            ' This call receives the open connection, so it must run before the connection is
            ' closed at the end.
            divHostedAccountStatus.InnerHtml = _Startup.GetHostedAccountStatus(strUserId, connAppDb, "", "")

        End If

        ' never delete the admin account
        If LCase(strUserId) = "admin" Then
            ' Setting display to none still renders the link in the markup, unlike Visible = False
            ' above, which leaves it out.
            divDeleteHostedAccountLink.Style("display") = "none"
        End If

        r.Close()
        cmd.Dispose()
        connAppDb.Close()

    End Sub



End Class
