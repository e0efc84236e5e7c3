' Builds the HTML for one read-only field row on a detail page. GetField_Live takes the field's
' name, type and label from the Field array and its value from the current row of MyReader.
' Certain form type and field name pairs get their value from lookup helpers that use cn. Other
' fields are formatted by type. The value is then wrapped in a fieldrow div with a text label or
' an icon.
Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Field(0) is the column name, Field(1) its type and Field(7) an optional label or icon path,
    ''' so Field needs at least eight elements. MyReader must already be on a row.
    ''' </summary>
    Public Function GetField_Live(ByVal sRecID As String, ByVal Field() As String, ByVal MyReader As Object, ByVal sCustomHTML As String, ByVal sFormType As String, ByVal cn As Object, ByVal sProjectName As String) As String
        Dim shtml As String = "" '//display the data
        Dim sFldName As String = Field(0) '//database field name
        Dim sFldType As String = Field(1) '//database field type
        Dim sFldValue As String = "" '//field value
        Dim sDate As DateTime '//date value
        Dim sFormat As String '//date format

        '//first do special field pulls based on form
        If sFormType = "asset" And LCase(sFldName) = "assigned to" Then
            sFldValue = GetAssetAssignedTo(MyReader, sRecID, cn, "live")
        ElseIf sFormType = "asset" And LCase(sFldName) = "employee count" Then
            ' Only a stored "auto" is worked out from the branch. Any other stored value is
            ' shown as stored.
            If LCase("" & MyReader.Item(sFldName)) = "auto" Then
                sFldValue = GetBranchEmployeeCount(sRecID, cn)
            Else
                sFldValue = Web.HttpUtility.HtmlEncode("" & MyReader.Item(sFldName))
            End If
        ElseIf sFormType = "asset" And LCase(sFldName) = "floors" Then
            If LCase("" & MyReader.Item(sFldName)) = "auto" Then
                sFldValue = GetBranchFloorList(sRecID, cn)
            Else
                sFldValue = Web.HttpUtility.HtmlEncode("" & MyReader.Item(sFldName))
            End If
        ElseIf sFormType = "desk" And LCase(sFldName) = "assigned to" Then
            sFldValue = GetDeskAssignedTo(sRecID, cn)
        ElseIf sFormType = "booking" And LCase(sFldName) = "booking for" Then
            sFldValue = _Employee.GetEmpNameFromID("" & MyReader.Item("employee_id"), cn)
            ' The employee id sits inside a JavaScript string within an HTML attribute, so it is
            ' JavaScript-encoded, while the visible name is HTML-encoded.
            sFldValue = "<a href=""javascript:void(0)"" onclick=""sethash('#emp_" & Web.HttpUtility.JavaScriptStringEncode("" & MyReader.Item("employee_id")) & "')"">" & Web.HttpUtility.HtmlEncode(sFldValue) & "</a>"
        ElseIf sFormType = "booking" And LCase(sFldName) = "desk" Then
            sFldValue = GetBookingDesk(sRecID, MyReader, cn, "live", "", "", "", "", sProjectName)
        ElseIf sFormType = "booking" And LCase(sFldName) = "date" Then
            ' Recurring bookings show their recurrence value instead of a single date.
            If "" & MyReader.item("bookingtype") = "recurrence" Then
                sFldValue = GetBookingRecurValue(sRecID, "live", MyReader)
            Else
                sFldValue = GetBookingDate(MyReader, sRecID, "live", "", "")
            End If
        ElseIf sFormType = "move" And LCase(sFldName) = "employee" Then
            sFldValue = Web.HttpUtility.HtmlEncode(_Employee.GetEmpNameFromID("" & MyReader.Item("employee_id"), cn))
        ElseIf sFormType = "move" And LCase(sFldName) = "desk" Then
            sFldValue = Web.HttpUtility.HtmlEncode(_Asset.GetDeskNameFromID(cn, "" & MyReader.item("desk_id")))
        ElseIf sFormType = "request" And LCase(sFldName) = "request for" Then
            sFldValue = GetRequestFor(MyReader, sRecID, cn, "live")
        ElseIf sFormType = "request" And LCase(sFldName) = "requested by" Then
            sFldValue = GetRequestRequestedBy(MyReader, sRecID, cn, "live", "")
        ElseIf sFormType = "request" And LCase(sFldName) = "assignedto" Then
            sFldValue = Web.HttpUtility.HtmlEncode(_Employee.GetEmpNameFromID("" & MyReader.Item("assignedto"), cn))
        ElseIf sFormType = "employee" And LCase(sFldName) = "deskname" Then
            sFldValue = "<a href=""javascript:void(0)"" onclick=""sethash('#desk_" & Web.HttpUtility.JavaScriptStringEncode("" & MyReader.Item("desk_id")) & "')"">" & Web.HttpUtility.HtmlEncode("" & MyReader.Item(sFldName)) & "</a>"
        ElseIf sFormType = "employee" And LCase(sFldName) = "sys_supervisor_id" Then
            ' Both values are trimmed, and a link is built only when the id resolves to a
            ' non-blank name. An unknown id leaves the value blank, which later drops the whole
            ' row.
            Dim sFldValueID As String = Trim("" & MyReader.Item(sFldName))
            Dim sFldValueName As String = Trim(_Employee.GetEmpNameFromID(sFldValueID, cn))
            sFldValue = ""
            If sFldValueName <> "" Then
                sFldValue = "<a href=""javascript:void(0)"" onclick=""sethash('#emp_" & Web.HttpUtility.JavaScriptStringEncode(sFldValueID) & "')"">" & Web.HttpUtility.HtmlEncode(sFldValueName) & "</a>"
            End If
        ElseIf sFldType = "date" Then '//date field type
            ' Now is only a starting value. The shown text comes from sDate only when the stored
            ' value parses as a date.
            sDate = Now
            ' A value that is not a date leaves the row blank; a date is shown in the project pattern.
            If IsDate("" & MyReader.Item(sFldName)) Then
                sDate = MyReader.Item(sFldName)
                sFormat = _Misc.GetProjectDatePattern(sProjectName, Session, Request)
                sFldValue = sDate.ToString(sFormat)
            End If
        ElseIf sFldType = "check" Then '//checkbox
            ' A null value is checked first, because the value is then used directly as a Boolean.
            ' Null and false both leave the cell blank, and true shows a checked image.
            If Not IsDBNull(MyReader.Item(sFldName)) Then
                If MyReader.Item(sFldName) Then
                    sFldValue = "<img src='../_engine/images/checkbox_checked.png' class='fieldCheckMark'/>"
                End If
            End If
        Else
            ' All other fields are shown as HTML-encoded text, with the "" & prefix turning the
            ' item into a string.
            sFldValue = Web.HttpUtility.HtmlEncode("" & MyReader.Item(sFldName))

        End If

        '//if this is from a sites custome profile and address is in the row
        If sFormType = "employee" And LCase(sFldName) = "address" Then
            ' This replaces whatever value the branches above produced for an employee address
            ' column.
            sFldValue = GetEmpAddress_Live(MyReader)
        End If

        '//clean up
        If Trim(sFldValue) <> "" Then
            ' Line feeds become <br/> after encoding, so the tags are not escaped and stored line
            ' breaks show on the page.
            sFldValue = sFldValue.Replace(vbLf, "<br/>")
        End If

        '//if this is employee > supervisor and is blank do not show the label
        If sFormType = "employee" AndAlso LCase(sFldName) = "sys_supervisor_id" Then
            ' Returning the still-empty shtml means a supervisor with no resolvable name produces
            ' no row at all.
            If Trim(sFldValue) = "" Then
                Return shtml
            End If
        End If

        '//create the id of the row
        Dim sID As String
        ' A non-blank Field(7) replaces the column name as the row label.
        If Field(7) <> "" Then
            '//non card views
            sID = Field(7)
        Else
            '//just fieldname
            sID = sFldName
        End If

        ' A label ending in .png is taken as an icon path. For example, "img/phone.png" gives a
        ' deticon row with the image and an encoded name label, and any other label gives a row
        ' whose class includes the field type.
        If LCase(Right(sID, 4)) = ".png" Then
            sHtml &= "<div class=""fieldrow deticon"">"
        Else
            sHtml &= "<div class=""fieldrow " & sFldType & """>"
        End If

        '//field name
        If LCase(Right(sID, 4)) = ".png" Then
            sHtml &= "<div class=""fldLabel fldLabel_iconname"">" & Web.HttpUtility.HtmlEncode(sFldName) & "</div>"
            sHtml &= "<img src=""" & sID & """ class=""fldLabel_icon"" title=""" & sFldName & """/>"
        Else
            sHtml &= "<div class=""fldLabel"">" & sID & "</div>"
        End If


        '//field value
        sHtml &= "<div id=""" & sFldName & """ class=""fldValue nodrag"">" & sFldValue & "</div>"

        '//end fieldrow
        sHtml &= "</div>"

        ' The function returns by assigning to its own name, so the built row string is the
        ' result.
        GetField_Live = sHtml

    End Function

End Class
