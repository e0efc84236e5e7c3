Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Public Function GetField_Edit(Field() As String, ByVal sRecID As String, ByVal sFormType As String,
                                  ByVal sMode As String, ByVal sRootPath As String, ByVal sProjectName As String, ByVal MyReader As Object,
                                  ByVal cn As Object) As Object
        '//Shared function that doesn't need to know about the format of the form as long as it is standard html & divs. 
        'Field 0=fieldname, 1=fieldtype, 2=attributes, 3=defaultvalue, 4=lookup table (if a list type), 5=locked, 6=hidden categories, 7=label
        'Gets the HTML for a specific Field
        'sRecID is usually the ID of the record being viewed, but it can also be a user/employeeID if empty (to look for the desk assigned to the user).
        'sFormType may be employee, asset, desk, booking, move, request

        Dim sHTML As String = ""
        Dim sDBFieldname, sFieldtype, sAttribs, sDefault, sLookupTable As String
        Dim FieldValue As String = ""
        Dim bLocked As Boolean = False
        Dim DateFormat As String
        Dim sLimitToFieldnames As String = Request.Form("parm4")
        Dim pDeskName As String = Request.Form("parm5")
        Dim pAreaName As String = Request.Form("parm6")
        Dim pName As String = Request.Form("parm7")
        Dim sFieldLabel As String
        Dim sCategoryList As String

        sDBFieldname = Field(0)
        sFieldtype = Field(1)
        sAttribs = Field(2)
        sDefault = Field(3)
        sLookupTable = Field(4)
        bLocked = Field(5)
        sCategoryList = Field(6)

        If sMode = "new" Then
            'if a New record, default the value to the lookup value (sDefault).
            FieldValue = sDefault
        Else
            'If not a new record, populate the field with the value from the database.
            If _Asset.FieldExists_byReader(MyReader, sDBFieldname) = True Then
                FieldValue = "" & MyReader(sDBFieldname)
            End If
        End If

        Dim sStoredValue As String = FieldValue
        If FieldValue <> "" Then FieldValue = FieldValue.Replace("""", "&quot;")

        'lock the key fields of the built-in accounts.
        If sFormType = "employee" And sMode = "edit" Then
            If UCase("" & MyReader("username")) = "ADMIN" Or UCase("" & MyReader("username")) = "USER" Or UCase("" & MyReader("username")) = "PUBLIC" Then
                If UCase(sDBFieldname) = "USERNAME" Then bLocked = True
                If UCase(sDBFieldname) = "FLOORNAME" Then bLocked = True
                If UCase(sDBFieldname) = "SECURITY GROUP" Then bLocked = True
                If UCase(sDBFieldname) = "DESKNAME" Then bLocked = True
            End If
        End If

        'use the label if there is one
        If Field(7) <> "" Then
            sFieldLabel = Field(7)
        Else
            sFieldLabel = sDBFieldname
        End If

        Dim cls As String = "fieldrow"
        If LCase(Right(sFieldLabel, 4)) = ".png" Then
            cls = cls & " deticon"
        Else
            cls = cls & " " & sFieldtype
        End If

        sHTML = sHTML & "<div class=""" & cls & """ hidecategories=""" & sCategoryList & """ row_fieldname=""" & sDBFieldname & """>"

        'Add a toggle to set a booking as a recurring weekly booking.
        If sFormType = "booking" And LCase(sDBFieldname) = "date" Then
            Dim cls1 As String = "BookingWeekly_False"
            If sMode <> "new" Then
                If "" & MyReader.item("bookingtype") = "recurrence" Then cls1 = "BookingWeekly_True"
            End If
            sHTML = sHTML & "<div id=""divBookingWeeklyButton"" class=""" & cls1 & """ fieldname=""bookingtype"" onclick=""ToggleBookingRecur('" & sRecID & "')"">Recurring</div>"
        End If

        If LCase(Right(sFieldLabel, 4)) = ".png" Then
            'icon in the field label.
            sHTML = sHTML & "<div class=""fldLabel fldLabel_iconname"">" & HttpUtility.HtmlEncode(sDBFieldname) & "</div>"
            sHTML = sHTML & "<img src=""" & sFieldLabel & """ class=""fldLabel_icon"" title=""" & sDBFieldname & """/>"
        Else
            'normal fieldlabel
            sHTML = sHTML & "<div class=""fldLabel"">" & sFieldLabel & "</div>"
        End If

        If sFormType = "employee" AndAlso LCase(sDBFieldname) = "sys_supervisor_id" Then
            'specialist supervisor dropdown - always uses the employee_id as the value.
            Dim supEmpID As String
            If sMode <> "new" Then
                supEmpID = Trim("" & MyReader(sDBFieldname))
            Else
                supEmpID = ""
            End If
            Dim supEmpName As String = Trim(_Employee.GetEmpNameFromID(supEmpID, cn))
            If supEmpName = "" Then supEmpID = ""
            If bLocked = True Then
                sHTML = sHTML & "<div class=""FieldLocked fldValue""><div fieldname=""sys_supervisor_id"" empid=""" & HttpUtility.HtmlAttributeEncode(supEmpID) & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(supEmpName) & "</div></div>"
            Else
                ' If the employee row was pulled from a directory sync, show the
                ' "Set by directory sync" note. The next sync will rewrite the
                ' supervisor again.
                Dim supSyncNote As String = ""
                If sMode <> "new" AndAlso _Asset.FieldExists_byReader(MyReader, "sys_supervisor_src") AndAlso _Asset.FieldExists_byReader(MyReader, "sys_supervisor_key") AndAlso
                   LCase(Trim("" & MyReader("sys_supervisor_src"))) = "sync" AndAlso Trim("" & MyReader("sys_supervisor_key")) <> "" Then
                    supSyncNote = "<div class=""supervisor-sync-note"" style=""font-size:11px;opacity:.75;margin-top:3px;"">Set by directory sync. The next sync will replace changes made here.</div>"
                End If

                sHTML = sHTML & "<div class=""fldValue nodrag""><div fieldname=""sys_supervisor_id"" class=""bgdropdown"" empid=""" & HttpUtility.HtmlAttributeEncode(supEmpID) & """ fieldtype=""readonly"" onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" & sRecID & "','empsupervisor')"">" & If(supEmpName = "", "-none-", HttpUtility.HtmlEncode(supEmpName)) & "</div>" & supSyncNote & "</div>"
            End If
        ElseIf bLocked = True Then
            sHTML = sHTML & "<div class=""FieldLocked fldValue"" ><div fieldname=""" & sDBFieldname & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(sStoredValue) & "</div></div>"

        ElseIf sFormType = "employee" And LCase(sDBFieldname) = "security group" Then
            'special list combined with add/remove button for people with_multiple security profiles
            Dim groupid As String
            If sMode = "new" Then
                groupid = ""
            Else
                groupid = "" & MyReader("SecurityGroup_id")
            End If
            sHTML = sHTML & BuildSecurityGroupList(cn, groupid)
        ElseIf sFormType = "employee" And LCase(sDBFieldname) = "deskname" Then
            'special drop-down. We don't hold the desk in the employee table as there are many desks an employee could be using (small display button).
            sHTML = sHTML & GetEmpDesk(sRecID, MyReader, cn, sMode)
        ElseIf sFormType = "employee" And LCase(sDBFieldname) = "password" Then
            '15Nov2023 - special password field. Nobody can see an existing password (set only).
            Dim ph As String
            If FieldValue <> "" Then ph = "(unchanged — type to set new password)" Else ph = "(empty — type to set password)"
            'need an extra div (nodrag) here to stop DragAndDrop events from capturing mouse clicks in the textbox.
            sHTML = sHTML & "<div class=""fldValue nodrag""><input fieldname=""" & LCase(sDBFieldname) & """ type=""password"" value="""" placeholder=""" & ph & """ autocomplete=""new-password"" " & sAttribs & " fieldtype=""text"" onkeyup=""FieldChanged(this)"" onchange=""FieldChanged(this)""/></div>"
        ElseIf sFormType = "asset" And LCase(sDBFieldname) = "name" And Left(sRecID, 2) = "br" Then
            'special asset name for Material asset categories
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(sStoredValue) & "</div>"
        ElseIf sFormType = "asset" And LCase(sDBFieldname) = "assigned to" Then
            'list of employee names at a desk specified by the user
            FieldValue = GetAssetAssignedTo(MyReader, sRecID, cn, sMode)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "desk" And LCase(sDBFieldname) = "depts_can_book" Then
            'list of sections for Approver profile
            Dim DeptStr As String
            If sMode <> "new" Then
                DeptStr = MyReader.item("depts_can_book").ToString & ""
            Else
                DeptStr = "[all]"
            End If
            FieldValue = GetDeptsCanBook(DeptStr, cn)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "booking" And (LCase(sDBFieldname) = "booking for") Then
            sHTML = sHTML & GetBookingFor(MyReader, sRecID, cn, sMode, sProjectName)
        ElseIf sFormType = "booking" And (LCase(sDBFieldname) = "desk") Then
            sHTML = sHTML & GetBookingDesk(sRecID, MyReader, cn, sMode, sLimitToFieldnames, pName, pDeskName, pAreaName, sProjectName)
        ElseIf sFormType = "booking" And (LCase(sDBFieldname) = "date") Then
            'this lookup has to return 2 values
            FieldValue = GetBookingRecurValue(sRecID, sMode, MyReader)
            FieldValue = FieldValue & GetBookingDate(MyReader, sRecID, sMode, pDeskName, pAreaName)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "status") Then
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(sStoredValue) & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "requestdate") Then
            FieldValue = sStoredValue
            If IsDate(FieldValue) = True Then
                DateFormat = _Misc.GetProjectDatePattern(sProjectName, Session, Request)
                FieldValue = CDate(FieldValue).ToString(DateFormat)
            End If
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(FieldValue) & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "employee") Then
            FieldValue = GetMoveEmployee(sRecID, MyReader, sProjectName, cn, sMode)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "requested by") Then
            FieldValue = _Employee.GetEmpNameFromID("" & MyReader("requestedby_id"), cn)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(FieldValue) & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "approved by") Then
            FieldValue = _Employee.GetEmpNameFromID("" & MyReader("approvedby_id"), cn)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(FieldValue) & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "desk") Then
            FieldValue = GetMoveDesk(sRecID, MyReader, sProjectName, cn, sMode, sLimitToFieldnames)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "move" And (LCase(sDBFieldname) = "old desk") Then
            FieldValue = _Asset.GetDeskNameFromID(cn, "" & MyReader("olddesk_id"))
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & HttpUtility.HtmlEncode(FieldValue) & "</div>"
        ElseIf sFormType = "request" And (LCase(sDBFieldname) = "request for") Then
            sHTML = sHTML & GetRequestFor(MyReader, sRecID, cn, sMode)
        ElseIf sFormType = "request" And (LCase(sDBFieldname) = "requested by") Then
            FieldValue = GetRequestRequestedBy(MyReader, sRecID, cn, sMode, sProjectName)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFormType = "request" And (LCase(sDBFieldname) = "assignedto") Then
            FieldValue = GetRequestAssignedTo(sRecID, FieldValue, MyReader, sProjectName, cn, sMode)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFieldtype = "memo" Then
            FieldValue = "<textarea fieldname=""" & LCase(sDBFieldname) & """ " & sAttribs & " fieldtype=""memo"" onkeyup=""FieldChanged(this)"" onchange=""FieldChanged(this)"">" & HttpUtility.HtmlEncode(sStoredValue) & "</textarea>"
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFieldtype = "check" Then
            Dim sChecked As String
            sChecked = ""
            If UCase(FieldValue) = "TRUE" Then sChecked = " checked "
            FieldValue = "<input fieldname=""" & LCase(sDBFieldname) & """ type=""checkbox"" " & sChecked & " fieldtype=""check"" onchange=""FieldChanged(this)"">"
            If LCase(sDBFieldname) = "enable my ical" And sFormType = "employee" Then
                '01Apr2025 - Added iCalendar URL option for Employees only.
                Dim bDisplay As String = ""
                If sChecked = "" Then
                    bDisplay = "display:none"
                End If
                FieldValue = FieldValue & "<button id=""btniCalURL"" type=""button"" class=""btn btn-primary btn-sm"" style=""margin-left:10px;" & bDisplay & """ onclick=""CreateiCalendar('" & If(sMode <> "new", "" & MyReader("id"), "") & "',true)"">iCalendar URL</button>"
            End If

            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf LCase(sDBFieldname) = "floorname" Then
            FieldValue = BuildFloorList(cn, MyReader, sFormType, sMode)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFieldtype = "list" Then
            FieldValue = _Employee.GetDetailFormList(sLookupTable, sDBFieldname, FieldValue, sAttribs, cn)
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        ElseIf sFieldtype = "date" Then
            'this default is used in edit mode for new records.
            Dim dStart As Date = Now
            If sMode = "new" Then
                If IsDate(sDefault) Then
                    dStart = CDate(sDefault)
                End If
            Else
                If IsDate("" & MyReader(sDBFieldname)) Then
                    dStart = CDate(MyReader(sDBFieldname))
                End If
            End If

            DateFormat = _Misc.GetProjectDatePattern(sProjectName, Session, Request)
            FieldValue = "<div fieldname=""" & LCase(sDBFieldname) & """ fieldtype=""date"" style=""cursor:pointer"" startdate=""" & dStart.ToString("s") & """>" & dStart.ToString(DateFormat) & "</div>"
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        Else
            FieldValue = "<input fieldname=""" & LCase(sDBFieldname) & """ type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sStoredValue) & """ " & sAttribs & " fieldtype=""" & sFieldtype & """ onkeyup=""FieldChanged(this)"" onchange=""FieldChanged(this)""/>"
            sHTML = sHTML & "<div class=""fldValue nodrag"">" & FieldValue & "</div>"
        End If

        sHTML = sHTML & "</div>"

        Return (sHTML)

    End Function


End Class
