''' <summary>
''' Handles the return from a subscription payment and records the purchase on the hosted account.
''' On load it reads the account id, amount and transaction id from the query string and the item
''' name from the posted form, and maps the item name to an edition. If an account id is present it
''' calls ActivateSubscription. That method opens the application database and looks up the account.
''' It stores the transaction id, payment and edition only when the account exists, and logs the
''' outcome through AddEventToHostedLog either way.
''' </summary>
Public Class SubscriptionCreated
    Inherits System.Web.UI.Page
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents spanMsg As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sEdition, sAccountID, sPayment, sSubID, sItem As String

        sAccountID = Request.QueryString("cm")
        sPayment = Request.QueryString("amt")
        sSubID = Request.QueryString("tx")
        sItem = Request.Form("item_name")
        ' InStr with CompareMethod.Text ignores case, and "enterprise" is tested first, so an item
        ' that names both editions counts as Enterprise. For example, "Professional Monthly" gives
        ' Professional Edition, while a missing or unmatched item falls through to Standard
        ' Edition.
        If InStr(sItem, "enterprise", CompareMethod.Text) > 0 Then
            sEdition = "Enterprise Edition"
        ElseIf InStr(sItem, "professional", CompareMethod.Text) > 0 Then
            sEdition = "Professional Edition"
        Else
            sEdition = "Standard Edition"
        End If
        ' Without the "cm" value there is no account to update, so nothing is written and the
        ' message is left unchanged.
        If sAccountID <> "" Then
            ActivateSubscription(sEdition, sAccountID, sPayment, sSubID)
            Me.spanMsg.InnerHtml = "Subscription successfully activated"
        End If
    End Sub

    Sub ActivateSubscription(sEdition As String, sAccountID As String, sPayment As String, sSubID As String)
        Dim sSQL As String = Nothing
        Dim db As System.Data.SQLite.SQLiteConnection = Nothing
        Dim SqlCmd, reader As Object
        Dim sSiteURL, sAccountName As String

        sAccountName = ""
        'Update account record with active code and payment.
        sSiteURL = GetRoot_FromEngine(Request)
        db = OpenAppDb(sSiteURL)
        sSQL = "Select * from [_Accounts] where [id] = @accountid"
        SqlCmd = db.CreateCommand
        SqlCmd.CommandText = sSQL
        SqlCmd.Parameters.AddWithValue("@accountid", sAccountID)
        reader = SqlCmd.ExecuteReader
        ' Only the first matching row is read; prefixing "" turns a null AccountName into an empty
        ' string, which then counts as not found below.
        If reader.Read = True Then
            sAccountName = "" & reader("AccountName")
        End If
        reader.Close()
        SqlCmd.Dispose()

        If sAccountName <> "" Then

            sSQL = "UPDATE [_Accounts] SET "
            sSQL = sSQL & "[code] = @paypalcode, "
            sSQL = sSQL & "[payment] = @payment, "
            sSQL = sSQL & "[hosted edition] = @edition "
            sSQL = sSQL & " WHERE [id] = @accountid"
            SqlCmd = db.CreateCommand
            SqlCmd.CommandText = sSQL
            ' The parameters are bound by name, so the order of these AddWithValue calls does not
            ' need to match their order in the SQL.
            SqlCmd.Parameters.AddWithValue("@accountid", sAccountID)
            SqlCmd.Parameters.AddWithValue("@paypalcode", sSubID)
            SqlCmd.Parameters.AddWithValue("@payment", sPayment)
            SqlCmd.Parameters.AddWithValue("@edition", sEdition)
            SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()

            AddEventToHostedLog(sSiteURL, "Subscription Created: " & sEdition, Me.Page)
        Else
            AddEventToHostedLog(sSiteURL, "Subscription Failed, account not found: " & sAccountID, Me.Page)
        End If
        ' The connection is closed after both branches, so it is released whether or not the
        ' account was found.
        db.Close()
    End Sub
End Class
