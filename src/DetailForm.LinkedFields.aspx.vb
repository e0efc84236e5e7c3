Imports System
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Microsoft.Identity.Client
Imports System.Web

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Looks for top-level nodes whose lowercased key starts with "branch_" and whose text after
    ''' the first underscore equals sBranchID. For each child of such a node, it adds that floor's
    ''' employee count to iEmployeeCount. The count is passed ByRef and only ever added to, so the
    ''' caller sets the starting value, and duplicate matching branch nodes are counted twice.
    ''' </summary>
    Sub GetBranchEmployeeCount_children(ByRef NodeChildren As Object, ByRef iEmployeeCount As Integer, ByVal cn As Object, ByVal sBranchID As String)
        Dim sKey As String
        Dim sKey2 As String

        ' With an empty node collection the loop body never runs and the count is unchanged.
        For i As Integer = 0 To NodeChildren.count - 1
            sKey = LCase(NodeChildren(i)("key"))
            If Left(sKey, 7) = "branch_" Then
                ' Example: key "Branch_12" becomes "branch_12", IndexOf gives 6, and the substring
                ' from 7 is "12". sBranchID is compared as passed, so any letters in it must be
                ' lowercase to match.
                If sKey.Substring(sKey.IndexOf("_") + 1) = sBranchID Then
                    If NodeChildren(i).TryGetValue("children", "") = True Then
                        For c As Integer = 0 To NodeChildren(i)("children").count - 1
                            sKey2 = LCase(NodeChildren(i)("children")(c)("key"))
                            ' Child keys are not filtered by prefix. "map_m3" yields "m3", and a
                            ' key with no underscore is passed whole, because IndexOf returns -1
                            ' and the substring then starts at 0.
                            iEmployeeCount = iEmployeeCount + GetFloorEmpCount(sKey2.Substring(sKey2.IndexOf("_") + 1), cn)
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Counts _Employees rows with the given Floor_Id through a parameterized query and returns 0
    ''' if no row is read. The reader is closed before the command is disposed, and cn is left open
    ''' for the caller.
    ''' </summary>
    Function GetFloorEmpCount(ByVal sFloorID As String, cn As Object) As Integer

        Dim sSQL As String = ""
        Dim cmd As Object
        Dim MyReader As Object
        Dim iEmployeeCount As Integer = 0

        sSQL = "SELECT COUNT(Id) AS empcount FROM   _Employees WHERE (Floor_Id = @floorid)"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        MyReader = cmd.ExecuteReader
        If MyReader.Read = True Then
            iEmployeeCount = MyReader("empcount")
        End If
        MyReader.Close()
        cmd.Dispose()
        Return iEmployeeCount
    End Function
    ''' <summary>
    ''' Loads the contents tree JSON, deserializes it, and hands its top-level "children" to
    ''' GetBranchFloorList_children, which appends one row per floor or map of the branch to sHTML.
    ''' An empty JSON string or a tree with no "children" key returns "".
    ''' </summary>
    Function GetBranchFloorList(ByVal sBranchID As String, cn As Object) As String

        Dim jsonStr As String = ""
        Dim serializer As New JavaScriptSerializer()
        Dim sHTML As String = ""

        jsonStr = _Contents.GetContentsJSON(cn)
        If jsonStr <> "" Then
            ' The nested nodes are reached later through late binding (count, ("key"),
            ' TryGetValue), which is why the parameters downstream are typed Object.
            Dim oContents = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonStr)
            Dim item As Object = ""
            If oContents.TryGetValue("children", item) Then
                GetBranchFloorList_children(oContents.Item("children"), sHTML, cn, sBranchID)
            End If
        End If
        Return sHTML
    End Function
    Sub GetBranchFloorList_children(ByRef NodeChildren As Object, ByRef sHTML As String, ByVal cn As Object, ByVal sBranchID As String)
        Dim sKey As String
        Dim sKey2 As String
        Dim sKeyVal As String
        Dim sTitle As String

        ' Uses the same branch-matching rule as GetBranchEmployeeCount_children, so sBranchID must
        ' match the lowercased key suffix.
        For i As Integer = 0 To NodeChildren.count - 1
            sKey = LCase(NodeChildren(i)("key"))
            If Left(sKey, 7) = "branch_" Then
                If sKey.Substring(sKey.IndexOf("_") + 1) = sBranchID Then
                    If NodeChildren(i).TryGetValue("children", "") = True Then
                        For c As Integer = 0 To NodeChildren(i)("children").count - 1
                            sKey2 = LCase(NodeChildren(i)("children")(c)("key"))
                            ' Only children keyed "map_" or "floor_" produce a row, and all other
                            ' children are skipped.
                            If LCase(Left(sKey2, 4)) = "map_" Or LCase(Left(sKey2, 6)) = "floor_" Then
                                ' The title is lowercased before it is shown, so the link text is
                                ' always lowercase.
                                sTitle = LCase(NodeChildren(i)("children")(c)("title"))
                                ' Example: "floor_7" gives "7" and "map_m2" gives "m2".
                                ' GetBranchFloorLink uses this value both as the anchor id and as
                                ' the Floor_Id it counts.
                                sKeyVal = sKey2.Substring(sKey2.IndexOf("_") + 1)
                                sHTML = sHTML & GetBranchFloorLink(sKeyVal, sTitle, cn)
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds one branchFloorRow div: a hash link to the floor or map, then a number bubble when
    ''' the floor has employees. The name is HTML-encoded.
    ''' </summary>
    Function GetBranchFloorLink(ByVal sFloorID As String, ByVal sFloorName As String, cn As Object) As String

        Dim sHTML As String = ""
        Dim sURL As String
        Dim sSQL As String = ""
        Dim cmd As Object
        Dim MyReader As Object
        Dim iEmployeeCount As Integer = 0

        ' The anchor prefix depends on the id's first character, not on the original key prefix.
        ' "m2" gives "#map_m2" and "7" gives "#floor_7".
        If Left(sFloorID, 1) = "m" Then
            sURL = "#map_" & sFloorID
        Else
            sURL = "#floor_" & sFloorID
        End If
        sHTML = "<div class=""branchFloorRow"">" &
                "<a href=""" & sURL & """>" & HttpUtility.HtmlEncode(sFloorName) & "</a>"

        ' Repeats the GetFloorEmpCount query inline. The bubble is added only for counts above 0,
        ' so empty floors show just the link.
        sSQL = "SELECT COUNT(Id) AS empcount FROM   _Employees WHERE (Floor_Id = @floorid)"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        MyReader = cmd.ExecuteReader
        If MyReader.Read = True Then
            iEmployeeCount = MyReader("empcount")
        End If
        MyReader.Close()
        cmd.Dispose()
        If iEmployeeCount > 0 Then
            sHTML = sHTML & "<div class=""numberbubble"">" & iEmployeeCount & "</div>"
        End If

        sHTML = sHTML & "</div>"
        Return sHTML
    End Function

    ''' <summary>
    ''' Returns a link that sets the hash to the employee assigned to the desk, or "" when no
    ''' employee row has that desk_id. If several employees share the desk, only the first row read
    ''' is used.
    ''' </summary>
    Function GetDeskAssignedTo(ByVal sDeskID As String, cn As Object) As String

        Dim sEmpID As String = ""
        Dim sEmpName As String = ""
        Dim sHTML As String = ""
        Dim sSQL As String
        Dim cmd As Object
        Dim MyReader As Object

        sSQL = "SELECT id, firstname, lastname from [_Employees] where [desk_id] = @deskid"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        MyReader = cmd.ExecuteReader
        If MyReader.Read = True Then
            ' Concatenating with "" turns DBNull columns into empty strings, so an empty id means
            ' no match.
            sEmpID = "" & MyReader("id")
            sEmpName = "" & MyReader("firstname") & " " & MyReader("lastname")
        End If
        MyReader.Close()
        cmd.Dispose()
        If sEmpID <> "" Then
            sHTML = "<a href=""javascript:void(0)"" onclick=""sethash('#emp_" & sEmpID & "')"">" & HttpUtility.HtmlEncode(sEmpName) & "</a>"
        End If
        Return sHTML
    End Function

    ''' <summary>
    ''' In "new" mode there is no record row: the status defaults to Pending and the employee is the
    ''' current session user. In any other mode both come from MyReader's status and employee_id
    ''' columns.
    ''' </summary>
    Function GetMoveEmployee(ByVal sRecID As String, ByVal MyReader As Object, ByVal sProjectName As String, ByVal cn As Object, ByVal sMode As String) As String
        Dim sEmpID As String = ""
        Dim sEmpName As String
        Dim sHTML As String = ""
        Dim sStatus As String

        sStatus = "Pending"
        If sMode <> "new" Then
            sStatus = "" & MyReader("status")
        End If

        If sMode <> "new" Then
            sEmpID = "" & MyReader("employee_id")
        End If
        If sMode = "new" Then
            sEmpID = _Employee.GetEmpIDFromUsername(Session(sProjectName & "_username"), cn)
        End If
        sEmpName = GetMoveEmployeeName(sProjectName, cn, sEmpID)

        ' The field becomes a clickable dropdown that opens the employee list popup only when the
        ' user has Manage_Moves and the status is pending, ignoring case. Otherwise it is a
        ' read-only div. And evaluates both operands.
        If Session(sProjectName & "_Permissions").Manage_Moves = True And LCase(sStatus) = "pending" Then
            sHTML = "<div fieldname=""employee_id"" class=""bgdropdown"" " &
            " empid=""" & sEmpID & """" &
            " fieldtype=""readonly""" &
            " onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopupemplist','" & sRecID & "','move')"">" & HttpUtility.HtmlEncode(sEmpName) & "</div>"
        Else
            sHTML = "<div fieldname=""employee_id"" empid=""" & sEmpID & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(sEmpName) & "</div>"
        End If


        Return sHTML
    End Function
    ''' <summary>
    ''' Takes the desk from MyReader, or from sSelDeskID in "new" mode, then finds its floor. The
    ''' label is shown as "FloorName - DeskName".
    ''' </summary>
    Function GetMoveDesk(ByVal sRecID As String, ByVal MyReader As Object, ByVal sProjectName As String, ByVal cn As Object, ByVal sMode As String, ByVal sSelDeskID As String) As String
        Dim sDeskID As String = ""
        Dim sDeskName As String
        Dim sHTML As String = ""
        Dim sStatus As String
        Dim sFloorID As String

        sStatus = "Pending"
        If sMode <> "new" Then
            sStatus = "" & MyReader("status")
        End If

        If sMode <> "new" Then
            sDeskID = "" & MyReader("desk_id")
        End If
        If sMode = "new" Then
            sDeskID = sSelDeskID
        End If
        sFloorID = _Asset.GetFloorIDFromDeskID(cn, sDeskID)
        sDeskName = _Misc.GetFloorNameFromID(sFloorID, cn) & " - " & _Asset.GetDeskNameFromID(cn, sDeskID)

        ' Only the pending status decides whether the desk picker is clickable. No permission flag
        ' is checked here.
        If LCase(sStatus) = "pending" Then
            sHTML = "<div fieldname=""desk_id"" class=""bgdropdown"" " &
            " deskid=""" & sDeskID & """" &
            " floorid=""" & sFloorID & """" &
            " fieldtype=""readonly""" &
            " onclick=""BuildPopupDeskList('" & sRecID & "','move')"">" & HttpUtility.HtmlEncode(sDeskName) & "</div>"
        Else
            sHTML = "<div fieldname=""desk_id"" deskid=""" & sDeskID & """ floorid=""" & sFloorID & """ fieldtype=""readonly"">" & HttpUtility.HtmlEncode(sDeskName) & "</div>"
        End If

        Return sHTML
    End Function
    ''' <summary>
    ''' requestrec has the form "tab_id" and comes from the record, or from posted parm5 for a new
    ''' request. The tab selects which lookup supplies the title.
    ''' </summary>
    Function GetRequestFor(ByVal MyReader As Object, ByVal sRequestID As String, ByVal cn As Object, ByVal sMode As String) As String
        Dim sHTML As String
        Dim sRecID As String = ""
        Dim sTitle As String = ""
        Dim sTab As String = ""
        Dim requestrec As String = ""

        If sMode <> "new" Then
            requestrec = "" & MyReader.item("requestrec")
        Else
            requestrec = Request.Form("parm5")
        End If

        If requestrec <> "" Then
            ' Example: "Desk_42" has IndexOf("_") 4, so Mid from 6 gives id "42", and Mid(1, 4)
            ' lowercased gives tab "desk".
            sRecID = Mid(requestrec, requestrec.IndexOf("_") + 2)
            sTab = LCase(Mid(requestrec, 1, requestrec.IndexOf("_")))
        End If

        ' A tab other than asset, desk or employee leaves the title empty.
        If sTab <> "" And sRecID <> "" Then
            If sTab = "asset" Then
                sTitle = _Asset.GetAssetNameFromID(sRecID, cn)
            ElseIf sTab = "desk" Then
                sTitle = _Asset.GetDeskNameFromID(cn, sRecID)
            ElseIf sTab = "employee" Then
                sTitle = _Employee.GetEmpNameFromID(sRecID, cn)
            End If
        End If
        ' In live mode a link is built only when tab, id and title are all present. Otherwise the
        ' bare title is returned, which is empty when the lookup found nothing.
        If sMode = "live" Then
            If sTab <> "" AndAlso sRecID <> "" AndAlso sTitle <> "" Then
                sHTML = "<a href=""javascript:void(0)"" onclick=""sethash('#" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sTab & "_" & sRecID)) & "')"">" & HttpUtility.HtmlEncode(sTitle) & "</a>"
            Else
                sHTML = sTitle
            End If
        Else
            ' In edit and new modes the dropdown icon opens the request-for popup with the request
            ' id and current requestrec. The link's hash is completed on click from the recid
            ' attribute of the inner div, not from sRecID.
            sHTML = ""
            sHTML = sHTML & "<div class=""fldValue nodrag"">"
            sHTML = sHTML & "<svg class=""imgdropdown"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""LoadAjaxPopup('detailform.aspx', 'buildpopuprequestforlist', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sRequestID)) & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(requestrec)) & "');""><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
            sHTML = sHTML & "<a href=""javascript:void(0)"" onclick=""sethash('#" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sTab & "_")) & "' + $(this).find('div').attr('recid'))"">"
            sHTML = sHTML & "<div fieldname=""requestrec"" requestrec=""" & HttpUtility.HtmlAttributeEncode(requestrec) & """ fieldtype=""readonly"" style=""display:inline-block"">"
            sHTML = sHTML & HttpUtility.HtmlEncode(sTitle)
            sHTML = sHTML & "</div>"
            sHTML = sHTML & "</a>"
            sHTML = sHTML & "</div>"
        End If

        Return sHTML
    End Function

End Class
