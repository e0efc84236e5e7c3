Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace Controllers
''' <summary>
''' Exposes create, read, update and delete on the _Employees table. Every action validates the
''' request through _API.ValidateAPI first. The three write actions (POST, PUT, DELETE) also check
''' the manage_employees permission before touching data, and the two reads skip that check.
''' </summary>
Public Class EmployeeController
    Inherits ApiController

    ' GET api/EMPLOYEE?project=XXXX
    Public Function GetValues(project As String) As IHttpActionResult

        ' The empty id marks this as the list form; GetValue passes the route id to the same two
        ' calls.
        Dim vValidateApiResult = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
        ' On failure the status code and message from validation are returned unchanged and no
        ' data is read.
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        ' With an empty id, API_GetJSON is asked for the whole table rather than one record; its
        ' result is sent back with status 200 exactly as returned.
        Dim dsData = _API.API_GetJSON("", "_Employees", project, HttpContext.Current.Request)
        Return Ok(dsData)
    End Function

    ' GET api/EMPLOYEE/5?project=XXXX
    Public Function GetValue(project As String, id As String) As IHttpActionResult

        Dim vValidateApiResult = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        Dim dsData = _API.API_GetJSON(id, "_Employees", project, HttpContext.Current.Request)
        Return Ok(dsData)

    End Function

    ' POST api/EMPLOYEE?project=X 
    Public Function PostValue(Project As String, <FromBody()> ByVal value As String) As IHttpActionResult

        Dim vValidateApiResult = _API.ValidateAPI("", Project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        ' Check write permission if API key has scoped permissions
        If Not _API.CheckApiPermission(Project, "manage_employees", HttpContext.Current.Session) Then
            ' Reached only after validation succeeded, so a bad key or unknown project still gets
            ' the validation status rather than 403.
            Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
        End If

        ' Only the project, the current request and the table name are handed over, and the result
        ' is returned with status 200 whatever it holds.
        Dim iResult = _API.API_AddRecord(Project, HttpContext.Current.Request, "_Employees")
        Return Ok(iResult)

    End Function

    ' PUT api/EMPLOYEE/5?project=X
    Public Function PutValue(id As String, project As String, <FromBody()> ByVal value As String) As IHttpActionResult

        Dim vValidateApiResult = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        ' Uses the same permission name as POST and DELETE, so one grant covers every write on
        ' employees.
        If Not _API.CheckApiPermission(project, "manage_employees", HttpContext.Current.Session) Then
            Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
        End If

        ' The route id picks the record, and whatever API_EditRecord returns is sent with status
        ' 200.
        Dim r = _API.API_EditRecord(id, project, HttpContext.Current.Request, "_Employees")
        Return Ok(r)

    End Function

    ' DELETE api/EMPLOYEE/5?project=X
    Public Function DeleteValue(project As String, id As String) As IHttpActionResult

        Dim vValidateApiResult = _API.ValidateAPI(id, project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        If Not _API.CheckApiPermission(project, "manage_employees", HttpContext.Current.Session) Then
            Return _API.API_ErrorResponse(Me, HttpStatusCode.Forbidden, "Insufficient permissions")
        End If

        ' The order is validation, then permission, then delete, so the record is removed only
        ' once both checks pass.
        Dim bResult = _API.API_DeleteRecord(id, project, HttpContext.Current.Request, "_Employees")
        Return Ok(bResult)

    End Function

End Class
End Namespace
