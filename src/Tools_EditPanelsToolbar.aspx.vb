''' <summary>
''' Sets up the edit-panels toolbar when the page loads. The posted floor id decides which
''' JavaScript handlers go on each Add and Delete control's client-side onclick. After that, the Add
''' controls and their toggle containers are hidden for any table the session's permissions do not
''' allow the user to manage. The permission object is read from session under a key made from the
''' posted project name plus "_Permissions".
''' </summary>
Public Class Tools_EditPanelsToolbar
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")

        ' A floor id starting with "m" selects the marker handlers. Any other value, including a
        ' missing one (Left returns an empty string), selects the panel handlers, which place new
        ' panels at 0,0.
        If Left(Request.Form("floorid"), 1) = "m" Then
            lnkAddPanel_employee.Attributes("onclick") = "AddNewMarker('employee')"
            lnkAddPanel_asset.Attributes("onclick") = "AddNewMarker('asset')"
            lnkAddPanel_desk.Attributes("onclick") = "AddNewMarker('desk')"
            imgDeletePanel.Attributes("onclick") = "DeleteMarker()"
        Else
            lnkAddPanel_employee.Attributes("onclick") = "AddEmployeePanel(0,0)"
            lnkAddPanel_asset.Attributes("onclick") = "AddAssetPanel(0,0)"
            lnkAddPanel_desk.Attributes("onclick") = "AddDeskPanel(0,0)"
            imgDeletePanel.Attributes("onclick") = "DeletePanel()"
        End If

        ' If session holds no permissions entry, nothing is hidden and every Add control stays
        ' visible.
        If Not IsNothing(Session(sProjectName & "_Permissions")) Then
            'Hide the toolbar Add buttons if the user doesn't have permission to view that table
            If Session(sProjectName & "_Permissions").Manage_Employees = False Then
                TogglePanels_employee_Container.Visible = False
                lnkAddPanel_employee.Visible = False
            End If
            If Session(sProjectName & "_Permissions").Manage_Desks = False Then
                TogglePanels_desk_Container.Visible = False
                lnkAddPanel_desk.Visible = False
            End If
            If Session(sProjectName & "_Permissions").Manage_Assets = False Then
                TogglePanels_asset_Container.Visible = False
                lnkAddPanel_asset.Visible = False
            End If

        End If

    End Sub

End Class
