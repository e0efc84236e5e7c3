' Manage-screen helper for every area's tests.
Partial Public Class Site

    ''' <summary>
    ''' Starts the 30-day evaluation when no edition is active (the manage screen shows "Evaluation"),
    ''' then adds a project copied from template_project with the given admin password and returns its
    ''' unique name. The evaluated edition lives in this Site's session, so use the same Site afterwards.
    ''' </summary>
    Public Function NewProject(Optional sAdminPassword As String = "Admin-pass-1", Optional sPrefix As String = "p") As String
        If [Get]("_engine/default.aspx").Contains(">Evaluation</div>") Then
            Post("_engine/default.aspx", "action", "evaluate", "edition", "Enterprise Edition")
        End If
        Dim sName = UniqueName(sPrefix)
        Dim sReply = Post("_engine/default.aspx", "action", "addproject", "projectname", sName, "copyfrom", "template_project", "adminpwd", sAdminPassword)
        If Not sReply.StartsWith("codes:") Then Throw New InvalidOperationException("addproject answered: " & sReply)
        Return sName
    End Function

End Class
