''' <summary>
''' Once the session check passes for the posted project, reads every row of the project's
''' _SecurityGroups table in group-name order and renders each as a clickable div whose click calls
''' LoadAjaxForm with that group's id and Tools_SecurityGroupDetail.aspx.
''' </summary>
Public Class Tools_SecurityGroupList
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' If the check fails, the list div is left as it is.
        If SessionOK(GetRoot_FromEngine(Request), Request.Form("projectname"), Page) Then
            DisplaySecurityGroupList()
        End If

    End Sub


    Sub DisplaySecurityGroupList()

        Dim strRoot As String = GetRoot_FromEngine(Request)
        Dim strProjectName As String = Request.Form("projectname")
        Dim cn As Object = Nothing
        ' opendb sets cn by reference; the connection, command and reader are all used late-bound.
        opendb(cn, strRoot, strProjectName)


        Dim strSQL As String = "SELECT * from _SecurityGroups order by [Security Group]"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = strSQL
        Dim reader As Object = cmd.ExecuteReader


        ' Concatenating onto Nothing works in VB, and with no rows InnerHtml is set to Nothing.
        Dim strHTML As String = Nothing

        While (reader.Read())

            Dim strGroupName As String = reader.Item("Security Group")
            Dim strGroupId As String = reader.Item("SecurityGroup_id")

            ' The id is escaped for the quoted JavaScript argument, then attribute-encoded because
            ' it sits inside the double-quoted onclick.
            Dim strGroupIdScript As String = System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(strGroupId))

            strHTML = strHTML & "<div onclick=""LoadAjaxForm('" & strGroupIdScript & "', 'Tools_SecurityGroupDetail.aspx', 'securitygroup', '" & strGroupIdScript & "','','','','','');"">" & System.Web.HttpUtility.HtmlEncode(strGroupName) & "</div>"

        End While


        ' The reader must be closed before the connection is closed.
        reader.Close()
        cmd.Dispose()

        cn.Close()

        divSecurityGroupList.InnerHtml = strHTML


    End Sub


End Class
