Imports System.Net
Imports System.Web
Imports System.Web.Http
Imports Newtonsoft.Json

Namespace _engine.Controllers

    ''' <summary>
    ''' Bulk import endpoint; the route id names the target set.
    ''' </summary>
    Public Class ImportController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Validation uses an empty id; then the lower-cased id selects the table, key column and
        ''' label passed to API_Import, so "Assets" and "ASSETS" both match.
        ''' </summary>
        Public Function PostValues(id As String, project As String) As System.Web.Http.IHttpActionResult
            Dim validation = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
            If Not validation.IsValid Then Return _API.API_ErrorResponse(Me, validation.StatusCode, validation.ErrorMessage)

            Select Case LCase(id)
                Case "assets"
                    Return Ok(_Import2.API_Import(project, "_Assets", "asset_id", "Assets", HttpContext.Current.Request))

                Case "desks"
                    Return Ok(_Import2.API_Import(project, "_Desks", "desk_id", "Desks", HttpContext.Current.Request))

                Case "employees"
                    ' Employees are keyed on "id", unlike assets and desks, which use their own id
                    ' columns.
                    Return Ok(_Import2.API_Import(project, "_Employees", "id", "Employees", HttpContext.Current.Request))

                Case Else
                    ' Any other id gets a 400 whose body is a JSON array holding one error object
                    ' that lists the accepted types.
                    Return Content(HttpStatusCode.BadRequest, JsonConvert.DeserializeObject("[{""error"":""Invalid import type. Use: employees, assets, or desks""}]"))

            End Select
        End Function

    End Class

End Namespace
