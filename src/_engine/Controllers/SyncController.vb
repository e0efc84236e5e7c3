Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Newtonsoft.Json

Namespace _engine.Controllers
''' <summary>
''' Starts syncs into the record tables. The value "run" queues SyncScheduler.RunSync on the thread
''' pool and returns at once. A record type calls _Import2.API_Sync during the request, optionally
''' as a preview.
''' </summary>
Public Class SyncController
    Inherits ApiController

    ' POST /api/sync/run - trigger a background sync
    ' POST /api/sync/{type} - trigger sync for a specific type: employees, assets, desks
    ' POST /api/sync/{type}?preview=true - preview sync (returns what would be imported without saving)
    Public Function PostValues(id As String, project As String) As IHttpActionResult

        Dim vValidateApiResult = _API.ValidateAPI("", project, HttpContext.Current.Request, HttpContext.Current.Session)
        If vValidateApiResult.IsValid = False Then Return _API.API_ErrorResponse(Me, vValidateApiResult.StatusCode, vValidateApiResult.ErrorMessage)

        ' "run" is checked before the preview flag is read, so ?preview=true has no effect on it.
        If LCase(id) = "run" Then
            Return RunScheduledSync(project)
        End If

        ' Only "true", in any letter case, enables preview; "1" or a missing value means a real
        ' sync.
        Dim bPreview As Boolean = (LCase(If(HttpContext.Current.Request.QueryString("preview"), "")) = "true")

        Select Case LCase(id)
            Case "assets"
                ' Each case passes the table, its key column and a display label, and the key
                ' column differs per table (asset_id, desk_id, id).
                Return Ok(_Import2.API_Sync(project, "_Assets", "asset_id", "Assets", HttpContext.Current.Request, bPreview))
            Case "desks"
                Return Ok(_Import2.API_Sync(project, "_Desks", "desk_id", "Desks", HttpContext.Current.Request, bPreview))
            Case "employees"
                Return Ok(_Import2.API_Sync(project, "_Employees", "id", "Employees", HttpContext.Current.Request, bPreview))
            Case Else
                ' Unknown types get 400, with the error wrapped in an array.
                Return Content(HttpStatusCode.BadRequest, JsonConvert.DeserializeObject("[{""error"":""Invalid sync type. Use: employees, assets, desks, or run""}]"))
        End Select

    End Function

    Private Function RunScheduledSync(sProjectName As String) As IHttpActionResult
        Try
            ' Captured before queueing because HttpContext.Current is not available on the pool
            ' thread.
            Dim serverPath = HttpContext.Current.Server.MapPath("~/")
            System.Threading.ThreadPool.QueueUserWorkItem(
                Sub(state)
                    Try
                        SyncScheduler.RunSync(serverPath, sProjectName, "Sync (API Run Now)")
                    Catch ex As Exception
                        ' Records the failure message and a UTC time formatted yyyy-MM-dd
                        ' HH:mm:ss. The empty Catch swallows errors while saving, since an
                        ' unhandled exception on a pool thread would end the process.
                        Try
                            SyncScheduler.SaveProperty(serverPath, sProjectName, "SyncLastResult", "Error: " & ex.Message)
                            SyncScheduler.SaveProperty(serverPath, sProjectName, "SyncLastRun", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                        Catch
                        End Try
                    End Try
                End Sub)
            ' The XML literal's .Value gives the bracketed text as written, with no doubled quotes
            ' needed. The reply only means the work was queued.
            Return Ok(JsonConvert.DeserializeObject(<json>[{"result":"Sync started in background."}]</json>.Value))
        Catch ex As Exception
            ' Double quotes in the message become single quotes so the concatenated text stays
            ' valid JSON, e.g. bad "path" becomes bad 'path'.
            Return Content(HttpStatusCode.InternalServerError, JsonConvert.DeserializeObject("[{""error"":""" & ex.Message.Replace("""", "'") & """}]"))
        End Try
    End Function

End Class
End Namespace
