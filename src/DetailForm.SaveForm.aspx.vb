' SaveDetailForm reads a posted JSON payload of three parallel arrays (fieldname, fieldvalue,
' fieldtype), runs access checks and field filtering for each form type, then builds and runs a
' parameterized INSERT or UPDATE through GetSaveField. The JSON arrays are shared mutable state:
' the editprofile, move and booking branches remove or inject entries before ValidateFieldValues
' and the save loop read them, so those checks must run first. After the write, follow-up steps
' run for particular form types: a default security group for new employees, a desk-change log,
' calendar files for bookings, an audit record, a supervisor key reset, move approver notification
' and notification clearing. The reply is plain text, either the accumulated message or an "Error:
' ..." string from an early exit. The Finally block closes the connection on every path inside the
' Try.
Imports System.DirectoryServices
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Public Sub SaveDetailForm()
        Dim cn As Object
        Dim strUpdateFields As String = ""
        Dim strFieldNames As String = ""
        Dim strFieldValues As String = ""
        Dim saveCmd As Object
        Dim i As Integer
        Dim field_name As String, field_value2 As String
        Dim boo_FloorChanged As Boolean = False
        Dim oldLocation As String = ""
        Dim oldDeskid As String = ""
        Dim message As String = ""
        Dim boo_SupervisorChanged As Boolean = False

        ' Request.Unvalidated skips ASP.NET request validation, so values containing markup can be
        ' posted. The value is URL-decoded before it is parsed.
        Dim jsonString As String = HttpUtility.UrlDecode(Request.Unvalidated.Form("json"))
        Dim JSONsettings = New JsonSerializerSettings()
        ' DateParseHandling.None keeps date-like strings as plain strings, so later code gets the
        ' text exactly as posted instead of a DateTime re-rendered by the server culture.
        JSONsettings.DateParseHandling = DateParseHandling.None
        ' DeserializeObject returns Object here, so jsonObject("fieldname") and the .value and
        ' .count calls below rely on late binding against the underlying JObject.
        Dim jsonObject = JsonConvert.DeserializeObject(jsonString, JSONsettings)

        Dim serverRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")
        Dim recid As String = Request.Form("recid")
        Dim mode As String = Request.Form("mode")
        Dim formtype As String = Request.Form("formtype")

        ' Nothing is saved or written to the response while GetLockMsg reports a non-empty lock
        ' message for the project.
        If _Misc.GetLockMsg(serverRoot, projectname) = "" Then
            ' Every INSERT and UPDATE below keys on recid, so a blank id exits before a connection
            ' is opened.
            If Trim(recid) = "" Then Exit Sub

            _Misc.opendb(cn, serverRoot, projectname)
            Try

            ' Profile edits are limited to employee forms that CanEditProfile approves for this
            ' recid, and only the fields from GetEditProfileFieldNames survive.
            If LCase(mode) = "editprofile" Then
                If formtype <> "employee" OrElse Not CanEditProfile(projectname, recid, cn) Then
                    cn.Close()
                    Response.Clear()
                    Response.Write("Error: Access Denied")
                    Response.End()
                    Exit Sub
                End If

                Dim editableFields = GetEditProfileFieldNames(projectname, cn)
                Dim editFieldNames = CType(jsonObject("fieldname"), JArray)
                Dim editFieldValues = CType(jsonObject("fieldvalue"), JArray)
                Dim editFieldTypes = CType(jsonObject("fieldtype"), JArray)
                ' The loop runs backwards so that RemoveAt does not shift entries it has not
                ' visited yet. Example: names [a,b,c] with b not editable removes index 1 from all
                ' three arrays, and c stays paired with its own value and type.
                For editIndex = editFieldNames.Count - 1 To 0 Step -1
                    If Not editableFields.Contains(LCase(If(editFieldNames(editIndex).ToString(), ""))) Then
                        editFieldNames.RemoveAt(editIndex)
                        ' Value and type arrays may be shorter than the name array, so removal
                        ' from each is bounded separately.
                        If editIndex < editFieldValues.Count Then editFieldValues.RemoveAt(editIndex)
                        If editIndex < editFieldTypes.Count Then editFieldTypes.RemoveAt(editIndex)
                    End If
                Next
                ' If no editable field is left, an empty reply is sent and nothing is written.
                If editFieldNames.Count = 0 Then
                    cn.Close()
                    Response.Clear()
                    Response.Write("")
                    Response.End()
                    Exit Sub
                End If
            End If

            If formtype = "move" Then
                Dim moveMessage As String = ""
                ' These are references to the same JArrays held by jsonObject, so
                ' RemovePostedField and the Add or assignment calls below change what the save
                ' loop later reads.
                Dim moveFieldNames = CType(jsonObject("fieldname"), JArray)
                Dim moveFieldValues = CType(jsonObject("fieldvalue"), JArray)
                Dim moveFieldTypes = CType(jsonObject("fieldtype"), JArray)
                Dim moveAllowedFields = GetMoveFieldNames(cn)
                For moveFieldIndex = moveFieldNames.Count - 1 To 0 Step -1
                    If Not moveAllowedFields.Contains(LCase(If(moveFieldNames(moveFieldIndex).ToString(), ""))) Then
                        RemovePostedField(jsonObject, moveFieldIndex)
                    End If
                Next
                Dim moveEmployeeIndex = FindPostedField(moveFieldNames, "employee_id")
                ' The value is empty when employee_id was not posted or has no matching value
                ' entry.
                Dim moveEmployeeValue As String = If(moveEmployeeIndex >= 0 AndAlso moveEmployeeIndex < moveFieldValues.Count, If(moveFieldValues(moveEmployeeIndex).ToString(), ""), "")

                If LCase(mode) = "new" Then
                    ' For a new move whose posted employee the current user may not manage, the
                    ' employee is replaced with the signed-in user's own id. Anonymous and
                    ' "public" sessions get no id and are denied.
                    If moveEmployeeValue = "" OrElse Not CanManageMove(projectname, moveEmployeeValue, cn) Then
                        Dim currentUsername As String = "" & Session(projectname & "_username")
                        Dim moveEmployeeID As String = ""
                        If Trim(currentUsername) <> "" AndAlso LCase(currentUsername) <> "public" Then
                            moveEmployeeID = If(_Employee.GetEmpIDFromUsername(currentUsername, cn), "")
                        End If
                        If moveEmployeeID = "" Then
                            moveMessage = "Error: Access Denied"
                        ElseIf moveEmployeeIndex >= 0 Then
                            ' Replacing the value in place keeps the arrays aligned. When the
                            ' field is absent, the entry is appended to all three arrays together.
                            moveFieldValues(moveEmployeeIndex) = New JValue(moveEmployeeID)
                        Else
                            moveFieldNames.Add("employee_id")
                            moveFieldValues.Add(moveEmployeeID)
                            moveFieldTypes.Add("readonly")
                        End If
                    End If
                ElseIf LCase(mode) = "edit" Then
                    Dim existingEmployeeID As String = ""
                    Dim existingMoveStatus As String = ""
                    ' Edits require an existing move record, loaded by GetMoveInfo, whose employee
                    ' the current user may manage.
                    If Not GetMoveInfo(cn, recid, existingEmployeeID, existingMoveStatus) OrElse Not CanManageMove(projectname, existingEmployeeID, cn) Then
                        moveMessage = "Error: Access Denied"
                    ElseIf existingMoveStatus <> "pending" Then
                        For Each protectedField In {"employee_id", "desk_id"}
                            Dim protectedIndex = FindPostedField(moveFieldNames, protectedField)
                            If protectedIndex >= 0 Then RemovePostedField(jsonObject, protectedIndex)
                        Next
                    ElseIf moveEmployeeIndex >= 0 AndAlso moveEmployeeValue <> existingEmployeeID AndAlso Not HasManageMoves(projectname) Then
                        moveMessage = "Error: Access Denied"
                    End If
                Else
                    ' Any mode other than new or edit is denied for moves.
                    moveMessage = "Error: Access Denied"
                End If

                ' Also stops, with an empty reply, when filtering left no fields to save.
                If moveMessage <> "" OrElse moveFieldNames.Count = 0 Then
                    cn.Close()
                    Response.Clear()
                    Response.Write(moveMessage)
                    Response.End()
                    Exit Sub
                End If
            End If

            If formtype = "booking" Then
                ' TryCast yields Nothing when the session entry is missing or of another type,
                ' which is treated as lacking Book_For_Others.
                Dim bookingPermissions As Permissions = TryCast(Session(projectname & "_Permissions"), Permissions)
                Dim bookingPermissionEnabled As Boolean = bookingPermissions IsNot Nothing AndAlso bookingPermissions.Book_For_Others
                Dim bookingMessage As String = ""
                ' Existing bookings need CanChangeBooking regardless of the Book_For_Others
                ' permission.
                If mode <> "new" AndAlso Not CanChangeBooking(projectname, recid, cn) Then
                    bookingMessage = "Error: Access Denied"
                ElseIf Not bookingPermissionEnabled Then
                    Dim signedInEmployeeID As String = SignedInEmpID(projectname, cn)
                    Dim bookingFieldNames = CType(jsonObject("fieldname"), JArray)
                    Dim bookingFieldValues = CType(jsonObject("fieldvalue"), JArray)
                    Dim bookingFieldTypes = CType(jsonObject("fieldtype"), JArray)
                    Dim bookingEmployeeIndex = FindPostedField(bookingFieldNames, "employee_id")
                    ' Without Book_For_Others, the booking is forced onto the signed-in employee.
                    ' On an edit that does not post employee_id, nothing is injected and the
                    ' stored employee is left alone.
                    If signedInEmployeeID = "" Then
                        bookingMessage = "Error: Access Denied"
                    ElseIf bookingEmployeeIndex >= 0 AndAlso bookingEmployeeIndex < bookingFieldValues.Count Then
                        bookingFieldValues(bookingEmployeeIndex) = New JValue(signedInEmployeeID)
                    ElseIf LCase(mode) = "new" Then
                        bookingFieldNames.Add("employee_id")
                        bookingFieldValues.Add(signedInEmployeeID)
                        bookingFieldTypes.Add("readonly")
                    End If
                End If
                If bookingMessage <> "" Then
                    cn.Close()
                    Response.Clear()
                    Response.Write(bookingMessage)
                    Response.End()
                    Exit Sub
                End If
            End If

            Dim supervisorValue As String
            Dim supervisorChangedMessage As String

            If formtype = "employee" Then
                ' Supervisor checks run only when sys_supervisor_id was posted with a value. A
                ' blank value passes every check, so the supervisor can be cleared.
                Dim supervisorFieldIndex = FindPostedField(jsonObject("fieldname"), "sys_supervisor_id")
                If supervisorFieldIndex >= 0 AndAlso supervisorFieldIndex < jsonObject("fieldvalue").Count Then
                    supervisorValue = Trim(If(jsonObject("fieldvalue")(supervisorFieldIndex).ToString(), ""))
                    supervisorChangedMessage = ""
                    ' The self-supervision test ignores case, so "E01" and "e01" count as the same
                    ' id.
                    If supervisorValue <> "" AndAlso String.Equals(supervisorValue, recid, StringComparison.OrdinalIgnoreCase) Then
                        supervisorChangedMessage = "Error: An employee can't be their own supervisor."
                    ElseIf supervisorValue <> "" AndAlso Trim(_Employee.GetEmpNameFromID(supervisorValue, cn)) = "" Then
                        supervisorChangedMessage = "Error: The selected supervisor was not found."
                    ElseIf supervisorValue <> "" AndAlso IsPublicAccount(supervisorValue, cn) Then
                        supervisorChangedMessage = "Error: The public account can't be a supervisor."
                    End If
                    If supervisorChangedMessage <> "" Then
                        cn.Close()
                        Response.Clear()
                        Response.Write(supervisorChangedMessage)
                        Response.End()
                        Exit Sub
                    End If
                    ' The flag compares the posted value with the stored supervisor, ignoring
                    ' case. It later triggers clearing of sys_supervisor_src and
                    ' sys_supervisor_key.
                    boo_SupervisorChanged = Not String.Equals(supervisorValue, _Employee.GetSupervisorID(recid, cn), StringComparison.OrdinalIgnoreCase)
                End If
            End If

            If formtype = "booking" Then
                _Asset.DeleteOrphanedBookings(cn)
            End If

            'validate and adjust field values as necessary
            message = ValidateFieldValues(jsonObject, recid, cn, formtype)

            ' oldLocation and oldDeskid are gathered before the UPDATE runs and are passed later
            ' to RecordEmployeeDeskChange.
            If formtype = "employee" Then GetEmpNameAndDeskID(oldLocation, oldDeskid, jsonObject)

            'check if floor changed, if true then reset gps coordinates. this is to determine if a move has occured.
            Dim mySQL3 As String

            'enumerate through all posted fields to build formatted sql query
            saveCmd = cn.CreateCommand
            ' GetSaveField is called with the same index i and appends a bracketed column fragment
            ' and matching parameters for each field to the three strings and to saveCmd.
            For i = 0 To jsonObject("fieldname").count - 1

                'get the fieldname-value
                field_name = jsonObject("fieldname")(i).value
                field_value2 = jsonObject("fieldvalue")(i).value

                'determine if the field is a floor field
                If UCase(field_name) = "FLOOR_ID" Then
                    ' When FLOOR_ID is posted more than once, only the last occurrence decides
                    ' boo_FloorChanged.
                    boo_FloorChanged = CheckFloorChanged(recid, CStr(field_value2), cn, formtype)
                End If

                'build the insert or update string
                GetSaveField(saveCmd, cn, i, formtype, strUpdateFields, strFieldNames, strFieldValues, jsonObject)

                ' "laterr" is a marker left in the SQL fragments when coordinates could not be
                ' generated. It is replaced with 0, but because message is now set, the write
                ' below is skipped.
                If strUpdateFields.IndexOf("laterr") > -1 Or strFieldValues.IndexOf("laterr") > -1 Then
                    message = "Error: Unable to generate latitude and longitude."
                    If Session(projectname & "_Settings").mapkey = "" Then
                        message &= " Enter a valid Google Map key in project settings."
                    End If
                    'remove value and continue
                    strUpdateFields = strUpdateFields.Replace("laterr", "0")
                    strFieldValues = strFieldValues.Replace("laterr", "0")
                End If

            Next


            'remove closing comma from sql statement
            If message = "" Then
                ' Fragments from GetSaveField end with ", ", so the key column is appended last
                ' without a separator. Example: "[name], " plus "[id]" gives "[name], [id]".
                If mode = "new" Then
                    'add additional parameters relative to a new record
                    If formtype = "employee" Then
                        strFieldNames &= "[id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_Employees] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    ElseIf formtype = "asset" Then
                        strFieldNames &= "[asset_id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_Assets] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    ElseIf formtype = "desk" Then
                        strFieldNames &= "[desk_id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_Desks] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    ElseIf formtype = "booking" Then
                        ' The booking also stores the employee's display name, looked up from the
                        ' first employee_id entry in the posted fields.
                        Dim bookingEmployeeID As String = ""
                        For bookingSaveIndex = 0 To jsonObject("fieldname").count - 1
                            If LCase(jsonObject("fieldname")(bookingSaveIndex).value) = "employee_id" Then
                                bookingEmployeeID = jsonObject("fieldvalue")(bookingSaveIndex).value
                                Exit For
                            End If
                        Next
                        If bookingEmployeeID <> "" Then
                            Dim bookingEmployeeName As String = _Employee.GetEmpNameFromID(bookingEmployeeID, cn)
                            strFieldNames &= "[employee_name], "
                            strFieldValues &= "@empname, "
                            saveCmd.Parameters.AddWithValue("@empname", bookingEmployeeName)
                        End If
                        strFieldNames &= "[booking_id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_Bookings] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    ElseIf formtype = "move" Then
                        strFieldNames &= "[move_id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_Moves] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    ElseIf formtype = "request" Then
                        strFieldNames &= "[request_id]"
                        strFieldValues &= "@recid"
                        mySQL3 = "INSERT INTO [_ServiceRequests] (" & strFieldNames & ") VALUES (" & strFieldValues & ")"
                    End If
                    ' @recid is added once and shared by whichever INSERT was chosen. A formtype
                    ' outside the six handled values leaves mySQL3 unassigned.
                    saveCmd.Parameters.AddWithValue("@recid", recid)
                Else
                    ' After a floor change, the plan position and GPS values reset to 0 unless the
                    ' same save already sets them.
                    If boo_FloorChanged Then
                        If InStr(strUpdateFields, "[top]", CompareMethod.Text) = 0 Then strUpdateFields &= "[top]=0, "
                        If InStr(strUpdateFields, "[left]", CompareMethod.Text) = 0 Then strUpdateFields &= "[left]=0, "
                        If InStr(strUpdateFields, "[latitude]", CompareMethod.Text) = 0 Then strUpdateFields &= "[latitude]=0, "
                        If InStr(strUpdateFields, "[longitude]", CompareMethod.Text) = 0 Then strUpdateFields &= "[longitude]=0, "
                    End If
                    ' Drops the trailing ", " from the last fragment. Example: "[a]=@p0, [top]=0,
                    ' " becomes "[a]=@p0, [top]=0".
                    strUpdateFields = Left(strUpdateFields, Len(strUpdateFields) - 2)
                    If formtype = "employee" Then mySQL3 = "UPDATE [_employees] SET " & strUpdateFields & " WHERE [id]=@id"
                    If formtype = "asset" Then mySQL3 = "UPDATE [_assets] SET " & strUpdateFields & " WHERE [asset_id]=@id"
                    If formtype = "desk" Then mySQL3 = "UPDATE [_Desks] SET " & strUpdateFields & " WHERE [desk_id]=@id"
                    If formtype = "booking" Then mySQL3 = "UPDATE [_Bookings] SET " & strUpdateFields & " WHERE [booking_id]=@id"
                    If formtype = "move" Then mySQL3 = "UPDATE [_Moves] SET " & strUpdateFields & " WHERE [move_id]=@id"
                    If formtype = "request" Then mySQL3 = "UPDATE [_ServiceRequests] SET " & strUpdateFields & " WHERE [request_id]=@id"
                    saveCmd.Parameters.AddWithValue("@id", recid)
                End If

                'execute and dispose the command
                saveCmd.CommandText = mySQL3
                saveCmd.ExecuteNonQuery()
                saveCmd.Dispose()

                ' New employees get the "staff" security group when that group exists.
                If mode = "new" AndAlso formtype = "employee" Then
                    Dim newEmpGroupID As String = _Misc.GetGroupIDFromName("staff", cn)
                    If newEmpGroupID <> "" Then
                        Dim seccmd As Object = cn.CreateCommand
                        ' The WHERE clause only fills an empty group, so a group posted with the
                        ' form is kept.
                        seccmd.CommandText = "UPDATE [_Employees] SET [SecurityGroup_id] = @gid WHERE [id] = @eid AND ([SecurityGroup_id] IS NULL OR [SecurityGroup_id] = '')"
                        seccmd.Parameters.AddWithValue("@gid", newEmpGroupID)
                        seccmd.Parameters.AddWithValue("@eid", recid)
                        seccmd.ExecuteNonQuery()
                        seccmd.Dispose()
                    End If
                End If

                'record a log if employee location changed
                If formtype = "employee" Then
                    ' Runs after the write so that the new desk can be compared against the values
                    ' captured before it.
                    _Employee.RecordEmployeeDeskChange(projectname, recid, oldLocation, oldDeskid, cn, Me.Page)
                End If
            End If

            'Add to audit log--------------------------------------------------------------------
            If formtype = "booking" And message = "" Then
                ' Calendar files are rebuilt for the booking's employee and then with an empty
                ' employee id. Any text those calls return becomes the reply.
                message = _Asset.CreateCalendarFile(serverRoot, projectname, _Employee.GetEmpIDFromBookingID(recid, cn), cn, Me.Page, "false")
                message &= _Asset.CreateCalendarFile(serverRoot, projectname, "", cn, Me.Page, "false")
                _Asset.DeleteOldBookings(cn, projectname, Request, Session)
            End If

            ' The audit record is written even when the message blocked the database write.
            _Asset.RecordSaveDetailAction(jsonObject, cn, mode, projectname, formtype, Me.Page, recid)

            ' Clears the supervisor source and key only after a successful save that changed the
            ' supervisor. Errors from this cleanup are swallowed.
            If boo_SupervisorChanged AndAlso message = "" Then
                Try
                    'zero out old sys_supervisor_src and key
                    Dim supervisorCleanupCmd As Object
                    supervisorCleanupCmd = cn.CreateCommand
                    supervisorCleanupCmd.CommandText = "UPDATE [_Employees] SET [sys_supervisor_src] = '', [sys_supervisor_key] = '' WHERE [id] = @id"
                    supervisorCleanupCmd.Parameters.AddWithValue("@id", recid)
                    supervisorCleanupCmd.ExecuteNonQuery()
                    supervisorCleanupCmd.Dispose()
                Catch
                End Try
            End If

            ' Approvers are notified only for new moves that saved without a message.
            If formtype = "move" AndAlso LCase(mode) = "new" AndAlso message = "" Then
                NotifyApproversOfMoveRequest(projectname, cn, recid)
            End If

            If formtype = "employee" Then
                Try
                    ' "true" or "1", in any case, marks all of the employee's unread notifications
                    ' as read. Failures are ignored so that the reply is still sent.
                    Dim suppressNotifications As String = LCase(_Asset.GetJsonFieldValue(jsonObject, "sys_suppressnotifications"))
                    If suppressNotifications = "true" OrElse suppressNotifications = "1" Then
                        Dim notifCmd As Object = cn.CreateCommand
                        notifCmd.CommandText = "UPDATE [_Notifications] SET [is_read] = '1' WHERE [employee_id] = @empid AND [is_read] = '0'"
                        notifCmd.Parameters.AddWithValue("@empid", recid)
                        notifCmd.ExecuteNonQuery()
                        notifCmd.Dispose()
                    End If
                Catch
                End Try
            End If

            ' Response.End ends the request by aborting the thread, so the Finally block still
            ' closes the connection.
            Response.Clear()
            Response.Write(message)
            Response.End()
            Finally
                'close
                cn.Close()
            End Try
        End If

    End Sub


End Class
