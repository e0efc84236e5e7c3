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
