' TEMPORARY placeholders so the build goes through while the real members are written.
' Each helper deletes the lines of the members it writes; this file must be gone before the end.
Partial Public Class AjaxAction
    Sub ProjectStartup()
        Throw New NotImplementedException()
    End Sub
    Sub GetProjectMenuValues()
        Throw New NotImplementedException()
    End Sub
    Sub SaveProjectProperties()
        Throw New NotImplementedException()
    End Sub
    Sub GetIDFromUsername()
        Throw New NotImplementedException()
    End Sub
    Sub GetIDFromDeskname()
        Throw New NotImplementedException()
    End Sub
    Sub DeleteUnusedImages()
        Throw New NotImplementedException()
    End Sub
    Sub GetMapMarkers_Employees(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub GetMapMarkers_Desks(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub GetMapMarkers_Assets(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub GetMapMarkers_Bookings(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
End Class
Public Module _API
    Function ValidateAPI(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Function API_ErrorResponse(ParamArray a() As Object) As Web.Http.IHttpActionResult
        Throw New NotImplementedException()
    End Function
    Function CheckApiPermission(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Function API_GetJSON(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Function API_AddRecord(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Function API_EditRecord(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Function API_DeleteRecord(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
End Module
Partial Module _Import2
    Function API_Import(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Sub GetSyncKeysLists(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Function ADStagePhotoKey(ParamArray a() As Object) As String
        Throw New NotImplementedException()
    End Function
End Module
Public Class SyncScheduler
    Shared Sub InitializeAllProjects(ParamArray a() As Object)
    End Sub
    Shared Function RunSync(ParamArray a() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Shared Sub SaveProperty(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Shared Function GetSyncTimeZone(ParamArray a() As Object) As TimeZoneInfo
        Throw New NotImplementedException()
    End Function
    Shared Function TryEnterProjectSyncLock(ParamArray a() As Object) As Boolean
        Throw New NotImplementedException()
    End Function
    Shared Sub ExitProjectSyncLock(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Shared Sub RecycleSyncDeletes(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Module _Misc
    Public Const MERGED_MYBOOKINGS_SQL As String = ""
    Public Const MERGED_ALLBOOKINGS_SQL As String = ""
    Public Const MERGED_PASTBOOKINGS_SQL As String = ""
    Public Sub opendb(ByRef cn As Object, sRootPath As String, sProjectName As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub GetSQLSettings(sRootPath As String, sProjectName As String, ByRef sServer As String, ByRef sDatabase As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sTrusted As String)
        Throw New NotImplementedException()
    End Sub
    Public Function OpenAppDb(sRootPath As String) As System.Data.SQLite.SQLiteConnection
        Throw New NotImplementedException()
    End Function
    Public Function SessionOK(sRootPath As String, sProjectName As String, page As Page) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub ReloadSession(sRootPath As String, sProjectName As String, page As Page)
        Throw New NotImplementedException()
    End Sub
    Public Function GetProductVersionCached() As String
        Throw New NotImplementedException()
    End Function
    Public Sub CreateNotification(sProjectName As String, cn As Object, session As HttpSessionState, sEmpID As String, sEventType As String, sTitle As String, sMessage As String, sLinkEntity As String, sLinkID As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub EnsureNotificationsTable(cn As Object)
        Throw New NotImplementedException()
    End Sub
End Module
Public Class aa(Of T)
    Public value As T
    Public Sub New(v As T)
        value = v
    End Sub
End Class
