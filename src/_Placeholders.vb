' TEMPORARY placeholders so the build goes through while the real members are written.
' Each helper deletes the lines of the members it writes; this file must be gone before the end.
Partial Public Class _default
    Sub ShowSignInForm(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub ShowHostedAccounts(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub RecordHostedEdition(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub SaveHostedAccountDetails(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DeleteHostedAccount(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub HostedForgotPassword(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub ResetHostedAccountPassword(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub SaveForgotPassword(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub ApplyHostedFilters(ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub LoadSmtpConfig(ParamArray a() As Object)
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
