' Serves a page whose Page_Load acts as a dispatcher for detail-form actions. It reads the project
' name and action from the posted form, falling back to the query string, and stops early if the
' session check fails. Actions outside a fixed read-only list must then pass CSRF token
' validation. Some actions also map to a permission name, which is checked against the Permissions
' object stored in session under the project name. Only after these gates does a second Select
' Case call the action's handler, and each rejection writes a short error text and ends the
' response.
Imports System.Web.UI

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Server-side containers declared for the page's markup; Page_Load does not read or write any
    ''' of these four.
    ''' </summary>
    Protected WithEvents divDetailFormBody As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents divDetailFormButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents divDetailFormFields As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents DetailFormScripts As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'gather variables
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        ' Request.Form returns Nothing for a missing field, and Nothing = "" is True in VB string
        ' comparison, so a missing or empty form value falls through to the query string; only the
        ' query-string value is lower-cased.
        Dim ProjectName As String = Request.Form("projectname")
        If ProjectName = "" Then ProjectName = LCase(Request.QueryString("projectname"))

        'make sure they have a session to this project
        If _Misc.SessionOK(sRoot, ProjectName, Page) = False Then Exit Sub

        'get action variable
        Dim action As String = LCase(Request.Form("action"))
        ' The action is lower-cased from both sources so the case-sensitive Contains and the
        ' Select Case labels match, e.g. "DeleteAssets" becomes "deleteassets".
        If action = "" Then action = LCase(Request.QueryString("action"))

        'CSRF validation for state-changing actions
        Dim ReadOnly_Actions As String() = {"loaddetailform", "getdetailtabhtml", "getempvalues", "getassetvalues",
                           "getrequestvalues", "getdeskvalues", "getbookingvalues", "getbookinglist",
                           "getdetailrequestlist", "buildpopupdesklist", "getpopupdesklistjson",
                           "buildpopupemplist", "getpopupemplistjson", "getassetemplistjson",
                           "buildpopuprequestforlist", "getpopuprequestforlistjson"}
        ' Any action not listed needs a valid token, including an unknown or missing one; e.g.
        ' "getbookingsummary", "approvemove" and "denymove" are not listed, so they are
        ' token-checked even though no permission is mapped for them below.
        If Not ReadOnly_Actions.Contains(action) Then
            ' If(ProjectName, "") passes an empty string rather than Nothing when no project name
            ' was supplied.
            If Not _Misc.ValidateCSRFToken(Request, Session, If(ProjectName, "")) Then
                Response.Clear()
                Response.Write("Error: Invalid security token. Please refresh the page.")
                Response.End()
                ' Exit Sub keeps the rest of Page_Load from running after the response is ended.
                Exit Sub
            End If
        End If

        ' Required permission check: determine what permission is needed for this action
        Dim RequiredPermission As String = ""

        ' An action left unmapped keeps RequiredPermission empty and skips the permission gate
        ' entirely.
        Select Case action
            Case "deleteemployees"
                RequiredPermission = "manage_employees"
            Case "deleteassets"
                RequiredPermission = "manage_assets"
            Case "deletedesks"
                RequiredPermission = "manage_desks"
            Case "deletebookings", "deleteoccurrence", "detachoccurrence", "splitrecurrence", "splitrangefromseries"
                RequiredPermission = "can_book"
            Case "deletemoves"
                RequiredPermission = "request_move"
            Case "deleterequests"
                RequiredPermission = "manage_service_requests"
            Case "savedetailform"
                'For saving, check permission based on form type (but read-only forms still allowed)
                Dim mode As String = LCase(If(Request.Form("mode"), ""))
                ' Editing one's own profile needs no permission, whatever the form type.
                If mode <> "editprofile" Then
                    Dim formType As String = LCase(If(Request.Form("formtype"), ""))
                    Select Case formType
                        ' A blank form type is treated as an employee form, and Case Else applies
                        ' the same permission to any unrecognised type.
                        Case "employee", ""
                            RequiredPermission = "manage_employees"
                        Case "asset"
                            RequiredPermission = "manage_assets"
                        Case "desk"
                            RequiredPermission = "manage_desks"
                        Case "booking"
                            RequiredPermission = "can_book"
                        Case "move"
                            ' Only new moves need request_move; e.g. mode "edit" with formtype
                            ' "move" leaves RequiredPermission empty, so the save proceeds with no
                            ' permission check.
                            If mode = "new" Then RequiredPermission = "request_move"
                        Case "request"
                            RequiredPermission = "request_service"
                        Case Else
                            RequiredPermission = "manage_employees"
                    End Select
                End If
            Case Else
                ' Loading form actions are not restricted here; the server controls what is shown.
        End Select

        ' Check required permission if specified
        If RequiredPermission <> "" Then
            ' TryCast yields Nothing when the session entry is missing or of another type, which
            ' leaves hasPerm False and denies access.
            Dim detailFormPerms = TryCast(Session(ProjectName & "_Permissions"), Permissions)
            Dim hasPerm As Boolean = False

            If detailFormPerms IsNot Nothing Then
                Select Case RequiredPermission
                    Case "manage_employees" : hasPerm = detailFormPerms.Manage_Employees
                    Case "manage_assets" : hasPerm = detailFormPerms.Manage_Assets
                    Case "manage_desks" : hasPerm = detailFormPerms.Manage_Desks
                    Case "can_book" : hasPerm = detailFormPerms.Can_Book
                    Case "manage_moves" : hasPerm = detailFormPerms.Manage_Moves
                    Case "request_move" : hasPerm = detailFormPerms.Request_Move
                    Case "request_service" : hasPerm = detailFormPerms.Request_Service
                    Case "manage_service_requests" : hasPerm = detailFormPerms.Manage_Service_Requests
                End Select
            End If

            If hasPerm = False Then
                Response.Clear()
                Response.Write("Error: Access Denied")
                Response.End()
                Exit Sub
            End If
        End If

        ' There is no Case Else, so an action with no handler here writes nothing further after
        ' passing the gates.
        Select Case action

            Case "loaddetailform"
                LoadDetailForm()
            Case "getdetailtabhtml"
                GetDetailTabHTML()
            Case "deleteemployees"
                DeleteEmployees()
            Case "getempvalues"
                GetEmpValues()
            Case "getassetvalues"
                GetAssetValues()
            Case "getrequestvalues"
                GetRequestValues()
            Case "getdeskvalues"
                GetDeskValues()
            Case "deleteassets"
                DeleteAssets()
            ' Shares the employee-list JSON handler with "getpopupemplistjson".
            Case "getassetemplistjson"
                GetPopupEmpList_JSON()
            Case "deletedesks"
                DeleteDesks()
            Case "savedetailform"
                SaveDetailForm()
            Case "buildpopupemplist"
                BuildPopupEmpList()
            Case "getpopupemplistjson"
                GetPopupEmpList_JSON()
            Case "getbookingvalues"
                GetBookingValues()
            Case "deletebookings"
                DeleteBookings()
            Case "deleteoccurrence"
                DeleteOccurrence()
            Case "detachoccurrence"
                DetachOccurrence()
            Case "splitrecurrence"
                SplitRecurrence()
            Case "splitrangefromseries"
                SplitRangeFromSeries()
            Case "getbookinglist"
                GetBookingList()
            Case "getbookingsummary"
                GetBookingSummary()
            Case "buildpopupdesklist"
                BuildPopupDeskList()
            Case "getpopupdesklistjson"
                GetPopupDeskListJSON()
            Case "buildpopuprequestforlist"
                BuildPopupRequestForList()
            Case "getpopuprequestforlistjson"
                GetPopupRequestForListJSON()
            Case "approvemove"
                ApproveMove()
            Case "denymove"
                DenyMove()
            Case "deletemoves"
                DeleteMoves()
            Case "deleterequests"
                DeleteRequests()
            Case "getdetailrequestlist"
                GetDetailRequestList()

        End Select

    End Sub


End Class
