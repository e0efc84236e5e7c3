' Builds the detail-form HTML for one record of a posted form type (employee, asset, desk,
' booking, move or request) in a posted mode such as live, edit, editprofile or new. Session
' permissions are checked first, then a database connection is opened and mode-specific access
' checks run before the record's query executes. The field list from GetFieldsArray is walked
' against the open reader's current row, with helper methods rendering each field and extra
' sections and buttons per type and mode. The reader and connection stay open through all of these
' helpers and are closed only after the HTML is written into divDetailFormFields.
Imports System.Drawing
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json.Linq
Imports ObbeLia.Startup

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads projectname, id, parm3 (the mode) and boxtype (the form type) from the posted form,
    ''' and returns nothing: its output goes into page controls or straight to the response.
    ''' </summary>
    Public Sub LoadDetailForm()
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")
        Dim recid As String = Request.Form("id")
        Dim recmode As String = Request.Form("parm3")
        Dim formtype As String = Request.Form("boxtype")
        Dim fieldsarray As List(Of String()) = New List(Of String())
        Dim FieldName As String
        Dim FieldData As Object
        Dim sSQL As String
        Dim html As String = ""
        Dim customhtml As String = ""
        Dim clientid As String = ""
        Dim haspicture As Boolean = False
        Dim category As String = ""
        ' These are declared as Object, so calls such as cn.Close, cmd.Parameters and
        ' objReader.Item are late-bound and resolved at run time.
        Dim cn As Object, cmd As Object, objReader As Object
        Dim bFullWidth As Boolean = False
        Dim sAccessDeniedHTML As String = ""

        'CHECK PERMISSIONS
        If recmode = "new" Or recmode = "edit" Then
            ' Permission checks only run for new and edit, so live and editprofile requests pass
            ' this block. Every failing check sets the same message, so any one of them denies
            ' access. Move edits are not blocked here; they are checked later against the move's
            ' employee.
            If formtype = "employee" And Session(projectname & "_Permissions").Manage_Employees = False Then
                sAccessDeniedHTML = "Access Denied"
            End If
            If formtype = "asset" And Session(projectname & "_Permissions").Manage_Assets = False Then
                sAccessDeniedHTML = "Access Denied"
            End If
            If formtype = "desk" And Session(projectname & "_Permissions").Manage_Desks = False Then
                sAccessDeniedHTML = "Access Denied"
            End If
            If formtype = "booking" And Session(projectname & "_Permissions").Can_Book = False Then
                sAccessDeniedHTML = "Access Denied"
            End If
            If formtype = "move" And recmode = "new" And Session(projectname & "_Permissions").Request_Move = False Then
                sAccessDeniedHTML = "Access Denied"
            End If
        End If

        ' Denial happens before opendb runs, so there is no connection to close on this path.
        If sAccessDeniedHTML <> "" Then
            Response.Clear()
            Response.Write(sAccessDeniedHTML)
            Response.End()
            Return
        End If

        ' From here on, every early exit must close cn, as the branches below do.
        _Misc.opendb(cn, root, projectname)


        'CHECK EDIT PROFILE
        If recmode = "editprofile" Then
            ' OrElse short-circuits, so CanEditProfile is called only for employee forms. Any
            ' other form type in editprofile mode is denied outright.
            If formtype <> "employee" OrElse CanEditProfile(projectname, recid, cn) = False Then
                cn.Close()
                Response.Clear()
                Response.Write("Access Denied")
                Response.End()
                Exit Sub
            End If
        End If

        ' CHECK MANAGE MOVES
        If formtype = "move" AndAlso recmode = "edit" Then
            Dim strMove_EmployeeID As String = ""
            Dim strMove_ID As String = ""
            ' If GetMoveInfo returns False, OrElse skips CanManageMove and the request is denied.
            ' Otherwise CanManageMove checks the strMove_EmployeeID variable that was passed to
            ' GetMoveInfo.
            If GetMoveInfo(cn, recid, strMove_EmployeeID, strMove_ID) = False OrElse CanManageMove(projectname, strMove_EmployeeID, cn) = False Then
                cn.Close()
                Response.Clear()
                Response.Write("Access Denied")
                Response.End()
                Exit Sub
            End If

        End If

        ' These attributes expose the record id, mode and form type on the body element for
        ' client-side script.
        divDetailFormBody.Attributes("recid") = recid
        divDetailFormBody.Attributes("recmode") = recmode
        divDetailFormBody.Attributes("formtype") = formtype

        ' A mode outside live, edit, editprofile and new leaves the field container's class and
        ' the scripts untouched. JavaScriptStringEncode keeps recid valid inside the single-quoted
        ' script arguments.
        If recmode = "live" Then
            divDetailFormFields.Attributes("class") = "DetailFormFields_Live"
        ElseIf recmode = "edit" Or recmode = "editprofile" Or recmode = "new" Then
            divDetailFormFields.Attributes("class") = "DetailFormFields_Edit"
            DetailFormScripts.InnerHtml = "<script>EnableDetailFormCalendars('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "'); HideFieldsForCategory('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "')</script>"
        End If

        ' Each fieldsarray entry is a string array. Index 0 is the field name, index 1 the field
        ' data, and index 5 is read as a Boolean for pictures below.
        GetFieldsArray(cn, recid, formtype, recmode, fieldsarray, projectname)

        ' For new records the WHERE clause is omitted, so the query is unfiltered and no @recid
        ' parameter is added. If the form type matches no branch, sSQL stays unassigned.
        If formtype = "employee" Then
            sSQL = "SELECT _Floors.FloorName, _SecurityGroups.[Security Group], _Desks.deskname, _Employees.* FROM _Employees LEFT OUTER JOIN _SecurityGroups ON _Employees.SecurityGroup_id = _SecurityGroups.SecurityGroup_id LEFT OUTER JOIN _Floors ON _Employees.Floor_Id = _Floors.floor_id LEFT OUTER JOIN _Desks ON _Employees.Desk_id = _Desks.desk_id"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _Employees.Id = @recid"
        ElseIf formtype = "asset" Then
            sSQL = "SELECT _Floors.FloorName, _Assets.* FROM  _assets LEFT OUTER JOIN _Floors ON _assets.floor_id = _Floors.floor_id"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _Assets.asset_Id = @recid"
        ElseIf formtype = "desk" Then
            sSQL = "SELECT _Floors.FloorName, _Desks.* FROM  _desks LEFT OUTER JOIN _Floors ON _desks.floor_id = _Floors.floor_id"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _Desks.desk_id = @recid"
        ElseIf formtype = "booking" Then
            sSQL = "SELECT _Employees.firstname, _Employees.lastname, _Employees.Username, _Bookings.* FROM _Bookings LEFT JOIN _Employees ON _Bookings.employee_id = _Employees.Id"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _Bookings.booking_id = @recid"
        ElseIf formtype = "move" Then
            sSQL = "SELECT * FROM  _Moves"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _Moves.move_Id = @recid"
        ElseIf formtype = "request" Then
            sSQL = "SELECT * FROM  _ServiceRequests"
            If recmode <> "new" Then sSQL = sSQL & " WHERE _ServiceRequests.request_Id = @recid"
        End If

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        If recmode <> "new" Then
            cmd.Parameters.AddWithValue("@recid", recid)
        End If
        objReader = cmd.ExecuteReader

        ' Concatenating with "" turns a DBNull category into an empty string. customhtml and
        ' clientid start empty and are only passed to GetCustomHTML in live mode. They are later
        ' used by the CUSTOM HTML field and ShowField.
        If objReader.Read = True Then
            category = "" & objReader.Item("category")
            If recmode = "live" Then
                GetCustomHTML(objReader, cn, formtype, customhtml, clientid, LCase(category))
            End If
        Else
            ' A missing row is an error only for existing records. In new mode, an empty result
            ' falls through and the fields render without a row.
            If recmode <> "new" Then
                objReader.Close()
                cmd.Dispose()
                cn.Close()
                divDetailFormFields.InnerHtml = ("<div style='padding:20px;color:#a8b8c8;'>Record not found.</div>")
                Exit Sub
            End If

        End If

        'GET HTML FOR EACH FIELD.
        If Trim(category) = "" Then category = "-blank-"
        ' A blank category has already become "-blank-" so ShowField always receives a non-empty
        ' category. Rendering is chosen by field name first, then by mode. For example, an entry
        ' ("Picture", …, "True" at index 5) sets both haspicture and bFullWidth.
        For i As Integer = 0 To fieldsarray.Count - 1
            FieldName = fieldsarray.Item(i)(0)
            FieldData = fieldsarray.Item(i)(1)
            'Show field if not set to "Never Show"
            If ShowField(objReader, fieldsarray.Item(i), recmode, formtype, clientid, category) = True Then
                If UCase(FieldName) = "PICTURE" Then
                    html = html & GetDetailFormPicture(fieldsarray.Item(i), formtype, recmode, objReader, root, projectname)
                    haspicture = True
                    If CBool(fieldsarray(i)(5)) = True Then bFullWidth = True
                ElseIf UCase(FieldName) = "CUSTOM HTML" Then
                    html = html & customhtml
                ElseIf recmode = "live" Then
                    html = html & GetField_Live(recid, fieldsarray.Item(i), objReader, customhtml, formtype, cn, projectname)
                ElseIf recmode = "edit" Or recmode = "editprofile" Or recmode = "new" Then
                    html = html & GetField_Edit(fieldsarray.Item(i), recid, formtype, recmode, root, projectname, objReader, cn)
                End If
            End If
        Next

        ' The Teams presence section needs a live employee form and a teamspresence setting equal
        ' to "true" in any letter case. The azurecloud setting is passed lowercased.
        If formtype = "employee" AndAlso recmode = "live" AndAlso LCase("" & Session(projectname & "_Settings").teamspresence) = "true" Then
            html = html & GetTeamsPresenceSection(objReader, LCase("" & Session(projectname & "_Settings").azurecloud))
        End If

        ' This must run after the field loop, because haspicture and bFullWidth are only known
        ' once every field has been rendered.
        ShowHideDetailButtons(projectname, recmode, haspicture, bFullWidth, recid, formtype, objReader, cn)

        If LCase(formtype) = "booking" Then
            If recmode = "new" Then
                ' parm4 carries an optional desk id; If() yields "" when it was not posted, which
                ' skips the upcoming-bookings list.
                Dim strDeskID As String = If(Request.Form("parm4"), "")
                If strDeskID <> "" Then html &= GetUpcomingBookingsForDesk(strDeskID, cn, projectname)
                html = html & "<div class=""BookingFormButton"" onclick=""SaveDetailForm('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "','new','booking')"">Book</div>"
            End If
            ' Every non-live booking form gets the calendar script, not only new ones.
            If recmode <> "live" Then html = html & "<script>EnableBookingFormCalendar('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "')</script>"
        End If

        If LCase(formtype) = "move" Then
            If recmode = "new" Then
                html = html & "<button type=""button"" class=""btn btn-primary RequestMoveSubmit"" onclick=""SaveDetailForm('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(recmode) & "','move')"">Submit</button>"
            End If
            ' A pending move shows who it is waiting for. The approver's name is HTML-encoded,
            ' while the fallback text is a fixed literal. An empty approver id skips the name
            ' lookup entirely.
            If recmode = "live" AndAlso LCase(Trim("" & objReader("status"))) = "pending" Then
                Dim strApproverID As String = GetMoveApproverID(cn, "" & objReader("employee_id"))
                Dim strApprover As String = If(strApproverID = "", "", Trim(_Employee.GetEmpNameFromID(strApproverID, cn)))
                Dim waitingForRawHTML As String = If(strApprover = "", "Facilities (Manage Moves)", System.Web.HttpUtility.HtmlEncode(strApprover))
                html &= "<div class=""fieldrow text"">" &
                                 "<div class=""fldLabel"">Waiting for</div>" &
                                 "<div id=""movewaitingfor"" class=""fldValue nodrag"">" & waitingForRawHTML & "</div>" &
                                 "</div>"
            End If

            ' Approve and Deny appear for any non-complete status (compared lowercased) when the
            ' viewer can manage moves for the move's employee.
            If recmode = "live" AndAlso CanManageMove(projectname, "" & objReader("employee_id"), cn) AndAlso LCase("" & objReader("status")) <> "complete" Then
                html = html & "<div style=""text-align:center;padding-top:10px;padding-bottom:20px;"">" &
                                "<button  type=""button"" class=""btn btn-secondary"" style=""width:110px;""  onclick=""ApproveMove('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "')"">Approve</button>" &
                                "<button type=""button"" class=""btn btn-secondary"" style=""width:110px;margin-left:5px;""  onclick=""DenyMove('" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "')"">Deny</button>" &
                            "</div>"

            End If
        End If

        If (recmode = "edit") Or recmode = "new" Then
            ' The Edit Fields link needs the Edit_Fields permission and an edition other than
            ' STANDARD EDITION, compared in upper case.
            If Session(projectname & "_Permissions").Edit_Fields = True And UCase(Me.Page.Session("appedition")) <> "STANDARD EDITION" Then
                html = html & "<div class=""EditFieldsLink"" onclick=""LoadAjaxForm('loadfieldlist', 'FieldList.aspx', '" & System.Web.HttpUtility.JavaScriptStringEncode(formtype) & "fields', 'editfields','" & System.Web.HttpUtility.JavaScriptStringEncode(formtype) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(recid) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(recmode) & "','', '');"">Edit Fields</div><br/><br/>"
            End If
        End If

        ' Live employee forms also list the employee's recurring desk bookings and assigned
        ' assets, appended in that order.
        If recmode = "live" And LCase(formtype) = "employee" Then
            'get assigned booked desks.
            html = html & DisplayEmpRecurringBookings(recid, cn)

            'get assigned assets
            html = html & DisplayAssignedAssets(recid, cn)
        End If

        ' Service requests are listed only for live employee, desk and asset forms.
        If recmode = "live" AndAlso ((formtype = "employee") Or (formtype = "desk") Or formtype = "asset") Then
            html = html & DisplayServiceRequests(recid, formtype, cn)
        End If

        ' The reader has stayed open until here because the helpers above read its current row. It
        ' is closed first, then the command is disposed and the connection closed.
        divDetailFormFields.InnerHtml = (html)
        objReader.Close()
        cmd.Dispose()
        cn.Close()

    End Sub

End Class
