Public Class TestAzureAuth
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Opened with ?projectname=, it starts the test of the saved *_test Entra ID settings; the
        ' answer comes back to the project page with state=testazure.
        If Request.QueryString("projectname") <> "" Then _Import2.TestAzure_Step1(Me)
    End Sub

End Class
