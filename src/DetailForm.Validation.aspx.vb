' Validates and renders parts of the detail form on the server. Each form payload is a JSON object
' of parallel arrays (fieldname, fieldtype, fieldvalue) that share one index per field. Validation
' gathers HTML-encoded messages into one string, and an empty result means the payload passed. The
' other methods query the late-bound connection cn and return HTML fragments whose attributes
' carry values such as deskid, floorid and depts to client-side script. Every method opens one
' command at a time and closes each reader it opens itself before it returns.
Imports System.Web
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Security.Cryptography

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

#Region "Code for Get Detail popup"

    ''' <summary>
    ''' Scans the parallel arrays and matches names case-insensitively, so the last matching entry
    ''' wins. If there is no DESK_ID entry, sDeskID keeps whatever value the caller passed in.
    ''' </summary>
    Public Sub GetEmpNameAndDeskID(ByRef sDeskID As String, ByRef sNameForLog As String, ByVal jsonObj As Object)
        Dim i As Integer
        Dim sFName As String = ""
        Dim sLName As String = ""

        'loop thru each field in jsonObj to get fname,lname, deskid
        For i = 0 To jsonObj("fieldname").count - 1
            Select Case UCase(jsonObj("fieldname")(i).value)
                Case "DESK_ID"
                    sDeskID = jsonObj("fieldvalue")(i).value
            End Select
            Select Case UCase(jsonObj("fieldname")(i).value)
                Case "FIRSTNAME"
                    sFName = jsonObj("fieldvalue")(i).value
            End Select
            Select Case UCase(jsonObj("fieldname")(i).value)
                Case "LASTNAME"
                    sLName = jsonObj("fieldvalue")(i).value
            End Select
        Next i
        ' For example, FIRSTNAME "Ann" and LASTNAME "Lee" give "Ann Lee". A missing last name
        ' gives "Ann " with a trailing space, and if both names are missing the result is a single
        ' space.
        sNameForLog = sFName + " " + sLName
    End Sub

    ''' <summary>
    ''' Checks every field in turn and appends each failure message to one string. Callers treat an
    ''' empty return as valid, so the returned text must stay empty unless there is a real problem.
    ''' </summary>
    Public Function ValidateFieldValues(ByVal jsonObj As Object, ByVal sRecID As String, ByVal cn As Object, ByVal sFormType As String) As String
        Dim sErrorMsg As String = ""
        Dim sql As String
        Dim cmd As Object
        Dim i As Integer

        Dim sFieldname As String
        Dim sFieldtype As String
        Dim sFieldvalue As String
        Dim Username As String = ""
        For i = 0 To jsonObj("fieldname").count - 1
            sFieldname = jsonObj("fieldname")(i).value
            sFieldtype = jsonObj("fieldtype")(i).value
            sFieldvalue = jsonObj("fieldvalue")(i).value
            Select Case LCase(sFieldname)
                Case "username"
                    Username = jsonObj("fieldvalue")(i)
                    If Trim(Username) <> "" Then
                        ' Leaves out the record being edited (id = @empid), so saving an employee
                        ' with their own unchanged username is not reported as a duplicate. The
                        ' text returned by _Misc.CollateNoCase is placed directly after the
                        ' parameter.
                        sql = "SELECT * from [_Employees] WHERE [username] = @fieldvalue" + _Misc.CollateNoCase(cn) + " and not id = @empid"
                        cmd = cn.CreateCommand
                        cmd.CommandText = sql
                        cmd.Parameters.AddWithValue("@fieldvalue", Username)
                        cmd.Parameters.AddWithValue("@empid", sRecID)

                        Dim MyReader As Object
                        MyReader = cmd.ExecuteReader
                        ' Any returned row means another employee already holds this username.
                        If MyReader.Read = True Then
                            sErrorMsg += "The username '" + HttpUtility.HtmlEncode(Username) + "' already exists. Choose another username. <br/>"
                        End If
                        ' Closes the reader before the next field can open a new command on the
                        ' same connection.
                        MyReader.Close()
                        cmd.Dispose()
                    End If
                Case "bookingtype"
                    ' Recurring bookings are checked for conflicts and also need a non-empty
                    ' "recurrence" field. That field is found by scanning the whole array again,
                    ' and its name is compared case-sensitively, unlike the outer LCase match.
                    If sFieldvalue = "recurrence" Then
                        sErrorMsg += _Asset.CheckForRecurConflict(cn, sRecID, jsonObj)
                        Dim iDay As Object
                        For iDay = 0 To jsonObj("fieldname").count - 1
                            If jsonObj("fieldname")(iDay).value = "recurrence" Then
                                If jsonObj("fieldvalue")(iDay).value = "" Then
                                    sErrorMsg += "Please select at least one day for the weekly recurrence.<br/>"
                                End If
                            End If
                        Next iDay
                    Else
                        ' Every other booking type goes through the single-booking conflict check
                        ' instead.
                        sErrorMsg += _Asset.CheckForBookingConflict(cn, sRecID, jsonObj)
                    End If

                Case Else
                    ' Fields other than username and bookingtype are checked only by their
                    ' declared type. Types other than number and text are not checked at all.
                    Select Case LCase(sFieldtype)
                        Case "number"
                            ' An empty value is allowed. IsNumeric accepts "12.5" but rejects
                            ' "12a".
                            If sFieldvalue <> "" And Not IsNumeric(sFieldvalue) Then
                                sErrorMsg = sErrorMsg & "The field: '" & HttpUtility.HtmlEncode(sFieldname) & "' must be a number."
                            End If
                        Case "text"
                            ' A value of 100 characters passes and one of 101 fails.
                            If Len(sFieldvalue) > 100 Then
                                sErrorMsg = sErrorMsg & "The text field: '" & HttpUtility.HtmlEncode(sFieldname) & "' cannot be longer than 100 characters."
                            End If
                    End Select

            End Select
        Next i
        Return sErrorMsg
    End Function

    ''' <summary>
    ''' Looks up the stored record in the table and key column that match the form type. It returns
    ''' True only when the stored floor differs, ignoring case, so "F2" and "f2" count as unchanged.
    ''' If no record is found, it returns False.
    ''' </summary>
    Public Function CheckFloorChanged(ByVal sRecid As String, ByVal sFloorID As String, ByVal cn As Object, ByVal sFormType As String) As Boolean
        Dim sql As String
        Dim bFloorIDChanged As Boolean = False
        If sFormType = "employee" Then
            sql = "SELECT * from [_Employees] WHERE id = @recid"
        ElseIf sFormType = "asset" Then
            sql = "SELECT * from [_Assets] WHERE asset_id = @recid"
        ElseIf sFormType = "desk" Then
            sql = "SELECT * from [_Desks] WHERE desk_id = @recid"
        End If
        Dim cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@recid", sRecid)

        Dim MyReader = cmd.ExecuteReader
        If MyReader.Read = True Then
            ' Concatenating with "" turns a null floor_id into "", so a null stored floor and an
            ' empty sFloorID count as equal.
            If UCase("" & MyReader.Item("floor_id")) <> UCase(sFloorID) Then
                bFloorIDChanged = True
            End If
        End If
        MyReader.Close()
        cmd.Dispose()

        Return bFloorIDChanged
    End Function

    ''' <summary>
    ''' Builds a checkbox for each department allowed on the employee form, with "[all]" first, and
    ''' ticks the ones named in sDepts. For example, ListItems "Sales,HR" with sDepts "hr" gives
    ''' [all], Sales and HR, with only HR ticked. If there is no field-properties row, only the
    ''' empty wrapper div is returned.
    ''' </summary>
    Public Function GetDeptsCanBook(ByVal sDepts As String, ByVal cn As Object) As String
        Dim sHTML As String = ""
        Dim sql As String
        Dim cmd As Object
        Dim MyReader As Object
        Dim sListItems As String
        Dim DisplayDeptsCanBook As New List(Of String)
        Dim arrDepts As New List(Of String)
        'Get the allowable department selections
        sql = "SELECT ListItems FROM  _FieldProperties WHERE (FormType = 'employee') AND (FieldName = 'department')"
        cmd = cn.CreateCommand
        cmd.CommandText = sql
        MyReader = cmd.ExecuteReader
        If MyReader.Read = True Then
            sListItems = "" & MyReader.Item("ListItems")
            sListItems = "[all]," + sListItems
            ' Split does not trim, so an item stored as " HR" (with a leading space) will never
            ' match "hr" from sDepts.
            DisplayDeptsCanBook = sListItems.Split(",").ToList
        End If
        MyReader.Close()
        cmd.Dispose()

        'get the currently selected value for Depts Can Book 
        If sDepts <> "" Then
            ' Lower-cased here so that IndexOf can compare it against the lower-cased display
            ' names.
            arrDepts = sDepts.ToLower.Split(",").ToList
        End If

        'loop through the allowable depts and add to sHTML, then set them as checked if they'r ein arrDepts
        sHTML += "<div id=""divDeptsCanBook"" fieldname=""depts_can_book"" depts=""" + HttpUtility.HtmlAttributeEncode(sDepts) + """>"
        Dim idx As Integer
        For idx = 0 To DisplayDeptsCanBook.Count - 1
            ' Numbering the ids by index keeps each label bound to its checkbox. The deptname
            ' attribute keeps the raw name for update_DeptsCanBook.
            sHTML += "<input id=""chkdept" + CStr(idx) + """ type=""checkbox"" deptname=""" + HttpUtility.HtmlAttributeEncode(DisplayDeptsCanBook(idx)) + """ onchange=""update_DeptsCanBook(this)"""
            If arrDepts.IndexOf(DisplayDeptsCanBook(idx).ToLower) > -1 Then
                sHTML += " checked "
            End If
            sHTML += "/>"
            sHTML += "<label for=""chkdept" + CStr(idx) + """>" + HttpUtility.HtmlEncode(DisplayDeptsCanBook(idx)) + "</label>"
            sHTML += "<br/>"
        Next idx
        sHTML += "</div>"
        Return sHTML
    End Function

#End Region
#Region "Code for Bookings page"
    ''' <summary>
    ''' In "new" mode the employee is the logged-in user, read from the session under a key prefixed
    ''' with the project name. Otherwise MyReader must already be on a row, because employee_id is
    ''' read from it. "live" mode returns plain encoded text, and every other mode returns an
    ''' editable block.
    ''' </summary>
    Public Function GetBookingFor(ByVal MyReader As Object, ByVal sBookingID As String, ByVal cn As Object, ByVal sMode As String, ByVal sProjectname As String) As String
        Dim MyDropDown As String
        Dim sEmpID As String
        Dim sEmpFullName As String
        If sMode = "new" Then
            sEmpID = _Employee.GetEmpIDFromUsername(Session(sProjectname & "_username"), cn)
            sEmpFullName = _Employee.GetEmpNameFromID(sEmpID, cn)
        Else
            sEmpID = "" & MyReader.Item("employee_id")
            sEmpFullName = _Employee.GetEmpNameFromID(sEmpID, cn)
        End If
        If sMode = "live" Then
            MyDropDown = HttpUtility.HtmlEncode(sEmpFullName)
        Else
            MyDropDown = ""
            MyDropDown += "<div class=""fldValue nodrag"">"
            ' The dropdown icon that opens the employee picker appears only for users whose
            ' session permissions allow booking for others.
            If Session(sProjectname & "_Permissions").Book_For_Others = True Then
                ' The booking id is JavaScript-encoded first and then attribute-encoded, because
                ' it sits in a quoted JS argument inside an HTML attribute.
                MyDropDown += "<svg class=""imgdropdown"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" + HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sBookingID)) + "')""><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
            End If
            MyDropDown += "<div fieldname=""employee_id"" empid=""" + HttpUtility.HtmlAttributeEncode(sEmpID) + """ fieldtype=""readonly"">" + HttpUtility.HtmlEncode(sEmpFullName) + "</div>"
            MyDropDown += "</div>"
        End If
        Return MyDropDown
    End Function
    ''' <summary>
    ''' Outside "new" mode, desk_id is taken from the caller's current assetReader row and its name
    ''' and floor are looked up. An unknown desk leaves both empty. The clickable desk picker is
    ''' rendered in every mode.
    ''' </summary>
    Public Function GetEmpDesk(ByVal sEmpID As String, ByVal assetReader As Object, ByVal cn As Object, ByVal sMode As String) As String
        Dim sHTML As String
        Dim sql As String
        Dim sFloorid As String = ""
        Dim cmd As Object
        Dim deskReader As Object
        Dim sDeskName As String = ""
        Dim sDeskID As String = ""
        If sMode <> "new" Then
            sDeskID = "" & assetReader.Item("desk_id")
            'get desk name
            sql = "SELECT deskname, floor_id FROM _Desks where [desk_id] = @deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            deskReader = cmd.ExecuteReader
            If deskReader.Read = True Then
                sDeskName = "" & deskReader.Item("deskname")
                sFloorid = "" & deskReader.item("floor_id")
            End If
            deskReader.Close()
            cmd = Nothing
        End If
        sHTML = ""
        sHTML += "<div class=""fldValue"" onclick=""BuildPopupDeskList('" + HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sEmpID)) + "','employee')"" style=""cursor:pointer"">"
        ' The deskid and floorid attributes give client script the current selection without a
        ' further request.
        sHTML += "<div fieldname=""desk_id"" deskid=""" + HttpUtility.HtmlAttributeEncode(sDeskID) + """ floorid=""" + HttpUtility.HtmlAttributeEncode(sFloorid) + """ fieldtype=""readonly"" style=""display:inline-block;"">"
        sHTML += HttpUtility.HtmlEncode(sDeskName)
        sHTML += "</div>"
        sHTML += "<svg class=""imgdropdown"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round""><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
        sHTML += "</div>"
        Return sHTML
    End Function

#End Region

End Class
