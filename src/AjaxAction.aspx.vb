' Answers AJAX requests for a project. It reads an action name and a project name from the form,
' falling back to the query string. It rebuilds session state when the application state has no
' name, then checks the CSRF token for every action outside a fixed exempt list. It then calls the
' one handler that matches the action and exits, so at most one handler runs per request. Two
' helpers read the user's Permissions object from session and end the response with "Error:
' Unauthorized" when the required rights are missing.
Imports System
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents body As System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Checks if the current user has any management permissions.
    ''' Used to restrict access to management functions.
    ''' </summary>
    ''' <param name="sProjectName">The project name to check permissions for</param>
    ''' <returns>True if user has manage_employees OR manage_desks OR manage_assets permission</returns>
    Private Function RequireManagePermission(ByVal sProjectName As String) As Boolean
        ' The session key is the project name plus "_Permissions"; for project "HQ" it reads
        ' Session("HQ_Permissions"). A missing entry, or one of another type, gives Nothing
        ' through TryCast, and the user is refused.
        Dim oPermissions As Permissions = TryCast(Session(sProjectName + "_Permissions"), Permissions)
        ' Any one of the three management flags is enough to pass.
        If oPermissions IsNot Nothing AndAlso (oPermissions.Manage_Employees OrElse oPermissions.Manage_Desks OrElse oPermissions.Manage_Assets) Then
            Return True
        End If
        ' Clear drops any buffered output so the client gets only the error text. Response.End
        ' normally ends the request at once, so the False return is only a fallback for the
        ' caller.
        Response.Clear()
        Response.Write("Error: Unauthorized")
        Response.End()
        Return False
    End Function

    ''' <summary>
    ''' Checks if the current user has a specific permission.
    ''' Used for granular permission checks on individual operations.
    ''' </summary>
    ''' <param name="sProjectName">The project name to check permissions for</param>
    ''' <param name="sPermission">The permission name to check (e.g., "manage_moves")</param>
    ''' <returns>True if user has the specified permission</returns>
    Private Function RequirePermission(ByVal sProjectName As String, ByVal sPermission As String) As Boolean
        ' Uses the same session lookup as RequireManagePermission, so a missing or mistyped entry
        ' is refused before any flag is checked.
        Dim oPermissions As Permissions = TryCast(Session(sProjectName + "_Permissions"), Permissions)
        If oPermissions Is Nothing Then
            Response.Clear()
            Response.Write("Error: Unauthorized")
            Response.End()
            Return False
        End If

        ' Check specific permission
        Dim bHasPermission As Boolean = False
        ' LCase makes the match case-insensitive, so "Manage_Moves" and "manage_moves" both check
        ' Manage_Moves. A name not listed here leaves bHasPermission False, so an unknown or
        ' misspelled permission is refused rather than granted.
        Select Case LCase(sPermission)
            Case "manage_employees"
                bHasPermission = oPermissions.Manage_Employees
            Case "manage_desks"
                bHasPermission = oPermissions.Manage_Desks
            Case "manage_assets"
                bHasPermission = oPermissions.Manage_Assets
            Case "can_book"
                bHasPermission = oPermissions.Can_Book
            Case "edit_side_menu"
                bHasPermission = oPermissions.Edit_Side_Menu
            Case "manage_moves"
                bHasPermission = oPermissions.Manage_Moves
        End Select

        ' Failure gives the same response as a missing Permissions object, so the client cannot
        ' tell which check failed.
        If Not bHasPermission Then
            Response.Clear()
            Response.Write("Error: Unauthorized")
            Response.End()
            Return False
        End If

        Return True
    End Function

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sRoot As String
        Dim sAction As String
        Dim sProjectName As String

        ' The root is only used here to reload the session when the application state is empty.
        sRoot = _Misc.GetRoot_FromEngine(Request)

        ' A form value takes priority over the query string.
        sProjectName = Request.Form("projectname")
        ' uploadtoserver and downloadbackup name the project in the query string.
        If sProjectName = "" Then sProjectName = Request.QueryString("projectname")
        ' VB treats an unset application value as equal to "", so this covers both an empty and a
        ' never-set "AppName". The session is rebuilt only when a project name is known, and this
        ' happens before any permission or token check reads session data. The plain And evaluates
        ' both sides.
        If (Application("AppName") = "") And (sProjectName <> "") Then
            Call _Misc.ReloadSession(sRoot, sProjectName, Page)
        End If

        ' The action is lowercased, so "SaveFloorPanels" dispatches the same as "savefloorpanels".
        ' The form wins over the query string.
        sAction = LCase(Request.Form("action"))
        If sAction = "" Then
            sAction = LCase(Request.QueryString("action"))
        End If

        ' CSRF validation for authenticated actions
        ' Skip validation for login-related actions and read-only actions
        Dim csrfExemptActions() As String = {"getpanels", "getmapsettings", "getmapmarkers", "getprojectmenuvalues", _
            "getidfromusername", "getidfromdeskname", "projectstartup", "getnewdeskname", "getnewassetname", _
            "getfloornamingrules", "getreporttablefields", "checkbranchrecord", "checkemptodeskconflit", _
            "getadminpasswordstatus", "checkbackupcodes", "createicalendar", "login", "getnotifications"}
        ' Matching is exact against lowercase names, which holds because sAction was lowercased.
        ' An empty action is not in the list, so it still has to pass the token check.
        If Not csrfExemptActions.Contains(sAction) Then
            ' A null project name is passed on as "", so the validator always receives a string.
            If Not _Misc.ValidateCSRFToken(Request, Session, If(sProjectName, "")) Then
                Response.Clear()
                Response.Write("Error: Invalid security token. Please refresh the page.")
                Response.End()
                Exit Sub
            End If
        End If

        ' Every branch below calls one handler and exits. An action that matches no branch runs no
        ' handler at all.
        If sAction = "savefloorpanels" Then
            Call SaveFloorPanels()
            Exit Sub
        End If
        If sAction = "savemapmarkers" Then
            Call SaveMapMarkers()
            Exit Sub
        End If

        If sAction = "deletepanel" Then
            Call DeletePanel()
            Exit Sub
        End If

        If sAction = "getpanels" Then
            Call GetPanels()
            Exit Sub
        End If

        If sAction = "getfloorhash" Then
            Call GetFloorHash()
            Exit Sub
        End If

        If sAction = "assigndesk" Then
            Call AssignDesk()
            Exit Sub
        End If

        If sAction = "getsuggestlist" Then
            Call GetSuggestList()
            Exit Sub
        End If

        ' Login is exempt from the token check, but logout is not, so logging out needs a valid
        ' token.
        If sAction = "login" Then
            Call Login()
            Exit Sub
        End If

        If sAction = "logout" Then
            Call Logout()
            Exit Sub
        End If

        If sAction = "getfloorwindows" Then
            Call GetFloorWindows()
            Exit Sub
        End If

        If sAction = "savefloorimage" Then
            Call SaveFloorImage()
            Exit Sub
        End If

        If sAction = "addfloor" Then
            Call AddFloor()
            Exit Sub
        End If

        If sAction = "deletefloor" Then
            Call DeleteFloor()
            Exit Sub
        End If

        If sAction = "getmapsettings" Then
            Call GetMapSettings()
            Exit Sub
        End If

        If sAction = "getmapmarkers" Then
            Call GetMapMarkers()
            Exit Sub
        End If

        If sAction = "deletemarker" Then
            Call DeleteMarker()
            Exit Sub
        End If

        If sAction = "deleteunusedimages" Then
            Call DeleteUnusedImages()
            Exit Sub
        End If

        If sAction = "saveprojectproperties" Then
            Call SaveProjectProperties()
            Exit Sub
        End If

        If sAction = "getprojectmenuvalues" Then
            Call GetProjectMenuValues()
            Exit Sub
        End If

        If sAction = "getidfromusername" Then
            Call GetIDFromUsername()
            Exit Sub
        End If

        If sAction = "getidfromdeskname" Then
            Call GetIDFromDeskname()
            Exit Sub
        End If

        If sAction = "projectstartup" Then
            Call ProjectStartup()
            Exit Sub
        End If

        If sAction = "savecontents" Then
            Call SaveContents()
            Exit Sub
        End If

        ' The branch id, name and floor id are passed from the form exactly as received, with no
        ' checks here.
        If sAction = "addbranch" Then
            Call AddBranchRecord(Request.Form("branchid"), Request.Form("branchname"), Request.Form("floorid"))
            Exit Sub
        End If

        If sAction = "checkbranchrecord" Then
            Call CheckBranchRecord()
            Exit Sub
        End If

        If sAction = "deletebranch" Then
            Call DeleteBranch()
            Exit Sub
        End If

        If sAction = "addmap" Then
            Call AddMap()
            Exit Sub
        End If

        If sAction = "getreporttablefields" Then
            Call GetReportTableFields()
            Exit Sub
        End If

        If sAction = "addreport" Then
            Call AddReport()
            Exit Sub
        End If

        If sAction = "deletereport" Then
            Call DeleteReport()
            Exit Sub
        End If

        If sAction = "getnewdeskname" Then
            Call GetNewDeskName()
            Exit Sub
        End If

        If sAction = "getnewassetname" Then
            Call GetNewAssetName()
            Exit Sub
        End If

        If sAction = "getfloornamingrules" Then
            Call GetFloorNamingRules()
            Exit Sub
        End If

        If sAction = "savefloornamingrules" Then
            Call SaveFloorNamingRules()
            Exit Sub
        End If

        If sAction = "endsession" Then
            Call EndSession()
            Exit Sub
        End If

        ' Upload and backup download read the project from the query string, but neither is
        ' exempt, so both still need a valid token.
        If sAction = "uploadtoserver" Then
            Call UploadToServer()
            Exit Sub
        End If

        If sAction = "getimportjson" Then
            Call GetImportJson()
            Exit Sub
        End If

        If sAction = "saveadsettings" Then
            Call SaveADSettings()
            Exit Sub
        End If

        If sAction = "saveimportmap" Then
            Call SaveImportMap()
            Exit Sub
        End If

        If sAction = "getcustomstamps" Then
            Call GetCustomStamps()
            Exit Sub
        End If

        If sAction = "deletecustomstamp" Then
            Call DeleteCustomStamp()
            Exit Sub
        End If

        If sAction = "downloadbackup" Then
            Call DownloadBackup()
            Exit Sub
        End If

        ' The action string is spelled "checkemptodeskconflit", both here and in the exempt list.
        ' A client must send exactly this spelling, not the handler's name.
        If sAction = "checkemptodeskconflit" Then
            Call CheckEmpToDeskConflict()
            Exit Sub
        End If

        If sAction = "getadminpasswordstatus" Then
            Call GetAdminPasswordStatus()
            Exit Sub
        End If

        ' Unlike "login", "backupcodelogin" is not exempt, so it needs a valid token before the
        ' handler runs.
        If sAction = "backupcodelogin" Then
            Call BackupCodeLogin()
            Exit Sub
        End If

        If sAction = "changeadminpassword" Then
            Call ChangeAdminPassword()
            Exit Sub
        End If

        If sAction = "checkbackupcodes" Then
            Call CheckBackupCodes()
            Exit Sub
        End If

        ' Generating backup codes needs a token, while "checkbackupcodes" is exempt.
        If sAction = "generatebackupcodes" Then
            Call GenerateBackupCodes()
            Exit Sub
        End If

        If sAction = "createicalendar" Then
            Call CreateiCalendar()
            Exit Sub
        End If

        ' Reading notifications is exempt from the token check. Marking them read and clearing
        ' them both need a valid token.
        If sAction = "getnotifications" Then
            Call GetNotifications()
            Exit Sub
        End If

        If sAction = "marknotificationsread" Then
            Call MarkNotificationsRead()
            Exit Sub
        End If

        If sAction = "clearallnotifications" Then
            Call ClearAllNotifications()
            Exit Sub
        End If

    End Sub

End Class
