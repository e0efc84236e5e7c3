Imports System.Net
Imports System.Web
Imports System.Web.Http

Namespace _engine.Controllers

    ''' <summary>
    ''' Desk endpoints follow the same pattern against "_Desks"; reads need only validation, while
    ''' post, put and delete also need "manage_desks".
    ''' </summary>
    Public Class DeskController
        Inherits System.Web.Http.ApiController

        ' GET project/api/desk
        Public Function GetValues(project As String) As System.Web.Http.IHttpActionResult
            ' An empty id marks a request for the whole desk list.
            Dim validation = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)
            Return Ok(_API.API_GetJSON("", "_Desks", project, HttpContext.Current.Request))
        End Function

        ' GET project/api/desk/5
        Public Function GetValue(project As String, id As String) As System.Web.Http.IHttpActionResult
            ' The route id is validated before the single desk is fetched.
            Dim validation = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)
            Return Ok(_API.API_GetJSON(id, "_Desks", project, HttpContext.Current.Request))
        End Function

        ' POST project/api/desk
        Public Function PostValue(Project As String, <FromBody()> value As String) As System.Web.Http.IHttpActionResult
            Dim validation = _API.ValidateAPI("", Project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)
            ' Adding a desk needs "manage_desks"; a failed permission check returns 403, and
            ' validation errors take precedence.
            If Not _API.CheckApiPermission(Project, "manage_desks", HttpContext.Current.Session) Then Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
            Return Ok(_API.API_AddRecord(Project, HttpContext.Current.Request, "_Desks"))
        End Function

        ' PUT project/api/desk/5
        Public Function PutValue(id As String, project As String, <FromBody()> value As String) As System.Web.Http.IHttpActionResult
            Dim validation = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)
            If Not _API.CheckApiPermission(project, "manage_desks", HttpContext.Current.Session) Then Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
            ' API_EditRecord takes the id, project and request, and the new values are read from
            ' the request.
            Return Ok(_API.API_EditRecord(id, project, HttpContext.Current.Request, "_Desks"))
        End Function

        ' DELETE project/api/desk/5
        Public Function DeleteValue(project As String, id As String) As System.Web.Http.IHttpActionResult
            Dim validation = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)
            If Not _API.CheckApiPermission(project, "manage_desks", HttpContext.Current.Session) Then Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
            ' Removal happens only after validation and the permission check both pass.
            Return Ok(_API.API_DeleteRecord(id, project, HttpContext.Current.Request, "_Desks"))
        End Function

    End Class

End Namespace
