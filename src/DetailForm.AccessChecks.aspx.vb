Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System
Imports System.Web.Hosting

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Public Sub DeleteMoves()
        Dim sSQL As String

        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form.Item("projectname")
        Dim svIDs As String = Request.Form.Item("ids")
        ' When the project is locked or no ids were posted, nothing is deleted and no response
        ' text is written here.
        If _Misc.GetLockMsg(sRootPath, sProjectName) = "" AndAlso Trim(svIDs) <> "" Then
            Dim ids As String() = Split(svIDs, ",")

            Dim cn
            _Misc.opendb(cn, sRootPath, sProjectName)

            Dim bHasManagePermission As Boolean = False
            Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
            If sessionPermission IsNot Nothing Then
                bHasManagePermission = sessionPermission.Manage_Moves
            End If

            Dim sSignedInEmpID As String = ""
            If Not bHasManagePermission Then
                sSignedInEmpID = _Employee.GetEmpIDFromUsername(CStr(Session(sProjectName & "_username")), cn)
                ' Without Manage_Moves, ownership is checked against this id. A failed lookup
                ' becomes "" rather than Nothing.
                If sSignedInEmpID Is Nothing Then sSignedInEmpID = ""
            End If

            Dim deletedCount As Integer = 0
            Dim skippedCount As Integer = 0
            ' Only the move ids that can be acted on are counted. Each one is either deleted or
            ' skipped, and blank entries count as neither.
            For i = 0 To UBound(ids) - 1
                If Trim(ids(i)) <> "" Then
                    If bHasManagePermission OrElse IsOwnMove(cn, ids(i), sSignedInEmpID) Then
                        Try
                            ' If copying to the recycle bin fails, the error is swallowed and the
                            ' row below is still deleted.
                            _RecycleBin.MoveToRecycleBin(sRootPath, sProjectName, "move", ids(i), cn, Request, Session)
                        Catch
                        End Try
                        sSQL = "Delete from [_Moves] where move_id = @mid"
                        Dim cmd2 = cn.CreateCommand()
                        cmd2.CommandText = sSQL
                        cmd2.Parameters.AddWithValue("@mid", ids(i))
                        cmd2.ExecuteNonQuery()
                        cmd2.Dispose()
                        deletedCount += 1
                    Else
                        skippedCount += 1
                    End If
                End If
            Next

            ' The connection is closed before Response.End, which aborts the rest of the request.
            cn.Close()

            Dim sResult As String = ""
            ' An empty result means every requested move was deleted. The "Error:" prefix is used
            ' only when every non-blank id was refused.
            If skippedCount > 0 AndAlso deletedCount = 0 Then
                sResult = "Error: You can only delete your own move requests."
            ElseIf skippedCount > 0 Then
                ' For example, 3 deleted and 2 refused gives "...deleted. 2 were skipped."
                sResult = "Only your own move requests were deleted. " & skippedCount & If(skippedCount = 1, " was", " were") & " skipped."
            End If

            Response.Clear()
            Response.Write(sResult)
            Response.End()
        End If

    End Sub

    ' A user holding "Manage_Employees" can edit anyone; otherwise a user can
    ' edit their own profile only when their username maps to the employee
    ' being viewed.
    Public Function CanEditProfile(sProjectName As String, sRecID As String, cn As Object) As Boolean
        Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
        If sessionPermission IsNot Nothing AndAlso sessionPermission.Manage_Employees Then
            Return True
        End If

        Dim sSignedInUsername As String = "" & Session(sProjectName & "_username")
        ' A "public" login is shared, so it never counts as owning a profile.
        If Trim(sSignedInUsername) = "" OrElse LCase(sSignedInUsername) = "public" Then Return False

        Dim sSignedInEmpID As String = _Employee.GetEmpIDFromUsername(sSignedInUsername, cn)
        If sSignedInEmpID Is Nothing Then sSignedInEmpID = ""
        ' Requiring a non-empty id stops an unresolved user from matching an empty record id.
        Return sSignedInEmpID <> "" AndAlso sSignedInEmpID = sRecID
    End Function

    ' Returns the set of _Employees column names the current signed-in user may
    ' see/edit on THIS employee's detail page. Fields marked "Locked" in
    ' _FieldProperties are visible only to users holding "Edit_Locked_Fields".
    ' Fields permanently hidden from this page (e.g. security group) are always
    ' excluded.
    Public Function GetEditProfileFieldNames(sProjectName As String, cn As Object) As HashSet(Of String)
        Dim permitted As New HashSet(Of String)

        Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
        Dim bCanEditLocked As Boolean = (sessionPermission IsNot Nothing AndAlso sessionPermission.Edit_Locked_Fields)

        ' The editprofile flag may be stored as text or as a bit, so both forms are matched.
        Dim sSQL = "SELECT [fieldname], [locked] FROM [_FieldProperties] WHERE [formtype] = 'employee' AND ([editprofile] = 'True' OR [editprofile] = 1)"
        Dim cmd2 = cn.CreateCommand()
        cmd2.CommandText = sSQL
        Dim rs2 = cmd2.ExecuteReader()
        Do While rs2.Read()
            ' Field names are lowercased, so the hidden-field checks and the caller must use
            ' lowercase names.
            Dim sFieldName As String = LCase("" & rs2.Item("fieldname"))

            ' "Locked" as a valid field property.
            Dim bIsLocked As Boolean = False
            If IsDBNull(rs2.Item("locked")) = False Then
                Dim sLocked As String = LCase("" & rs2.Item("locked"))
                ' As with editprofile, a locked value counts when it is "true" or "1" in any case.
                ' NULL means not locked.
                bIsLocked = (sLocked = "true" OrElse sLocked = "1")
            End If

            If bIsLocked AndAlso Not bCanEditLocked Then Continue Do

            ' Permanently hidden from this page.
            If sFieldName = "security group" OrElse sFieldName = "securitygroup_id" OrElse sFieldName = "sys_supervisor_id" Then Continue Do

            ' desk id vs desk name
            If sFieldName = "deskname" Then
                ' The desk and floor are edited through their id columns, so their display-name
                ' fields grant the id instead.
                permitted.Add("desk_id")
            ElseIf sFieldName = "floorname" Then
                permitted.Add("floor_id")
            Else
                permitted.Add(sFieldName)
            End If
        Loop
        rs2.Close()
        cmd2.Dispose()

        Return permitted
    End Function

    ' The id of the currently signed-in user's employee record.
    Public Function SignedInEmpID(sProjectName As String, cn As Object) As String
        Dim sCurrentUsername As String = Trim("" & Session(sProjectName & "_username"))
        If sCurrentUsername = "" Then Return ""
        ' Appending "" turns a Nothing lookup result into "" before Trim.
        Return Trim(_Employee.GetEmpIDFromUsername(sCurrentUsername, cn) & "")
    End Function

    ' Lightweight server-side change booking check (no tab/book details needed).
    Public Function CanChangeBooking(sProjectName As String, sBookingID As String, cn As Object) As Boolean
        Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
        If sessionPermission Is Nothing OrElse Not sessionPermission.Can_Book Then Return False
        ' Booking for others skips the ownership check, but only when Can_Book is also held.
        If sessionPermission.Book_For_Others Then Return True

        Dim sSignedInEmpID As String = SignedInEmpID(sProjectName, cn)
        If sSignedInEmpID = "" OrElse Trim(sBookingID & "") = "" Then Return False

        Dim cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [employee_id] FROM [_Bookings] WHERE [booking_id] = @bid"
        cmd.Parameters.AddWithValue("@bid", sBookingID)
        Dim oOwnerID As Object = cmd.ExecuteScalar
        cmd.Dispose()

        ' When no booking has this id or its owner is NULL, the change is denied.
        If oOwnerID Is Nothing OrElse TypeOf oOwnerID Is DBNull Then Return False
        ' Owner ids are compared trimmed and case-insensitively.
        Return (LCase(Trim("" & oOwnerID)) = LCase(sSignedInEmpID))
    End Function

    Public Sub RequireBookingAccess(sRootPath As String, sProjectName As String, sBookingID As String)
        Dim cn
        _Misc.opendb(cn, sRootPath, sProjectName)
        Dim bAllowed As Boolean = CanChangeBooking(sProjectName, sBookingID, cn)
        ' The connection is closed before a possible Response.End, which ends the request
        ' immediately.
        cn.Close()

        If Not bAllowed Then
            Response.Clear()
            Response.Write("Error: Access Denied")
            Response.End()
        End If
    End Sub

    ' A user can manage a move request if they hold the "Manage_Moves" permission,
    ' OR if they hold "Approve_Team_Moves" (or have it turned on globally) and are
    ' the supervisor of the employee who made the request.
    Public Function CanManageMove(sProjectName As String, sEmpID As String, cn As Object) As Boolean
        Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
        If sessionPermission Is Nothing Then Return False
        If sessionPermission.Manage_Moves Then Return True
        ' The global team-approval setting stands in for the per-user Approve_Team_Moves
        ' permission.
        If Not sessionPermission.Approve_Team_Moves AndAlso Not _Employee.TeamApprovalsEnabled(cn) Then Return False
        Return IsSupervisorOf(sProjectName, sEmpID, cn)
    End Function

    ' The approver of a move: the employee's own supervisor, when that supervisor
    ' is able to approve it; otherwise empty.
    Public Function GetMoveApproverID(cn As Object, sEmpID As String) As String
        Dim sSupervisorID As String = _Employee.GetSupervisorID(sEmpID, cn)
        ' An employee recorded as their own supervisor has no approver, so the request goes to the
        ' fallback approvers.
        If sSupervisorID = "" OrElse String.Equals(sSupervisorID, sEmpID, StringComparison.OrdinalIgnoreCase) Then Return ""
        ' A supervisor who cannot approve yields "", which also routes the request to the
        ' fallbacks.
        Return If(_Employee.SupervisorCanApprove(cn, sSupervisorID), sSupervisorID, "")
    End Function

    ' Notifies whoever can action a move request: the requester's supervisor, or
    ' (where no supervisor can approve it) the move fallback approvers. The
    ' signed-in user is never notified, nor is the requester among the fallback
    ' approvers.
    Public Sub NotifyApproversOfMoveRequest(sProjectName As String, cn As Object, sMoveID As String)
        ' Any failure here is swallowed, so a notification error never breaks the move request
        ' itself.
        Try
            Dim sRequesterEmpID As String = ""
            Dim sMoveStatus As String = ""
            ' When the move is missing or has no requester, nobody is notified.
            If Not GetMoveInfo(cn, sMoveID, sRequesterEmpID, sMoveStatus) OrElse sRequesterEmpID = "" Then Return

            Dim sUsername As String = "" & Session(sProjectName & "_username")
            ' With no username the decider id is "", and the decider checks below then match only
            ' an empty id.
            Dim sDeciderEmpID As String = If(Trim(sUsername) <> "", _Employee.GetEmpIDFromUsername(sUsername, cn) & "", "")

            Dim sDeskID As String = ""
            Dim cmd2 = cn.CreateCommand()
            cmd2.CommandText = "SELECT [desk_id] FROM [_Moves] WHERE [move_id] = @mid"
            cmd2.Parameters.AddWithValue("@mid", sMoveID)
            Dim oDeskID As Object = cmd2.ExecuteScalar
            cmd2.Dispose()
            ' If the move has no desk, the id stays "" and the message omits the destination.
            If oDeskID IsNot Nothing AndAlso TypeOf oDeskID IsNot DBNull Then sDeskID = "" & oDeskID

            Dim sEmployeeName As String = Trim(_Employee.GetEmpNameFromID(sRequesterEmpID, cn))
            Dim sDeskName As String = Trim(_Asset.GetDeskNameFromID(cn, sDeskID))
            ' This reads, for example, "<name> requested a move to <desk>." With neither known it
            ' reads "An employee requested a move."
            Dim sMessage As String = If(sEmployeeName = "", "An employee", sEmployeeName) & " requested a move" & If(sDeskName = "", "", " to " & sDeskName) & "."

            Dim approverEmpID As String = GetMoveApproverID(cn, sRequesterEmpID)

            Dim sTitle As String = "Move Requested"
            If approverEmpID <> "" Then
                ' A supervisor can approve it: notify them alone (the fallback
                ' approvers are deliberately skipped - they only hear about it if
                ' no supervisor can action it).
                If String.Equals(approverEmpID, sDeciderEmpID, StringComparison.OrdinalIgnoreCase) Then Return
                ' The supervisor gets the "waiting for your approval" wording. The fallbacks get a
                ' separate wording below.
                _Misc.CreateNotification(sProjectName, cn, Session, approverEmpID, "move_requested", sTitle, sMessage & " It is waiting for your approval.", "move", sMoveID)
            Else
                ' No supervisor can approve it: escalate to the move fallback approvers.
                For Each sFallbackID In _Employee.GetMoveFallbackApproverIDs(cn)
                    ' The person acting on the request is not told about it.
                    If String.Equals(sFallbackID, sDeciderEmpID, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Requesters who are fallback approvers themselves are not asked to approve
                    ' their own move.
                    If String.Equals(sFallbackID, sRequesterEmpID, StringComparison.OrdinalIgnoreCase) Then Continue For
                    _Misc.CreateNotification(sProjectName, cn, Session, sFallbackID, "move_requested", sTitle, sMessage & " No supervisor can approve it, so it is waiting for you.", "move", sMoveID)
                Next
            End If
        Catch
        End Try
    End Sub

    ' Text recording WHO approved or denied a move request, woven into the
    ' notification message. Empty when the decider can't be resolved to an
    ' employee, so the message still reads cleanly.
    Public Function MoveDeciderSuffix(sProjectName As String, cn As Object) As String
        Try
            Dim sUsername As String = "" & Session(sProjectName & "_username")
            ' A "public" or empty login has no decider name to report.
            If Trim(sUsername) = "" OrElse LCase(sUsername) = "public" Then Return ""
            ' Appending "" keeps a Nothing id from reaching the name lookup.
            Dim sEmployeeName As String = Trim(_Employee.GetEmpNameFromID(_Employee.GetEmpIDFromUsername(sUsername, cn) & "", cn))
            Return If(sEmployeeName = "", "", " by " & sEmployeeName)
        Catch
            Return ""
        End Try
    End Function

    ' True when the employee's linked login account is a "public" account, meaning
    ' they cannot sign in and perform their own actions.
    Public Function IsPublicAccount(sEmpID As String, cn As Object) As Boolean
        Try
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [username] FROM [_Employees] WHERE [id] = @id"
            cmd.Parameters.AddWithValue("@id", sEmpID)
            Dim oUsername = cmd.ExecuteScalar
            cmd.Dispose()
            ' The username is matched trimmed and case-insensitively. A missing row or a NULL
            ' username counts as not public.
            Return oUsername IsNot Nothing AndAlso Not (TypeOf oUsername Is DBNull) AndAlso LCase(Trim("" & oUsername)) = "public"
        Catch
            ' A lookup failure is treated as not public.
            Return False
        End Try
    End Function

    ' Lightweight server-side manage move check (no sub-page data needed).
    Public Function HasManageMoves(sProjectName As String) As Boolean
        Dim sessionPermission As Permissions = TryCast(Session(sProjectName & "_Permissions"), Permissions)
        Return sessionPermission IsNot Nothing AndAlso sessionPermission.Manage_Moves
    End Function

    ' True when the signed-in user is the designated supervisor of the given employee.
    Public Function IsSupervisorOf(sProjectName As String, sEmpID As String, cn As Object) As Boolean
        If Trim(sEmpID) = "" Then Return False
        Dim sCurrentUsername As String = "" & Session(sProjectName & "_username")
        If Trim(sCurrentUsername) = "" OrElse LCase(sCurrentUsername) = "public" Then Return False
        Dim sCurrentEmpID As String = _Employee.GetEmpIDFromUsername(sCurrentUsername, cn) & ""
        ' Users are never the supervisor of themselves, even if the record says so.
        If sCurrentEmpID = "" OrElse String.Equals(sCurrentEmpID, sEmpID, StringComparison.OrdinalIgnoreCase) Then Return False
        ' Supervisor ids are compared case-insensitively.
        Return String.Equals(_Employee.GetSupervisorID(sEmpID, cn), sCurrentEmpID, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Gets a move's owner (employee) and status. Returns False if the move
    ' doesn't exist.
    Public Function GetMoveInfo(cn As Object, sMoveID As String, ByRef sEmpID As String, ByRef sStatus As String) As Boolean
        ' The out values are reset first, so a not-found result never leaves stale values behind.
        sEmpID = ""
        sStatus = ""
        If Trim(sMoveID) = "" Then Return False
        Dim bFound As Boolean = False
        Dim cmd2 = cn.CreateCommand
        cmd2.CommandText = "SELECT employee_id, status FROM [_Moves] WHERE move_id = @mid"
        cmd2.Parameters.AddWithValue("@mid", sMoveID)
        Dim rs2 = cmd2.ExecuteReader
        ' Only the first matching row is read.
        If rs2.Read = True Then
            bFound = True
            sEmpID = "" & rs2.Item("employee_id")
            ' The status is returned trimmed and lowercased, so callers must compare it against
            ' lowercase values.
            sStatus = LCase(Trim("" & rs2.Item("status")))
        End If
        rs2.Close()
        cmd2.Dispose()
        Return bFound
    End Function


End Class
