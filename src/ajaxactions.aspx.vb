' Builds the HTML for every asset panel on one floor and returns it as one string. GetPanels_Asset
' loads the theme fields and template. It then asks GetPanel_IDList for the assets matched by the
' layers posted in "appliedlayers", and GetRequestRecIDs for the ids of open service requests.
' Each _assets row on the floor becomes a div whose layer class, request count, optional image and
' field spans come from those lookups. The ID and class lists are filled in parallel, so an
' asset's position in one gives its layer class in the other.
Imports HtmlAgilityPack
Imports System.Web.HttpUtility
Imports System.Text
Imports System.Net.Http

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' GetPanelThemeFields fills the field names, values, classes, label flags and stack flag
    ''' through the arguments passed to it. Each row then overwrites the value and class entries at
    ''' the same indexes as the field names. noCache is appended as-is to the image URL.
    ''' </summary>
    Public Function GetPanels_Asset(sProjectName As String, sRootPath As String, cn As Object, sFloorID As String, iFloorScale As Double, noCache As String) As String
        Dim sSQL As String
        Dim cmd, rsPanels
        Dim sTemplate As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim sLayerClass As String
        Dim sIDList As New List(Of String)
        Dim sClassList As New List(Of String)

        Dim sPanelFields As New ArrayList
        Dim sPanelFieldValues As New ArrayList
        Dim sFieldClasses As New ArrayList
        Dim bStack As Boolean = False
        Dim sShowLabels As New ArrayList

        Dim sAssetID As String
        Dim sPanelPositionInIDList As Integer
        Dim bInLayer As Boolean

        Dim sPanelClassFields As New ArrayList
        Dim sClass As String = ""
        Dim sAttributes As String = ""

        Dim sPanelStyle As String = ""
        Dim sImageStyle As String = ""

        Dim bHasPicture As Boolean = False
        Dim sImage As String


        Dim sRequestRecIDs As New List(Of String)

        _Asset.GetPanelThemeFields("", "asset", sRootPath, sProjectName, sPanelFields, sPanelFieldValues, sFieldClasses, cn, Page, sShowLabels, bStack)

        ' The picture decision is made once from the theme, so either every row looks for an image
        ' or none does.
        If sPanelFields.IndexOf("picture") > -1 Then bHasPicture = True


        sTemplate.Append(_Asset.GetPanelTemplate("assetpanel", sPanelFields, cn, "desk.svg", sShowLabels, bStack))

        sPanelClassFields = _Asset.GetPanelClassFields("asset", cn)

        ' Both lookups must finish before the row loop, which searches sIDList for each asset and
        ' counts its matches in sRequestRecIDs.
        GetPanel_IDList(sProjectName, cn, sFloorID, sIDList, sClassList, "asset")
        GetRequestRecIDs(cn, sRequestRecIDs)

        sSQL = "Select * from [_assets] where [floor_id] = @floorid"


        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        rsPanels = cmd.ExecuteReader

        Do While rsPanels.Read
            For Index = 0 To sPanelFields.Count - 1
                If Not LCase(sPanelFields(Index)) = "picture" Then 'images done through static markup, not a data field
                    ' The same list slots are reused for every row, so each non-picture slot is
                    ' reset here. The "" & prefix turns a database null into an empty string.
                    sPanelFieldValues(Index) = DecodeStoredPanelValue("" & rsPanels.Item(sPanelFields(Index)))

                    sFieldClasses(Index) = "canedit"
                    ' Desk id and desk name spans get no class, so only the other fields are
                    ' marked "canedit".
                    If LCase(sPanelFields(Index)) = "desk_id" Then sFieldClasses(Index) = ""
                    If LCase(sPanelFields(Index)) = "deskname" Then sFieldClasses(Index) = ""
                End If

            Next

            sAssetID = "" & rsPanels.Item("asset_id")
            sPanelPositionInIDList = sIDList.IndexOf(sAssetID)

            ' An asset not found in any applied layer gets no layer class. A found asset takes the
            ' class at the same index, so the third id in sIDList pairs with the third entry of
            ' sClassList.
            If sPanelPositionInIDList = -1 Then
                bInLayer = False
                sLayerClass = ""
            Else
                bInLayer = True
                sLayerClass = sClassList(sPanelPositionInIDList)
            End If

            GetPanelStyles("assetpanel", sPanelClassFields, sClass, sPanelStyle, rsPanels, bInLayer, sAssetID, sLayerClass, iFloorScale, bHasPicture)

            sAttributes = ""
            If bHasPicture Then
                sImage = "asset" & rsPanels.item("asset_id") & ".png"
                ' The file is checked on disk under the project's images folder. If it is missing,
                ' sAttributes stays empty and no img tag is written.
                If System.IO.File.Exists(sRootPath & sProjectName & "\images\" & sImage) Then
                    sAttributes = "src=""images/" & sImage & noCache & """"
                End If
            End If

            ' Check if the asset has service requests
            Dim requests = sRequestRecIDs.Where(Function(requestrec) requestrec = sAssetID).Count

            sTemplate.Append("<div")
            sTemplate.Append(" id ='" & sAssetID & "'")
            sTemplate.Append(" style='" & sPanelStyle & "'")
            ' The req attribute is written only when there is at least one open request and the
            ' session's permission object allows managing service requests.
            If requests > 0 And Session(sProjectName & "_Permissions").Manage_Service_Requests = True Then
                sTemplate.Append(" req='" & requests & "'")
            End If
            sTemplate.Append(" class=""" & sClass & """")

            If "" & rsPanels("CustomClickURL") <> "" Then sTemplate.Append(" customclickurl=""" & HtmlAttributeEncode("" & rsPanels("CustomClickURL")) & """")

            sTemplate.Append(">")

            If bHasPicture And sAttributes <> "" Then
                sTemplate.Append("<img " & sAttributes & " " & sImageStyle & " />")
            End If

            For Index = 0 To sPanelFields.Count - 1
                If Not LCase(sPanelFields(Index)) = "picture" Then 'images done through static markup, not a data field
                    Dim sLabel As String = ""
                    ' If the label flag list is shorter than the field list, the remaining fields
                    ' are left unlabelled.
                    If Index < sShowLabels.Count Then
                        If CBool(sShowLabels(Index)) Then
                            sLabel = "<span class=""ThemeFieldLabel"">" & HtmlEncode(sPanelFields(Index)) & ":</span> "
                        End If
                    End If
                    sTemplate.Append("<span f='" & HtmlAttributeEncode(sPanelFields(Index)) & "' class='" & HtmlAttributeEncode(CStr(sFieldClasses(Index))) & "'>" & sLabel & HtmlEncode(sPanelFieldValues(Index)) & "</span>")
                    ' In stacked layout each field goes on its own line; otherwise a space
                    ' separates the fields.
                    If bStack Then
                        sTemplate.Append("<br>")
                    Else
                        sTemplate.Append(" ")
                    End If
                End If

            Next
            sTemplate.Append("</div>")
        Loop
        rsPanels.Close()
        cmd.Dispose()
        Return sTemplate.ToString
    End Function

    ''' <summary>
    ''' Collects requestrec for every request whose status is not 'closed', keeping duplicates so
    ''' that the caller can count requests per asset. If the query fails, the list is left as it was
    ''' and no error is raised.
    ''' </summary>
    Public Sub GetRequestRecIDs(cn As Object, ByRef RequestRecIDs As List(Of String))
        Dim sSQL, cmd, rs
        sSQL = "select requestrec from _ServiceRequests where not status = 'closed'"

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        Try
            rs = cmd.ExecuteReader
        Catch ex As Exception
            cmd.Dispose()
            Exit Sub
        End Try

        Do While rs.Read
            RequestRecIDs.Add("" & rs.Item("requestrec"))
        Loop
        rs.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Fills the parallel ID and class lists from each name in the posted, comma-separated
    ''' "appliedlayers" value. An empty value leaves both lists untouched. sFormType chooses the id
    ''' column that is read from each layer's query.
    ''' </summary>
    Public Sub GetPanel_IDList(sProjectName As String, cn As Object, sFloorID As String, ByRef sIDList As List(Of String), ByRef sClassList As List(Of String), sFormType As String)
        Dim sSQL As String
        Dim cmd, rs
        Dim sLayer, sLayers As String
        Dim Index As Integer
        Dim sIDField As String = ""

        sLayers = Request.Form("appliedlayers")
        If Trim(sLayers) <> "" Then
            Dim sLayerList() As String = sLayers.Split(","c)

            If sFormType = "asset" Then
                sIDField = "asset_id"
            ElseIf sFormType = "desk" Then
                sIDField = "desk_id"
            ElseIf sFormType = "booking" Then
                sIDField = "booking_id"
            ElseIf sFormType = "employee" Then
                sIDField = "id"
            End If

            ' The set starts with the ids already in the list, so an id matched by several layers
            ' keeps only the first layer's class.
            Dim seenIDs As New HashSet(Of String)(sIDList)

            For Index = 0 To sLayerList.Length - 1
                sLayer = sLayerList(Index)
                ' Only the two built-in desk layers are matched case-insensitively by name; every
                ' other layer name goes through GetLayerSQL.
                If sFormType = "desk" And LCase(sLayer) = "unassigned desks" Then
                    GetPanel_IDArray_UnassignedDesks(cn, sIDList, sClassList, sFloorID, sLayer)
                    ' Records the ids the desk helper just appended, so that later layers do not
                    ' add them again.
                    Dim iUnassignedStart As Integer = seenIDs.Count
                    For n As Integer = iUnassignedStart To sIDList.Count - 1
                        seenIDs.Add(sIDList(n))
                    Next
                ElseIf sFormType = "desk" And LCase(sLayer) = "assigned desks" Then
                    GetPanel_IDArray_AssignedDesks(cn, sIDList, sClassList, sFloorID, sLayer)
                    Dim iAssignedStart As Integer = seenIDs.Count
                    For n As Integer = iAssignedStart To sIDList.Count - 1
                        seenIDs.Add(sIDList(n))
                    Next
                Else
                    sSQL = GetLayerSQL(cn, sLayer, sFormType)
                    ' When GetLayerSQL returns an empty query, the layer is skipped.
                    If sSQL <> "" Then
                        rs = Nothing
                        cmd = Nothing
                        Try
                            cmd = cn.CreateCommand
                            cmd.CommandText = sSQL
                            cmd.Parameters.AddWithValue("@floorid", sFloorID)
                            rs = cmd.ExecuteReader
                            Do While rs.Read
                                ' The layer's query must return a column named by sIDField and
                                ' accept the @floorid parameter.
                                Dim sID As String = "" & rs.Item(sIDField)
                                If seenIDs.Add(sID) Then
                                    sIDList.Add(sID)
                                    ' Spaces become underscores to form a CSS class, so the layer
                                    ' "Fire Exits" gives the class "Fire_Exits".
                                    sClassList.Add(sLayer.Replace(" ", "_"))
                                End If
                            Loop
                            rs.Close()
                            cmd.Dispose()
                        Catch ex As Exception
                            Dim sError As String = ex.Message
                        Finally
                            If rs IsNot Nothing Then rs.Close()
                            If cmd IsNot Nothing Then cmd.Dispose()
                        End Try
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends every desk on the floor whose id is not in the exclusion list. The list starts with
    ''' each employee's non-empty desk id. It is then passed to GetPanel_BookedDesks, which can
    ''' extend it before the floor's desks are filtered.
    ''' </summary>
    Public Sub GetPanel_IDArray_UnassignedDesks(cn As Object, ByRef sIDList As List(Of String), ByRef sClassList As List(Of String), sFloorID As String, sLayerName As String)
        Dim sSQL As String
        Dim rs, cmd
        Dim sAssignedDesks As New ArrayList
        Dim sDeskID As String

        sSQL = "SELECT Desk_id FROM  _Employees WHERE (NOT (Desk_id IS NULL)) AND (NOT (Desk_id = ''))"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        rs = cmd.ExecuteReader
        Do While rs.Read
            sAssignedDesks.Add(rs.Item("desk_id"))
        Loop
        rs.Close()
        cmd.Dispose()

        GetPanel_BookedDesks(sAssignedDesks, cn, sFloorID)

        sSQL = "SELECT desk_id FROM _Desks where _desks.floor_id = @floorid"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        rs = cmd.ExecuteReader
        Do While rs.Read
            sDeskID = rs.Item("desk_id")
            ' Each desk does a linear search of the exclusion list, and the desks appended here
            ' are not checked against the seen-id set used by the caller.
            If sAssignedDesks.IndexOf(sDeskID) = -1 Then
                sIDList.Add(sDeskID)
                sClassList.Add(sLayerName.Replace(" ", "_"))
            End If
        Loop
        rs.Close()
        cmd.Dispose()
    End Sub

End Class
