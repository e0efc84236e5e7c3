Imports System.Web
Imports System.Web.UI
Imports System.Linq
Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' Renders and saves the editor for one security group. Page_Load reads an action value and passes
''' it to one of four handlers. Each handler opens its own connection through _Misc.opendb and
''' closes it before returning.
''' </summary>
Public Class Tools_SecurityGroupDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The action is lowercased before it is compared, so "SaveGroup" and "savegroup" both reach
    ''' SaveGroup. An empty action after the query-string fallback runs no handler at all.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim myroot = _Misc.GetRoot_FromEngine(Request)

        'Get the project name
        Dim sproject As String = Request.Form.Item("projectname")

        If _Misc.SessionOK(myroot, sproject, Page) = True Then

            Dim sAction As String

            sAction = LCase(Request.Form.Item("action"))
            ' The form value takes priority, and the query string is read only when the form sends
            ' no action or an empty one.
            If sAction = "" Then sAction = LCase(Request.QueryString.Item("action"))

            'Parse Action

            'Check if user can edit the side menu
            If Session(sproject + "_Permissions").Edit_Side_Menu = False Then
                ' This check runs before dispatch, so all four handlers need Edit_Side_Menu. The
                ' response is cleared first, so the denial paragraph is the only output.
                Response.Clear()
                Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
                Response.End()
                Exit Sub
            End If

            If sAction = "savegroup" Then
                SaveGroup()

            ElseIf sAction = "add" Then
                AddGroup()

            ElseIf sAction = "deletegroup" Then
                DeleteGroup()

            ElseIf sAction <> "" Then
                ' Any other non-empty action is treated as a group id. For example, action
                ' "abc123" loads the row whose SecurityGroup_id is "abc123".
                EditGroup(sAction)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the permission checklist as nested divs. sPermArray must hold lowercase names,
    ''' because each permission is looked up by its lowercased name. bAllPerms ticks every box, and
    ''' bIsAdminGroup disables every box.
    ''' </summary>
    Function GetPermissionsHTML(ByVal sPermArray As ArrayList, ByVal bAllPerms As Boolean, ByVal bIsAdminGroup As Boolean) As String

        ' Two-dimensional checklist: each column is a concept area, rows
        ' are the permissions that belong to it.
        Dim lColumns As New List(Of KeyValuePair(Of String, String()))
        ' The order of the entries here sets the column order left to right. The last entry also
        ' receives every unclassified permission.
        lColumns.Add(New KeyValuePair(Of String, String())("Manage", New String() {"Manage_Employees", "Manage_Desks", "Manage_Assets"}))
        lColumns.Add(New KeyValuePair(Of String, String())("Moves", New String() {"Request_Move", "Manage_Moves", "Approve_Team_Moves"}))
        lColumns.Add(New KeyValuePair(Of String, String())("Bookings", New String() {"Can_Book", "Book_For_Others"}))
        lColumns.Add(New KeyValuePair(Of String, String())("Service Requests", New String() {"Request_Service", "Manage_Service_Requests"}))
        lColumns.Add(New KeyValuePair(Of String, String())("Fields & Admin", New String() {"Edit_Fields", "Edit_Locked_Fields", "View_Admin_Fields", "Edit_Side_Menu", "View_Recycle_Bin"}))

        ' Any permission not assigned to a column above still appears (in last column),
        ' so a newly added permission can't be accidentally dropped from the UI.
        Dim lAllPerms As New List(Of String)
        Dim fField As System.Reflection.FieldInfo
        ' GetFields() with no arguments returns the public fields of ObbeLia.Permissions. Each
        ' field name is used as a permission name.
        For Each fField In GetType(ObbeLia.Permissions).GetFields()
            lAllPerms.Add(fField.Name)
        Next

        Dim lKnown As New List(Of String)
        For Each cKvp As KeyValuePair(Of String, String()) In lColumns
            lKnown.AddRange(cKvp.Value)
        Next

        ' For example, a field "Export_Data" that appears in none of the column arrays would land
        ' in this list and render under "Fields & Admin".
        Dim lUnclassified As List(Of String) = lAllPerms.Where(Function(n) Not lKnown.Contains(n)).ToList()

        Dim sHTML As New StringBuilder()
        sHTML.Append("<div class=""secgroup-permgrid"">")

        For iCol As Integer = 0 To lColumns.Count - 1

            ' Only names that exist as fields on the Permissions class are kept. A name listed in
            ' a column but absent from the class therefore renders no checkbox.
            Dim lPerms As New List(Of String)(lColumns(iCol).Value.Where(Function(n) lAllPerms.Contains(n)))
            ' Unclassified names are appended only to the final column, after its own listed
            ' permissions.
            If iCol = lColumns.Count - 1 Then lPerms.AddRange(lUnclassified)

            ' An empty column is skipped along with its heading, so no empty box appears in the
            ' grid.
            If lPerms.Count = 0 Then Continue For

            sHTML.Append("<div class=""secgroup-permcol""><div class=""secgroup-permcol-heading"">" & HttpUtility.HtmlEncode(lColumns(iCol).Key) & "</div>")

            For Each sPerm As String In lPerms

                Dim sChecked As String = ""
                ' The stored list is lowercase, so the field name is lowercased before the lookup.
                ' For example, "Manage_Desks" becomes "manage_desks" and matches that entry.
                ' ArrayList.IndexOf uses exact string equality.
                If bAllPerms = True OrElse sPermArray.IndexOf(sPerm.ToLower) > -1 Then sChecked = "checked"
                ' The result is "checked disabled" for a ticked box, or " disabled" for an
                ' unticked one.
                If bIsAdminGroup = True Then sChecked &= " disabled"

                ' Plain-English explanation, shown as a native tooltip on hover.
                Dim sTip As String = GetPermissionTip(sPerm)
                ' Tip text is placed inside the double-quoted title attribute as is. The entities
                ' in the tip strings (&#10; for line breaks, &gt;) are what the browser shows in
                ' the tooltip.
                If sTip <> "" Then sTip = " title=""" & sTip & """"

                ' The perm attribute carries the exact field name. The visible label replaces
                ' underscores with spaces, so "Book_For_Others" shows as "Book For Others".
                sHTML.Append("<div class=""form-check"" style=""height:28px;""><label class=""form-check-label""" & sTip & "><input type=""checkbox"" class=""form-check-input"" " & sChecked & " perm=""" & sPerm & """>" & sPerm.Replace("_", " ") & "</label></div>")
            Next
            sHTML.Append("</div>")
        Next

        sHTML.Append("</div>")

        Return sHTML.ToString()

    End Function

    ''' <summary>
    ''' Matches exact, case-sensitive field names. Any other name returns "", and GetPermissionsHTML
    ''' then adds no title attribute.
    ''' </summary>
    Function GetPermissionTip(ByVal sField As String) As String

        Dim sTip As String

        Select Case sField
            Case "Manage_Employees" : sTip = "Add, edit and delete employees, including their desk assignments."
            Case "Manage_Desks" : sTip = "Add, edit and delete desks, and move them on the floor plans."
            Case "Manage_Assets" : sTip = "Add, edit and delete assets, and move them on the floor plans."
            Case "Request_Move" : sTip = "Request a move to a different desk for yourself."
            Case "Manage_Moves" : sTip = "Approve, deny and edit everyone's move requests, and create moves for any employee."
            Case "Approve_Team_Moves" : sTip = "Members can approve, deny and edit move requests from their direct reports (employees whose Supervisor is set to them), and see those requests in move lists.&#10;&#10;Only needed while Settings &gt; Moves &gt; Supervisors Approve Moves is off. With that setting on, every supervisor can already do this, so this box makes no difference.&#10;&#10;Manage Moves covers everyone's moves, so it doesn't need this box."
            Case "Can_Book" : sTip = "Book desks for yourself and change or cancel your own bookings."
            Case "Book_For_Others" : sTip = "Make and change bookings on behalf of other employees (needs Can Book too)."
            Case "Request_Service" : sTip = "Submit service requests, such as reporting a problem with a desk or asset."
            Case "Manage_Service_Requests" : sTip = "See, assign, edit and delete all service requests, including the request counts on the floor plans."
            Case "Edit_Fields" : sTip = "Add, rename, arrange and delete the fields on employee, desk, asset and other forms."
            Case "Edit_Locked_Fields" : sTip = "Change fields marked Locked in Edit Fields, which everyone else sees as read-only."
            Case "View_Admin_Fields" : sTip = "See fields marked Admin Only in Edit Fields, which are hidden from everyone else."
            Case "Edit_Side_Menu" : sTip = "Use the admin tools: edit the side menu and layers, and change project settings, themes and security groups."
            Case "View_Recycle_Bin" : sTip = "See and restore deleted records in the Recycle Bin (only the Admin group can empty it)."
            Case Else : sTip = ""
        End Select

        Return sTip

    End Function

    ''' <summary>
    ''' Renders a blank form for a new group. Permissions are built from an empty list with
    ''' bAllPerms False, so nothing is ticked. bIsAdminGroup is never assigned here, so it stays
    ''' False and no box is disabled.
    ''' </summary>
    Sub AddGroup()

        Dim bIsAdminGroup As Boolean
        Dim sContentsJSON As String
        Dim sJS As String

        'Get variable for root (contains links between websites on same server)
        Dim myroot = _Misc.GetRoot_FromEngine(Request)

        'Get the project name
        Dim sproject As String = Request.Form.Item("projectname")

        'Create connection
        Dim myConnection As Object = Nothing

        'Open connection to db
        _Misc.opendb(myConnection, myroot, sproject)

        ' The heading is set directly because no record is loaded for a new group.
        spanSecurityGroupHeading.InnerHtml = "New Group"
        divPermissionsList.InnerHtml = GetPermissionsHTML(New ArrayList, False, bIsAdminGroup)

        ' The page tree is built in two steps, and the second takes the JSON from the first and
        ' adds attributes to it.
        sContentsJSON = _Contents.GetContentsJSON(myConnection)

        sContentsJSON = _Contents.GetContentsJSON_AddAttributes(sContentsJSON, myConnection)

        sJS = ""
        sJS += "<script>"
        ' The JSON is inserted into the script as a JavaScript literal. EnableGroupTree is called
        ' after GroupContents_SOURCE is declared, so the variable exists when the function runs.
        sJS += "var GroupContents_SOURCE = " & sContentsJSON & ";"
        sJS += "EnableGroupTree();"
        sJS += "</script>"

        contentsJSON.InnerHtml = sJS

        lblHidePagesHeading.Style.Item("display") = ""

        ' The delete button is hidden because a new group has no id to delete yet.
        divDeleteSecurityGroup.Style.Item("display") = "none"

        'Close db objects
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Loads one group by id and fills the form from that row. Groups named Public, Staff or Admin
    ''' (in any case) are then partly or fully locked. The hidden-page tree and booking days are
    ''' sent to the browser as a script block.
    ''' </summary>
    Sub EditGroup(sGroupid As String)

        Dim myConnection As Object
        Dim myCommand As Object
        Dim mydatareader As Object

        Dim sSQL As String
        Dim sHiddenPages As String = ""
        Dim sGroupPerms As String = ""
        Dim sBookingAllowedDays As String = ""
        Dim sBookingMaxAdvanceDays As String = ""
        Dim sBookingMaxActive As String = ""

        Dim sContentsJSON As String
        Dim sJS As String

        Dim bIsAdminGroup As Boolean
        Dim bAllPerms As Boolean

        'Get variable for root (contains links between websites on same server)
        Dim myroot = _Misc.GetRoot_FromEngine(Request)

        'Get the project name
        Dim sproject As String = Request.Form.Item("projectname")

        'Create connection
        myConnection = Nothing

        'Open connection to db
        _Misc.opendb(myConnection, myroot, sproject)

        'Get record and update controls
        sSQL = "Select * from [_SecurityGroups] where [SecurityGroup_id] = @groupid"
        myCommand = myConnection.CreateCommand
        myCommand.CommandText = sSQL
        ' The id is passed as a parameter rather than joined into the SQL text.
        myCommand.Parameters.AddWithValue("@groupid", sGroupid)

        mydatareader = myCommand.ExecuteReader

        ' When no row matches, the permission, page and booking strings stay empty, and the
        ' checklist renders with nothing ticked.
        If mydatareader.Read = True Then

            txtSecurityGroupName.Value = mydatareader.Item("Security Group")
            txtSecurityGroupid.Value = mydatareader.Item("securitygroup_id")

            ' Concatenating with "" turns a DBNull column into an empty string.
            sHiddenPages = "" & mydatareader.Item("Hidden Pages")
            sGroupPerms = "" & mydatareader.item("Permissions")

            ' The empty Catch keeps whatever was read before an error. If Booking_Allowed_Days
            ' cannot be read, the two lines after it are skipped and those values stay "".
            Try
                'Get booking perms
                sBookingAllowedDays = "" & mydatareader.Item("Booking_Allowed_Days")
                sBookingMaxAdvanceDays = "" & mydatareader.Item("Booking_Max_Advance_Days")
                sBookingMaxActive = "" & mydatareader.Item("Booking_Max_Active")
            Catch ex As Exception

            End Try

            ' The box is ticked only when the stored value, read as text, equals "true" in any
            ' case. A read error leaves the box as it was.
            Try
                ' Sync protection flag
                chkProtectFromSync.Checked = (LCase("" & mydatareader.Item("protect_from_sync")) = "true")
            Catch ex As Exception
            End Try

        End If

        ' The reader is closed before the contents queries below reuse the same connection.
        mydatareader.Close()
        myCommand.Dispose()

        Dim larrGroupPerms As New ArrayList
        ' Example: "Manage_Desks,Can_Book" becomes {"manage_desks","can_book"}. An empty string is
        ' not split, so the list stays empty instead of holding one "" entry.
        If sGroupPerms <> "" Then larrGroupPerms.AddRange(Split(sGroupPerms.ToLower, ","))

        ' If() turns a Nothing value into "" before the comparison.
        bIsAdminGroup = (UCase(If(txtSecurityGroupName.Value, "")) = "ADMIN")
        ' "[all]" anywhere in the stored string, in any case, ticks every box.
        bAllPerms = (sGroupPerms.ToLower.Contains("[all]"))
        divPermissionsList.InnerHtml = GetPermissionsHTML(larrGroupPerms, bAllPerms, bIsAdminGroup)

        'Add Booking Rules
        txtBookingMaxAdvanceDays.Value = sBookingMaxAdvanceDays
        ' The allowed days have no text box. They are ticked later by the generated script.
        txtBookingMaxActive.Value = sBookingMaxActive

        ' JavaScriptStringEncode escapes the id so it can sit inside the single-quoted JavaScript
        ' argument.
        divDeleteSecurityGroup.Attributes("onclick") = "DeleteSecurityGroupRecord('" & HttpUtility.JavaScriptStringEncode(sGroupid) & "')"

        ' Names are compared in uppercase. Public and Staff keep their permissions editable but
        ' cannot be renamed or deleted. Admin also locks the checklist, hides the booking rules
        ' and the save button, and forces the sync-protection box on.
        If UCase(txtSecurityGroupName.Value) = "PUBLIC" Or UCase(txtSecurityGroupName.Value) = "STAFF" Then
            divDeleteSecurityGroup.Style.Item("display") = "none"
            txtSecurityGroupName.Disabled = True
        ElseIf UCase(txtSecurityGroupName.Value) = "ADMIN" Then
            divAdminGroupNote.Style.Item("display") = ""
            divDeleteSecurityGroup.Style.Item("display") = "none"
            txtSecurityGroupName.Disabled = True
            divPermissionsList.Disabled = True
            divBookingRules.Style.Item("display") = "none"
            chkProtectFromSync.Checked = True
            chkProtectFromSync.Disabled = True
            btnSecGroupSave.Visible = False
        Else
            ' Only ordinary groups show the delete button.
            divDeleteSecurityGroup.Style.Item("display") = ""
        End If

        ' Don't work out contents for Admin Group
        If UCase(txtSecurityGroupName.Value) <> "ADMIN" Then

            sContentsJSON = _Contents.GetContentsJSON(myConnection)

            sContentsJSON = _Contents.GetContentsJSON_AddAttributes(sContentsJSON, myConnection)

            ' The third step marks the pages stored in Hidden Pages for this group.
            sContentsJSON = _Contents.GetContentsJSON_SelectHidden(sContentsJSON, sGroupid, sHiddenPages, myConnection)

            sJS = ""
            sJS += "<script>"
            sJS += "var GroupContents_SOURCE = " & sContentsJSON & ";"
            sJS += "EnableGroupTree();"

            ' Days are stored comma-separated. Each trimmed value selects the day checkbox with
            ' the matching value. For example, "Mon, Tue" produces two statements, one for "Mon"
            ' and one for "Tue".
            If sBookingAllowedDays <> "" Then

                Dim sDaysArray() As String
                Dim s As String
                sDaysArray = sBookingAllowedDays.Split(","c)

                For Each s In sDaysArray
                    sJS += "document.querySelector('[bookingrule=""day""][value=""" & HttpUtility.JavaScriptStringEncode(Trim(s)) & """]').checked=true;"
                Next

            End If

            sJS += "</script>"

            contentsJSON.InnerHtml = sJS

            lblHidePagesHeading.Style.Item("display") = ""

        End If

        'Close db objects
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Sets a checkbox from a boolean reader column, and a DBNull value leaves it unchecked. For
    ''' the admin group, the box is forced checked and disabled whatever value is stored.
    ''' </summary>
    Sub ShowPermChecked(MyReader As Object, permName As String, obj As System.Web.UI.HtmlControls.HtmlInputCheckBox)

        If IsDBNull(MyReader.Item(permName)) = True Then
            obj.Checked = False
        Else
            obj.Checked = MyReader.Item(permName)
        End If

        If LCase("" & MyReader.Item("Security Group")) = "admin" Then
            obj.Checked = True
            obj.Disabled = True
        End If

    End Sub


    ''' <summary>
    ''' Saves the posted group. A new group is inserted when no id is sent, and an existing one is
    ''' updated otherwise. For an insert, the new id is written back as the whole response.
    ''' </summary>
    Sub SaveGroup()

        Dim myConnection As Object
        Dim myCommand As Object
        Dim mydatareader As Object

        Dim sSQL As String

        Dim sNewGroupID As String

        'Get variable for root (contains links between websites on same server)
        Dim myroot = _Misc.GetRoot_FromEngine(Request)

        'Get the project name
        Dim sproject As String = Request.Form.Item("projectname")

        Dim sError As String = ""

        Dim sGroupID As String, sGroupName As String, sHiddenPages As String, sPerms As String
        Dim sBookingAllowedDays As String, sBookingMaxAdvanceDays As String, sBookingMaxActive As String, sProtectFromSync As String

        sGroupID = Request.Form.Item("securitygroupid")
        sGroupName = Request.Form.Item("securitygroupname")
        ' Decode URL-encoded Unicode characters (e.g. %e9 -> é) sent by the client
        sGroupName = HttpUtility.UrlDecode(sGroupName)
        sHiddenPages = Request.Form.Item("hidepages")
        ' The permissions are read through Request.Unvalidated, so ASP.NET request validation is
        ' not applied to this field. The other form fields are still validated.
        sPerms = Request.Unvalidated.Form.Item("permissions")
        sBookingAllowedDays = If(Request.Form.Item("bookingalloweddays"), "")

        sBookingMaxAdvanceDays = If(Request.Form.Item("bookingmaxadvancedays"), "")
        sBookingMaxActive = If(Request.Form.Item("bookingmaxactive"), "")
        ' "true" in any case is stored as "true". Anything else, including a missing field, is
        ' stored as "".
        sProtectFromSync = If(LCase(Request.Form.Item("protectfromsync") & "") = "true", "true", "")

        ' Check project not locked
        If _Misc.GetLockMsg(myroot, sproject) <> "" Then Exit Sub

        'Create connection
        myConnection = Nothing

        'Open connection to db
        _Misc.opendb(myConnection, myroot, sproject)

        'Check name is OK
        sError = _Misc.ValidateName(sGroupName, "group name")

        ' The duplicate check runs only when the name passes validation.
        If sError = "" Then

            'Check not already exists
            sSQL = "Select * from [_SecurityGroups] where [security group] = @groupname"
            myCommand = myConnection.CreateCommand
            myCommand.CommandText = sSQL
            myCommand.Parameters.AddWithValue("@groupname", Trim(sGroupName))

            mydatareader = myCommand.ExecuteReader

            If mydatareader.Read = True Then

                ' A row with the same name conflicts when creating a group (empty id) or when its
                ' id differs from the one being edited. Ids are compared case-insensitively, so
                ' saving a group under its own current name passes.
                If sGroupID = "" Or UCase(sGroupID) <> UCase(mydatareader.Item("securityGroup_id")) Then
                    'A different column has the same name
                    sError = "The security group '" & sGroupName & "' already exists."
                End If

            End If

            mydatareader.Close()
            myCommand.Dispose()

        End If

        ' The error is returned as plain text beginning "Error: ". The connection is closed before
        ' Response.End stops the request.
        If sError <> "" Then
            Response.Clear()
            Response.Write("Error: " & sError)
            myConnection.Close()
            Response.End()
            Exit Sub
        End If

        ' The new id comes from _Misc.GetUniqueID and is written into the SQL text. Every posted
        ' value goes in through a parameter.
        If sGroupID = "" Then
            sNewGroupID = _Misc.GetUniqueID
            sSQL = ""
            sSQL += "INSERT INTO [_SecurityGroups] ("
            sSQL += "[securityGroup_id],"
            sSQL += "[security group],"
            sSQL += "[permissions],"
            sSQL += "[Hidden Pages],"
            sSQL += "[Booking_Allowed_Days],"
            sSQL += "[Booking_Max_Advance_Days],"
            sSQL += "[Booking_Max_Active],"
            sSQL += "[protect_from_sync]"
            sSQL += ") SELECT "
            sSQL += "'" & sNewGroupID & "',"
            sSQL += "@groupname, "
            sSQL += "@permissions, "
            sSQL += "@hidepages, "
            sSQL += "@bookingalloweddays, "
            sSQL += "@bookingmaxadvancedays, "
            sSQL += "@bookingmaxactive, "
            sSQL += "@protectfromsync"
            ' The action is logged before the INSERT runs, and the same applies to the UPDATE
            ' branch.
            _Misc.RecordAction(sproject, myConnection, "Add Security Group", "Security Group Added: '" & sGroupName & "'", Request, Session)
        Else
            sSQL = "UPDATE [_SecurityGroups] SET "
            sSQL += "[security group] = @groupname, "
            sSQL += "[permissions] = @permissions, "
            sSQL += "[Hidden Pages] = @hidepages, "
            sSQL += "[Booking_Allowed_Days] = @bookingalloweddays, "
            sSQL += "[Booking_Max_Advance_Days] = @bookingmaxadvancedays, "
            sSQL += "[Booking_Max_Active] = @bookingmaxactive, "
            sSQL += "[protect_from_sync] = @protectfromsync"
            sSQL += " WHERE [securityGroup_id] = @groupid"
            _Misc.RecordAction(sproject, myConnection, "Edit Security Group", "Security Group Edited: '" & sGroupName & "'", Request, Session)
        End If

        myCommand = myConnection.CreateCommand
        myCommand.CommandText = sSQL
        myCommand.Parameters.AddWithValue("@groupname", sGroupName)
        myCommand.Parameters.AddWithValue("@permissions", sPerms)
        myCommand.Parameters.AddWithValue("@hidepages", sHiddenPages)
        myCommand.Parameters.AddWithValue("@bookingalloweddays", sBookingAllowedDays)
        myCommand.Parameters.AddWithValue("@bookingmaxadvancedays", sBookingMaxAdvanceDays)
        myCommand.Parameters.AddWithValue("@bookingmaxactive", sBookingMaxActive)
        myCommand.Parameters.AddWithValue("@protectfromsync", sProtectFromSync)
        ' @groupid is added only for updates, because the INSERT text has no such placeholder.
        If sGroupID <> "" Then myCommand.Parameters.AddWithValue("@groupid", sGroupID)

        myCommand.ExecuteNonQuery()

        myCommand.Dispose()

        'Close db objects
        myConnection.Close()

        ' Only inserts write a response here, and its body is the new id.
        If sGroupID = "" Then
            Response.Clear()
            Response.Write(sNewGroupID)
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Deletes the group whose id is posted. Nothing happens when the project is locked or the id
    ''' is blank. The row is handed to the recycle bin before it is removed, and the posted name is
    ''' used only for the log entry.
    ''' </summary>
    Sub DeleteGroup()

        Dim myConnection As Object
        Dim myCommand As Object

        Dim sSQL As String

        'Get variable for root (contains links between websites on same server)
        Dim myroot = _Misc.GetRoot_FromEngine(Request)

        'Get the project name
        Dim sproject As String = Request.Form.Item("projectname")

        Dim sGroupID As String = Request.Form.Item("securitygroupid")
        Dim sGroupName As String = Request.Form.Item("securitygroupname")

        ' Check project not locked
        If _Misc.GetLockMsg(myroot, sproject) <> "" Then Exit Sub

        ' Check blank
        If Trim(sGroupID) = "" Then Exit Sub

        'Create connection
        myConnection = Nothing

        'Open connection to db
        _Misc.opendb(myConnection, myroot, sproject)

        ' Move to the recycle bin
        _RecycleBin.MoveToRecycleBin(myroot, sproject, "securitygroup", sGroupID, myConnection, Request, Session)

        'Delete record
        sSQL = "DELETE FROM [_SecurityGroups] WHERE [SecurityGroup_id] = @groupid"
        ' The DELETE comes after the recycle-bin call, so the row still exists while that call
        ' runs.
        myCommand = myConnection.CreateCommand
        myCommand.CommandText = sSQL
        myCommand.Parameters.AddWithValue("@groupid", sGroupID)
        myCommand.ExecuteNonQuery()
        myCommand.Dispose()

        myCommand.Dispose()

        ' The log entry uses the name the client posted, not a value read from the database.
        _Misc.RecordAction(sproject, myConnection, "Delete Security Group", "Security Group Delete: '" & sGroupName & "'", Request, Session)

        'Close db objects
        myConnection.Close()

    End Sub

End Class
