Option Strict On
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Http

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)

        ' Initialize sync schedulers
        SyncScheduler.InitializeAllProjects(HttpContext.Current.Server.MapPath("~/"))

    End Sub

    ' AJAX/API fix - during API calls handle sessions
    Protected Sub Application_PostAuthorizeRequest()

        If IsWebApiRequest() Then
            HttpContext.Current.SetSessionStateBehavior(SessionStateBehavior.Required)
        End If

    End Sub

    Private Function IsWebApiRequest() As Boolean

        Return HttpContext.Current.Request.AppRelativeCurrentExecutionFilePath.IndexOf("/api/") > -1

    End Function

End Class
