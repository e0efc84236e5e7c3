Option Strict On
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Http

''' <summary>
''' Registers Web API at startup and makes sure requests whose path contains /api/ get session
''' state. It does this through SetSessionStateBehavior where the runtime honours it, and through a
''' session-marked wrapper handler where it does not.
''' </summary>
Public Class Global_asax
    Inherits HttpApplication

    ''' <summary>
    ''' Routes are registered before the sync schedulers start, and both run once per application
    ''' start.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)

        ' Initialize sync schedulers
        SyncScheduler.InitializeAllProjects(HttpContext.Current.Server.MapPath("~/"))

    End Sub

    ' AJAX/API fix - during API calls handle sessions
    Protected Sub Application_PostAuthorizeRequest()

        If IsWebApiRequest() Then
            ' Required gives the request a read-write session, which the controllers pass to
            ' _API.ValidateAPI.
            HttpContext.Current.SetSessionStateBehavior(SessionStateBehavior.Required)
        End If

    End Sub

    ' Mono never reads SetSessionStateBehavior: it gives a session only to a handler marked
    ' IRequiresSessionState, so there the Web API handler is wrapped in one.
    Protected Sub Application_PostMapRequestHandler()

        Dim handler As IHttpAsyncHandler = TryCast(HttpContext.Current.Handler, IHttpAsyncHandler)
        ' Only async handlers are wrapped, and a handler already marked IRequiresSessionState is
        ' left alone, so no request is wrapped twice.
        If IsWebApiRequest() AndAlso handler IsNot Nothing AndAlso Not TypeOf handler Is IRequiresSessionState Then
            HttpContext.Current.Handler = New SessionApiHandler(handler)
        End If

    End Sub

    ''' <summary>
    ''' Forwards every call to the wrapped handler unchanged and adds only the IRequiresSessionState
    ''' marker.
    ''' </summary>
    Private Class SessionApiHandler
        Implements IHttpAsyncHandler, IRequiresSessionState

        Private ReadOnly Inner As IHttpAsyncHandler

        Public Sub New(inner As IHttpAsyncHandler)
            Me.Inner = inner
        End Sub

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                ' A new wrapper is created for each request, so it is never offered for reuse.
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Inner.ProcessRequest(context)
        End Sub

        Public Function BeginProcessRequest(context As HttpContext, cb As AsyncCallback, extraData As Object) As IAsyncResult Implements IHttpAsyncHandler.BeginProcessRequest
            Return Inner.BeginProcessRequest(context, cb, extraData)
        End Function

        Public Sub EndProcessRequest(result As IAsyncResult) Implements IHttpAsyncHandler.EndProcessRequest
            Inner.EndProcessRequest(result)
        End Sub

    End Class

    Private Function IsWebApiRequest() As Boolean

        ' A case-sensitive substring test on the app-relative path: "~/hq/api/Employee" matches
        ' while "~/hq/API/Employee" does not, and a path with /api/ anywhere in it counts.
        Return HttpContext.Current.Request.AppRelativeCurrentExecutionFilePath.IndexOf("/api/") > -1

    End Function

End Class
