Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Newtonsoft.Json

Namespace _engine.Controllers
''' <summary>
''' Serves Teams presence data through _Presence. GET returns the stored data or a diagnostic
''' report. POST either queues a background refresh or returns the same diagnostic report.
''' </summary>
Public Class PresenceController
    Inherits ApiController

    ' GET /api/presence?project=X - get all presence data
    ' GET /api/presence?project=X&diag=1 - diagnostic mode, shows per-user results
    Public Function GetValues(project As String, Optional diag As String = "") As IHttpActionResult
        Dim vValidateApiResult = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        Dim serverPath = HttpContext.Current.Server.MapPath("~/")

        ' Only the exact string "1" switches to diagnostics; values such as "true" fall through to
        ' the normal data.
        If diag = "1" Then
            Dim sDiag = _Presence.DiagnosePresence(project, serverPath)
            ' The JSON text is parsed into a token first, so Ok sends it as JSON rather than as
            ' one quoted string.
            Return Ok(JsonConvert.DeserializeObject(sDiag))
        End If

        Dim sJSON = _Presence.GetPresenceJSON(project, serverPath)
        Return Ok(JsonConvert.DeserializeObject(sJSON))
    End Function

    ' POST /api/presence/refresh?project=X - trigger a presence refresh in the background
    ' POST /api/presence/diag?project=X - diagnostic mode
    Public Function PostValues(id As String, project As String) As IHttpActionResult
        Dim vValidateApiResult = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        ' Resolved before queueing because HttpContext.Current is Nothing on a thread-pool thread,
        ' so the background work must capture the path now.
        Dim serverPath = HttpContext.Current.Server.MapPath("~/")

        ' If(id, "") keeps LCase from receiving Nothing when no action is given, and matching
        ' ignores case, so "Refresh" also works.
        If LCase(If(id, "")) = "refresh" Then
            ' The refresh is queued and not awaited, so this response neither waits for it nor
            ' reports its outcome.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(o) _Presence.FetchAndStorePresence(project, serverPath))
            Return Ok(JsonConvert.DeserializeObject("{""status"":""refresh started""}"))
        ElseIf LCase(If(id, "")) = "diag" Then
            Dim sDiag = _Presence.DiagnosePresence(project, serverPath)
            Return Ok(JsonConvert.DeserializeObject(sDiag))
        End If

        ' Any other action, including a missing one, gets 400.
        Return Content(HttpStatusCode.BadRequest, JsonConvert.DeserializeObject("{""error"":""invalid action""}"))
    End Function

End Class
End Namespace
