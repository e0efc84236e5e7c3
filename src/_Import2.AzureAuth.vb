' Stores test Azure sign-in settings in a project's _properties table and handles the form that
' Azure posts back after sign-in. SaveAzureSettings_Test deletes all eight *_test rows and then
' inserts each one again. AzureAuthCodeReturned reads the posted error or code. A code goes to
' GetAzureToken, which reads the stored Azure settings and cloud, closes the connection, and
' exchanges the code for an access token. A good token is put in session under "AzureToken", and a
' failure comes back as text beginning "Error: ".
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Array
Imports System.Web.UI
Imports System.Security.Cryptography.X509Certificates
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net.Mail
Imports System.Web
Imports System.Data.SqlTypes
Imports System.Security
Imports System.Web.UI.HtmlControls

Partial Module _Import2

    Public Sub SaveAzureSettings_Test(sProjectName As String, sAzClientID As String, sAzClientSecret As String, sAzTenant As String, sAzUsername As String, sAzFilter As String, sAzGroup As String, sAznested As String, page As UI.Page, Optional sAzCloud As String = "")

        Dim conn As Object, sdr As Object
        Dim cmd As Object, sSQL As String

        _Misc.opendb(conn, _Misc.GetRoot_FromProject(page.Request), sProjectName)

        Try
        ' Deleting every _test property first means the inserts below leave one row per property,
        ' so saving twice does not add duplicates.
        sSQL = "Delete from [_properties] " & _
            "where [property]='AzureClientID_test' or [property]='AzureClientSecret_test' or [property]='AzureTenant_test' " & _
            "or [property]='AzureUsername_test' or [property]='AzureFilter_test' or [property]='AzureGroup_test' " & _
            "or [property]='AzureNested_test' or [property]='AzureCloud_test'"

        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery

        'client id
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureClientID_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        ' The value goes in as a parameter, so the text is stored exactly as given and is never
        ' spliced into the SQL.
        cmd.Parameters.AddWithValue("@value", sAzClientID)
        cmd.ExecuteNonQuery()

        'client secret
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureClientSecret_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAzClientSecret)
        cmd.ExecuteNonQuery()

        'tenant
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureTenant_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAzTenant)
        cmd.ExecuteNonQuery()

        'user name
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureUsername_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAzUsername)
        cmd.ExecuteNonQuery()

        'user filter
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureFilter_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAzFilter)
        cmd.ExecuteNonQuery()

        'users' group
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureGroup_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAzGroup)
        cmd.ExecuteNonQuery()

        'if group is nested
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureNested_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sAznested)
        cmd.ExecuteNonQuery()

        'cloud
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'AzureCloud_test', @value"
        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        ' Nothing becomes "", then the value is trimmed and lowercased, so " AzureCloud " is
        ' stored as "azurecloud".
        cmd.Parameters.AddWithValue("@value", LCase(Trim(If(sAzCloud, ""))))
        cmd.ExecuteNonQuery()

        Finally
            ' The Finally block closes the connection even when one of the statements throws.
            If cmd IsNot Nothing Then cmd.Dispose()
            conn.close()
        End Try
    End Sub

    Public Sub AzureAuthCodeReturned(page As UI.Page, sProjectName As String)

        Dim sError As String

        sError = ""

        ' Clearing the buffered output leaves only the message or script written below in the
        ' response.
        page.Response.Clear()

        ' A posted error wins over a code. If neither is posted, the response is sent empty.
        If page.Request.Form("error") <> "" Then

            page.Response.Write("Azure error:<br/><br/>" & HttpUtility.HtmlEncode(page.Request.Form("error")) & " - " & HttpUtility.HtmlEncode(page.Request.Form("error_description")))

        ElseIf page.Request.Form("code") <> "" Then

            sError = GetAzureToken(page.Request.Form("code"), sProjectName, page)

            ' GetAzureToken returns either a token or text prefixed "Error: ". The first six
            ' characters are lowercased, so the test does not depend on case.
            If LCase(Left(sError, 6)) = "error:" Then
                page.Response.Write(HttpUtility.HtmlEncode(sError))
            Else
                ' Keeping the token in session makes it available to later requests from the same
                ' user.
                page.Session("AzureToken") = sError
                ' The script reopens the current location in the same window and then closes it,
                ' which shuts the sign-in window.
                page.Response.Write("<script>open(location, '_self').close();</script>")
            End If

        End If

        ' Response.End stops the page here, so nothing more is added to the output.
        page.Response.End()

    End Sub

    Public Function GetAzureToken(sAuthCode As String, sProjectName As String, page As UI.Page) As String

        Dim conn As Object

        Dim sClientID As String = ""
        Dim sClientSecret As String = ""
        Dim sTenant As String = ""
        Dim sUsername As String = ""
        Dim sPassword As String = ""
        Dim sGroup As String = ""
        Dim sNested As String = ""

        Dim sError As String

        sError = ""

        Dim sLoginHint As String

        'open db
        _Misc.opendb(conn, _Misc.GetRoot_FromProject(page.Request), sProjectName)

        ' Both this call and GetAzureCloud take the open connection, so they must run before it is
        ' closed.
        _Azure.GetAzureSettings(sClientID, sClientSecret, sTenant, sUsername, sPassword, sGroup, sNested, conn)

        Dim sAzureCloud As String = _Azure.GetAzureCloud(conn)

        conn.Close()

        ' The hint is the redirect URI with a trailing default.aspx removed in any case, so
        ' ".../app/Default.aspx" becomes ".../app/".
        sLoginHint = Regex.Replace(_SSO.SSO_GetRedirectURI(HttpContext.Current.Request), "default\.aspx$", "", RegexOptions.IgnoreCase)

        Try
            ' The code is exchanged with the user.read.all scope, and only the AccessToken of the
            ' result is kept.
            sError = _Azure.AzureAcquireToken(sClientID, sClientSecret, sTenant, sLoginHint, sAuthCode, New String() {"user.read.all"}, sAzureCloud).AccessToken

        Catch ex As Exception
            ' The exception chain is flattened into one line, for example "A — B — C", and then
            ' prefixed with "Error: " so that AzureAuthCodeReturned can tell it apart from a
            ' token.
            sError = ex.Message
            Do Until ex.InnerException Is Nothing
                ex = ex.InnerException
                sError = sError & " — " & ex.Message
            Loop
            sError = "Error: " & sError
        End Try

        Return sError

    End Function
End Module
