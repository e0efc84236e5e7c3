Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Linq
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports _Shared.Extensions

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves every panel posted in jsonpanels. The arrays panelhtml, x, y, w and h run in parallel,
    ''' so index i in each describes one panel. Each panel's HTML is parsed, its canedit spans
    ''' become column values, and the matching row is inserted (newpanel="true") or updated, with an
    ''' action logged each time. Each panel runs its own command, so panels written before an
    ''' exception stay saved. An exception replies "Error: " plus the message, and success replies
    ''' with an empty body.
    ''' </summary>
    Sub SaveFloorPanels()
        Dim objDb As Object
        Dim sql As String
        Dim strL As String
        Dim strT As String
        Dim strW As String
        Dim strH As String
        Dim objCmd As Object
        Dim strPicAlign As String
        Dim strTable As String
        Dim strPanelid As String
        Dim strHTML As String
        Dim strHTMLInner As String
        Dim strType As String
        Dim strClass As String
        Dim strAssetDeskID As String
        ' One document is reused; LoadHtml replaces its content for each panel.
        Dim htmSave As New HtmlAgilityPack.HtmlDocument
        Dim strField As String
        Dim strParam As String
        Dim strValue As String
        Dim tmpFields As String = ""
        Dim tmpParams As String = ""
        Dim strNewPanel As String = ""
        Dim strJSON As String
        Dim strRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim strDBName As String = Request.Form("projectname")

        If Me.RequireManagePermission(strDBName) = False Then
            Exit Sub
        End If


        Dim strFloorID As String = Request.Form("floorid")
        strJSON = Request.Unvalidated.Form("jsonpanels")
        ' Runs after the permission check. A lock message ends the request with no body written.
        Dim strLockingFlag As String = _Misc.GetLockMsg(strRoot, strDBName)
        If strLockingFlag <> "" Then Exit Sub


        'deserialize JSON string into a dictionary list
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim values As Dictionary(Of String, Object)
        ' Expected shape: {"panelhtml":["%3Cdiv
        ' ..."],"x":["10.5px"],"y":[...],"w":[...],"h":[...]}.
        values = jss.Deserialize(Of Dictionary(Of String, Object))(strJSON)

        _Misc.opendb(objDb, strRoot, strDBName)

        Try
            Dim dblProjScale As Double = _Misc.GetFloorScale(objDb, strFloorID)

            ' The loop count comes from panelhtml, so x, y, w and h need at least as many entries.
            For i = 0 To values("panelhtml").count - 1

                strPicAlign = ""
                strNewPanel = ""
                Dim strLeft As String = values("x")(i)
                Dim strTop As String = values("y")(i)
                Dim strWidth As String = values("w")(i)
                Dim strHeight As String = values("h")(i)

                ' On a culture whose separator is a comma, "10.5" becomes "10,5", so the later
                ' implicit conversions and CDbl parse it under that culture.
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
                    'for non US round robin if JS returns UK formats
                    strLeft = strLeft.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    strTop = strTop.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    strWidth = strWidth.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    strHeight = strHeight.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                End If

                ' "px" is stripped in any case, so "120px" becomes "120".
                strLeft = Replace(strLeft, "px", "", 1, -1, CompareMethod.Text)
                strTop = Replace(strTop, "px", "", 1, -1, CompareMethod.Text)
                strWidth = Replace(strWidth, "px", "", 1, -1, CompareMethod.Text)
                strHeight = Replace(strHeight, "px", "", 1, -1, CompareMethod.Text)

                ' An auto or empty size is stored as -1. The "auto" match is case-sensitive.
                If strWidth = "auto" Or strWidth = "" Then
                    strWidth = "-1"
                End If

                If strHeight = "auto" Or strHeight = "" Then
                    strHeight = "-1"
                End If


                'adjust panel position for proj scale
                strLeft = strLeft / dblProjScale
                strTop = strTop / dblProjScale

                ' Each panelhtml entry is URL-encoded markup and must be decoded before parsing.
                strHTML = values("panelhtml")(i)
                strHTML = HttpUtility.UrlDecode(strHTML)

                htmSave.LoadHtml(strHTML)

                ' The first child must be the panel element. Its id is the record id, its newpanel
                ' attribute chooses insert or update, and its class chooses the table. A missing
                ' class attribute throws and produces the error reply.
                strPanelid = htmSave.DocumentNode.FirstChild.Id

                If IsNothing(htmSave.DocumentNode.FirstChild.Attributes("newpanel")) = False Then
                    strNewPanel = htmSave.DocumentNode.FirstChild.Attributes("newpanel").Value
                End If

                strClass = htmSave.DocumentNode.FirstChild.Attributes("class").Value

                ' Class substrings are tested in the order desk, asset, employee, and the first
                ' match sets the type.
                If strClass.IndexOf("deskpanel") > -1 Then
                    strType = "desk"

                ElseIf strClass.IndexOf("assetpanel") > -1 Then
                    strType = "asset"

                ElseIf strClass.IndexOf("employeepanel") > -1 Then
                    strType = "employee"
                End If

                'is there an asset id (maybe new so blank)
                If IsNothing(htmSave.DocumentNode.FirstChild.Attributes("deskid")) = False Then
                    strAssetDeskID = htmSave.DocumentNode.FirstChild.Attributes("deskid").Value
                Else
                    strAssetDeskID = ""
                End If

                ' The checks run right, left, top, bottom and ignore case, so the last match wins:
                ' "Alignleft Aligntop" gives "top".
                If InStr(strClass, "Alignright", CompareMethod.Text) > 0 Then
                    strPicAlign = "right"
                End If

                If InStr(strClass, "Alignleft", CompareMethod.Text) > 0 Then
                    strPicAlign = "left"
                End If

                If InStr(strClass, "Aligntop", CompareMethod.Text) > 0 Then
                    strPicAlign = "top"
                End If

                If InStr(strClass, "Alignbottom", CompareMethod.Text) > 0 Then
                    strPicAlign = "bottom"
                End If

                ' The command collects field parameters while the spans are read. The fixed
                ' parameters are added after the SQL is built.
                objCmd = objDb.CreateCommand

                ' These three strings are built in lockstep. tmpFields holds "[f] = @f, " for
                ' UPDATE, tmpParams holds "[f], " for the INSERT column list, and strTable holds
                ' "@f, " for the INSERT value list.
                tmpFields = ""
                tmpParams = ""
                strTable = ""

                Dim strNewAssetID As String = ""

                ' Only descendant spans whose class contains "canedit" (in any case) become
                ' fields, and their f attribute names the column.
                If IsNothing(htmSave.DocumentNode.FirstChild.SelectNodes(".//span")) = False Then
                    For Each span In htmSave.DocumentNode.FirstChild.SelectNodes(".//span")
                        Dim strSpanClass As String = ""

                        If IsNothing(span.Attributes("class")) = False Then
                            strSpanClass = span.Attributes("class").Value
                        End If

                        If InStr(strSpanClass, "canedit", CompareMethod.Text) > 0 Then

                            strField = span.Attributes("f").Value
                            ' Non-word characters become underscores, so field "Cost Centre" binds
                            ' as @Cost_Centre.
                            strParam = System.Text.RegularExpressions.Regex.Replace(strField, "\W", "_")

                            ' Label spans are removed first so that InnerText holds only the
                            ' value.
                            Dim NodeCollection = span.SelectNodes(".//span[contains(@class,'ThemeFieldLabel')]")
                            If NodeCollection IsNot Nothing Then
                                For Each label In NodeCollection
                                    label.ParentNode.RemoveChild(label)
                                Next

                            End If

                            ' Entities are decoded, non-breaking spaces become spaces and the
                            ' result is trimmed, so "&nbsp;Room&amp;1 " becomes "Room&1".
                            strValue = HtmlAgilityPack.HtmlEntity.DeEntitize(span.InnerText).Replace(ChrW(160), " ").Trim

                            ' A Float column with non-numeric text is stored as 0, including empty
                            ' text.
                            If GetPanelFieldDBType(strField, strType, objDb) = SqlDbType.Float And IsNumeric(strValue) = False Then
                                strValue = 0
                            End If


                            ' This name feeds the desk-change record and the action log: the asset
                            ' name, the desk name, or the employee's first and last name.
                            If LCase(strType) = "asset" And LCase(strField) = "name" Then
                                strNewAssetID = strValue
                            End If

                            If LCase(strType) = "desk" And LCase(strField) = "deskname" Then
                                strNewAssetID = strValue
                            End If

                            ' First name is prepended and last name appended with a space, so
                            ' either span order gives "Ann Lee". Lastname first gives " Lee", then
                            ' "Ann" & " Lee".
                            If LCase(strType) = "employee" And LCase(strField) = "firstname" Then
                                strNewAssetID = strValue & strNewAssetID
                            End If

                            If LCase(strType) = "employee" And LCase(strField) = "lastname" Then
                                strNewAssetID = strNewAssetID & " " & strValue
                            End If

                            ' Brackets with ] doubled keep the field one identifier: "a]b" becomes
                            ' "[a]]b]".
                            tmpFields = tmpFields & "[" & Replace(strField, "]", "]]") & "]" & " = @" & strParam & ", "
                            tmpParams = tmpParams & "[" & Replace(strField, "]", "]]") & "]" & ", "
                            strTable = strTable & "@" & strParam & ", "
                            objCmd.Parameters.AddWithValue("@" & strParam, strValue)
                        End If


                    Next
                End If

                'keep a note of what desk this employee is on
                _Employee.RecordEmployeeDeskChange(strDBName, strPanelid, strAssetDeskID, strNewAssetID, objDb, Page)


                ' Only the exact text "true" takes the insert path; any other value or a missing
                ' attribute updates.
                If strNewPanel = "true" Then

                    ' Defaults go after the posted fields as literals in the same two lists, and
                    ' fields already posted are skipped.
                    AddDefaultValues(strType, strDBName, tmpParams, strTable, objDb)

                    If LCase(strType) = "employee" Then
                        ' INSERT ... SELECT pairs columns with values by position, so this column
                        ' order must match the SELECT list below exactly.
                        sql = "INSERT INTO [_Employees] ("

                        sql = sql & "[id], "
                        sql = sql & "[floor_id], "
                        sql = sql & tmpParams
                        sql = sql & "[width], "
                        sql = sql & "[height], "
                        sql = sql & "[picalign], "
                        sql = sql & "[desk_id],"
                        sql = sql & "[left], "
                        sql = sql & "[top]"
                        sql = sql & ")"
                        sql = sql & " SELECT "

                        sql = sql & "@panelid, "
                        sql = sql & "@floorid, "
                        sql = sql & strTable
                        sql = sql & "@w, "
                        sql = sql & "@h, "
                        sql = sql & "@picalign, "
                        sql = sql & "@empdeskid, "
                        sql = sql & "@x, "
                        sql = sql & "@y"


                        _Misc.RecordAction(strDBName, objDb, "Add Employee", "Added '" & strNewAssetID & "' to floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)

                    ElseIf LCase(strType) = "asset" Then
                        sql = "INSERT INTO [_Assets] ("

                        sql = sql & "[asset_id], "
                        sql = sql & "[floor_id], "
                        sql = sql & tmpParams
                        sql = sql & "[width], "
                        sql = sql & "[height], "
                        sql = sql & "[picalign], "
                        sql = sql & "[left], "
                        sql = sql & "[top]"
                        sql = sql & ")"
                        sql = sql & " SELECT "

                        sql = sql & "@panelid, "
                        sql = sql & "@floorid, "
                        sql = sql & strTable
                        sql = sql & "@w, "
                        sql = sql & "@h, "
                        sql = sql & "@picalign, "
                        sql = sql & "@x, "
                        sql = sql & "@y"


                        _Misc.RecordAction(strDBName, objDb, "Add Asset", "Added '" & strNewAssetID & "' to floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)

                    Else
                        ' Any type other than employee or asset is saved as a desk.
                        sql = "INSERT INTO [_Desks] ("

                        sql = sql & "[desk_id], "
                        sql = sql & "[floor_id], "
                        sql = sql & tmpParams
                        sql = sql & "[width], "
                        sql = sql & "[height], "
                        sql = sql & "[picalign], "

                        ' This test and the one in the value list must agree, or columns and
                        ' values shift. The search is case-sensitive and also sees defaults added
                        ' above, so '[all]' is used only when no posted value or default supplied
                        ' depts_can_book.
                        If tmpParams.IndexOf("[depts_can_book]") = -1 Then
                            sql = sql & "[depts_can_book], "
                        End If

                        sql = sql & "[left], "
                        sql = sql & "[top]"
                        sql = sql & ")"
                        sql = sql & " SELECT "

                        sql = sql & "@panelid, "
                        sql = sql & "@floorid, "
                        sql = sql & strTable
                        sql = sql & "@w, "
                        sql = sql & "@h, "
                        sql = sql & "@picalign, "

                        If tmpParams.IndexOf("[depts_can_book]") = -1 Then
                            sql = sql & "'[all]', "
                        End If

                        sql = sql & "@x, "
                        sql = sql & "@y"
                        _Misc.RecordAction(strDBName, objDb, "Add Desk", "Added '" & strNewAssetID & "' to floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)
                    End If


                Else

                    'Track movement
                    RecordMovePanelAction(strDBName, strPanelid, strLeft, strTop, strFloorID, LCase(strType), strNewAssetID, objDb)

                    ' The update also writes floor_id, so saving a panel from this floor moves the
                    ' row to this floor. Only employees also write desk_id.
                    If LCase(strType) = "employee" Then

                        sql = "UPDATE [_Employees] SET "
                        sql = sql & tmpFields
                        sql = sql & "[width] = @w, "
                        sql = sql & "[height] = @h, "
                        sql = sql & "[picalign] = @picalign, "
                        sql = sql & "[floor_id] = @floorid, "
                        sql = sql & "[desk_id] = @empdeskid, "
                        sql = sql & "[left] = @x, "
                        sql = sql & "[top] = @y"
                        sql = sql & " WHERE [id] = @panelid"

                        _Misc.RecordAction(strDBName, objDb, "Edit Employee", "Edited '" & strNewAssetID & "' on floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)


                    ElseIf LCase(strType) = "asset" Then
                        sql = "UPDATE [_Assets] SET "
                        sql = sql & tmpFields
                        sql = sql & "[width] = @w, "
                        sql = sql & "[height] = @h, "
                        sql = sql & "[picalign] = @picalign, "
                        sql = sql & "[floor_id] = @floorid, "
                        sql = sql & "[left] = @x, "
                        sql = sql & "[top] = @y"
                        sql = sql & " WHERE [asset_id] = @panelid"
                        _Misc.RecordAction(strDBName, objDb, "Edit Asset", "Edited '" & strNewAssetID & "' on floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)

                    Else
                        sql = "UPDATE [_Desks] SET "
                        sql = sql & tmpFields
                        sql = sql & "[width] = @w, "
                        sql = sql & "[height] = @h, "
                        sql = sql & "[picalign] = @picalign, "
                        sql = sql & "[floor_id] = @floorid, "
                        sql = sql & "[left] = @x, "
                        sql = sql & "[top] = @y"
                        sql = sql & " WHERE [desk_id] = @panelid"
                        _Misc.RecordAction(strDBName, objDb, "Edit Desk", "Edited '" & strNewAssetID & "' on floor '" & _Misc.GetFloorNameFromID(strFloorID, objDb) & "'", Me.Request, Me.Session)

                    End If


                End If

                ' The fixed parameters are added to every command whether or not this statement
                ' names them; for example, asset and desk SQL never uses @empdeskid. CDbl parses
                ' under the current culture, so a size such as "50%" throws and ends the save with
                ' the error reply.
                objCmd.CommandText = sql
                objCmd.Parameters.AddWithValue("@panelid", strPanelid)
                objCmd.Parameters.AddWithValue("@floorid", strFloorID)
                objCmd.Parameters.AddWithValue("@picalign", strPicAlign)
                objCmd.Parameters.AddWithValue("@empdeskid", strAssetDeskID)
                objCmd.Parameters.AddWithValue("@x", CDbl(strLeft))
                objCmd.Parameters.AddWithValue("@y", CDbl(strTop))
                objCmd.Parameters.AddWithValue("@w", CDbl(strWidth))
                objCmd.Parameters.AddWithValue("@h", CDbl(strHeight))

                objCmd.ExecuteNonQuery()
                objCmd.Dispose()

                'new employees get the default staff security group
                If strNewPanel = "true" AndAlso LCase(strType) = "employee" Then
                    ' When no group named "staff" exists, the new employee's group is left as the
                    ' insert set it.
                    Dim strGroupID As String = _Misc.GetGroupIDFromName("staff", objDb)
                    If strGroupID <> "" Then
                        Dim objGroupCmd As Object = objDb.CreateCommand
                        ' Only an empty or null group is filled, so a group posted on the panel or
                        ' supplied as a default is kept.
                        objGroupCmd.CommandText = "UPDATE [_Employees] SET [SecurityGroup_id] = @gid WHERE [id] = @eid AND ([SecurityGroup_id] IS NULL OR [SecurityGroup_id] = '')"
                        objGroupCmd.Parameters.AddWithValue("@gid", strGroupID)
                        objGroupCmd.Parameters.AddWithValue("@eid", strPanelid)
                        objGroupCmd.ExecuteNonQuery()
                        objGroupCmd.Dispose()
                    End If
                End If
            Next

            objDb.Close()

        Catch ex As Exception
            ' Close failures are swallowed so that the error message is still written.
            Try
                If objDb IsNot Nothing Then objDb.Close()
            Catch ignored As Exception : End Try

            ' Panels processed before the failing one keep their saved rows.
            Response.Clear()
            Response.Write("Error: " & ex.Message)
            Response.End()
            Exit Sub
        End Try

        ' An empty body means every panel was saved.
        Response.Clear()
        Response.Write("")
        Response.End()

        Exit Sub
    End Sub

End Class
