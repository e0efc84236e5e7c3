Imports System.Web
''' <summary>
''' An ASP.NET page that answers posted Ajax actions for map layers stored in the project's _Layers
''' table. Page_Load checks the session, then picks a handler from the lowercased "action" field;
''' saving and deleting also need the session's Edit_Side_Menu permission. ShowLayerForm fills the
''' page's server controls so the normal page render returns the edit form, and DeleteLayer also
''' lets the render continue. SaveLayer and ShowVisibleLayersList clear the response, write their
''' own text and end it. The list's edit and add buttons post back "showlayerform" with a layer id
''' in parm1 and a mode in parm2.
''' </summary>
Public Class Layer
    Inherits System.Web.UI.Page

    Protected WithEvents txtLayerName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblLayerType As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lstLayerType As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents divLayerSQL As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtLayerSQL As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtLayerOrder As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents chkApplied As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents btnDeleteLayer As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents divLayerOpacity As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rngOpacity As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblOpacityValue As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLayerScope As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents radScopeGlobal As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents radScopeFloor As Global.System.Web.UI.HtmlControls.HtmlInputRadioButton

    ''' <summary>
    ''' Any other action value matches no Case, so nothing is done beyond the page's own render.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If _Misc.SessionOK(_Misc.GetRoot_FromEngine(Request), Request.Form("projectname"), Page) Then

            Select Case LCase(Request.Form("action"))

                Case "showlayerform"
                    ShowLayerForm()
                Case "savelayer"
                    ' The permissions object is kept in session under the project name plus
                    ' "_Permissions" and read late-bound. Without the flag, the save is skipped
                    ' silently.
                    If Session(Request.Form("projectname") & "_Permissions").Edit_Side_Menu = True Then SaveLayer()
                Case "deletelayer"
                    If Session(Request.Form("projectname") & "_Permissions").Edit_Side_Menu = True Then DeleteLayer()
                Case "showvisiblelayerslist"
                    ShowVisibleLayersList()

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Reads the layer id from parm1 and the mode from parm2. "new" sets defaults without opening
    ''' the database, and any other mode loads the matching row into the controls.
    ''' </summary>
    Sub ShowLayerForm()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")
        Dim layerid As String = Request.Form("parm1")
        Dim mode As String = Request.Form("parm2")
        Dim layername As String, checkwhere As String
        Dim cn As Object
        Dim rstLayer As Object, cmdLayer As Object
        rngOpacity.Attributes("type") = "range" ' Mono's parser takes only type="text" for this server input

        ' A new layer starts applied, with order 1, no delete button, the opacity block hidden and
        ' global scope.
        If mode = "new" Then

            lblLayerType.Visible = False
            chkApplied.Checked = True
            txtLayerOrder.Value = "1"
            btnDeleteLayer.Visible = False

            ' Default opacity slider to show for new annotation layer
            divLayerOpacity.Style.Item("display") = "none"

            ' Default scope to global for new layer
            radScopeGlobal.Checked = True

        Else

            Call _Misc.opendb(cn, sRoot, projectname)

            checkwhere = "SELECT * from _Layers"
            ' Inside this branch mode is never "new", so the WHERE filter is always added and at
            ' most the one matching row is read.
            If mode <> "new" Then checkwhere += " WHERE layer_id = @layerid"

            cmdLayer = cn.CreateCommand
            cmdLayer.CommandText = checkwhere
            cmdLayer.Parameters.AddWithValue("@layerid", layerid)
            rstLayer = cmdLayer.ExecuteReader

            ' When no row matches, the controls keep their markup values, and the reader and
            ' connection are still closed below.
            If rstLayer.Read = True Then

                ' Prefixing with "" turns a DBNull column into an empty string rather than failing
                ' the assignment.
                layername = "" & rstLayer.Item("layername")
                txtLayerName.Value = layername
                txtLayerName.Attributes.Item("layerid") = "" & rstLayer.Item("layer_id")
                txtLayerSQL.Value = "" & rstLayer.Item("layersql")
                txtLayerOrder.Value = "" & rstLayer.Item("layerorder")
                chkApplied.Checked = rstLayer.Item("applied")
                lblLayerType.InnerText = "" & rstLayer.Item("layertype")
                lstLayerType.Visible = False

                ' The two desk layers are matched by name without regard to case. Their name is
                ' made read-only, their SQL box is hidden and they cannot be deleted from this
                ' form.
                If LCase(layername) = "assigned desks" Or LCase(layername) = "unassigned desks" Then
                    txtLayerName.Disabled = True
                    txtLayerSQL.Style.Item("display") = "none"
                    btnDeleteLayer.Visible = False
                End If

                ' Annotation layers have no SQL, so the SQL block is hidden and the opacity and
                ' scope controls are filled in instead.
                If LCase("" & rstLayer.Item("layertype")) = "annotation" Then

                    divLayerSQL.Style.Item("display") = "none"

                    ' Opacity
                    Dim opacityValue As Double = 1.0
                    ' Any error reading or converting the column leaves the default of 1.0 (fully
                    ' opaque).
                    Try
                        If Not IsDBNull(rstLayer.Item("opacity")) Then opacityValue = CDbl(rstLayer.Item("opacity"))
                    Catch ex As Exception
                    End Try
                    ' The stored 0 to 1 fraction becomes a slider percent. For example, 0.35 gives
                    ' 35 and "35%". CInt rounds halves to even, so 0.125 gives 12.
                    rngOpacity.Value = CInt(opacityValue * 100).ToString()
                    lblOpacityValue.InnerHtml = CInt(opacityValue * 100) & "%"
                    divLayerScope.Style.Item("display") = ""

                    ' Scope
                    Dim layerscope As String = "global"
                    Try
                        If Not IsDBNull(rstLayer.Item("scope")) Then layerscope = "" & rstLayer.Item("scope")
                    Catch ex As Exception
                    End Try
                    ' Only "floor" (any case) selects floor scope. NULL, a read error or any other
                    ' text selects global.
                    If LCase(layerscope) = "floor" Then
                        radScopeFloor.Checked = True
                    Else
                        radScopeGlobal.Checked = True
                    End If

                Else

                    divLayerOpacity.Style.Item("display") = "none"

                End If

            End If

            ' The reader is closed before its command and connection are released.
            rstLayer.Close()
            cmdLayer.Dispose()
            cn.Close()

        End If

    End Sub
    ''' <summary>
    ''' Reads the fields posted by the form ("mode" and "layerid" here, not parm1 and parm2) and
    ''' validates them. It writes one message as the whole response, where an empty message means
    ''' the save went through.
    ''' </summary>
    Sub SaveLayer()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")
        Dim mode As String = Request.Form("mode")
        Dim layerid As String = Request.Form("layerid")
        Dim layername As String = Request.Form("layername")
        ' Names longer than 50 characters are cut. A 60-character name keeps its first 50.
        If Len(layername) > 50 Then layername = Left(layername, 50)
        Dim layertype As String = Request.Form("layertype")
        ' Read through Unvalidated so ASP.NET request validation does not reject SQL text that
        ' contains markup-like characters.
        Dim layersql As String = Request.Unvalidated.Form("layersql")
        Dim layerorder As Integer = 0, applied As Boolean, opacity As Double, scope As String, floorid As String
        Dim lockMsg As String = ""
        Dim cn As Object
        Dim cmdLayer As Object, checkwhere As String

        ' When the project is locked, the lock message is sent and Response.End stops the request
        ' before any validation runs.
        lockMsg = _Misc.GetLockMsg(sRoot, projectname)
        If lockMsg <> "" Then
            Response.Clear()
            Response.Write(lockMsg)
            Response.End()
        End If

        ' lockMsg is reused as the validation message. Each later failing check overwrites it, so
        ' only the last failure is reported. A blank name together with order "x" reports "Layer
        ' order must be a number".
        If Trim(layername) = "" Then
            lockMsg = "Layer name cannot be blank"
        End If

        If Trim(layertype) = "" Then
            lockMsg = "Select layer type"
        End If

        ' The comparison is case-sensitive, so SQL is required for every type except exactly
        ' "annotation".
        If layertype <> "annotation" And Trim(layersql) = "" Then
            lockMsg = "Layer SQL cannot be blank"
        End If

        Dim possibleInt As String = Request.Form("layerorder")
        Dim result As Integer = 1

        ' Only text that Integer.TryParse accepts reaches CInt. "2.5" or "" fails here and sets
        ' the message.
        If Integer.TryParse(possibleInt, result) Then
            layerorder = CInt(Request.Form("layerorder"))
        Else
            lockMsg = "Layer order must be a number"
        End If

        If lockMsg = "" Then

            ' The posted value must be text CBool can convert, such as "true" or "false".
            applied = CBool(Request.Form("applied"))

            opacity = 1.0
            Dim opacityStr As String = Request.Form("opacity")
            ' The default is 1.0 when the field is missing or empty. A present but unparseable
            ' value becomes 0, because TryParse sets its output to 0 on failure. Parsed values are
            ' clamped to 0..1, so "1.5" stores 1.
            If opacityStr <> "" AndAlso opacityStr IsNot Nothing Then
                Double.TryParse(opacityStr, opacity)
                If opacity < 0 Then opacity = 0
                If opacity > 1 Then opacity = 1
            End If

            ' Any type starting with "desk" in any case is stored as "desk". For example, "Desks"
            ' becomes "desk".
            If LCase(Left(layertype, 4)) = "desk" Then
                layertype = "desk"
            End If

            ' Scope: only applies to annotation layers
            scope = LCase(Trim(Request.Form("layerscope") & ""))
            ' Any scope other than "floor" becomes global, and non-annotation layers are global
            ' whatever was posted.
            If scope <> "floor" Then scope = "global"
            If layertype <> "annotation" Then scope = "global"

            'if scope is floor, then set @FloorId
            floorid = ""
            ' Floor scope needs the current floor id, and a blank id falls back to global. A
            ' floor_id is therefore stored only for floor-scoped annotation layers.
            If scope = "floor" Then
                floorid = Request.Form("currentfloorid") & ""
                If Trim(floorid) = "" Then scope = "global"
            End If

            Call _Misc.opendb(cn, sRoot, projectname)
            cmdLayer = cn.CreateCommand

            If mode = "new" Then

                ' In new mode the posted layerid is replaced, so the client's value is ignored.
                layerid = _Misc.GetUniqueID() ' set unique id for new layer
                checkwhere = "INSERT INTO [_Layers] ([layer_id],[layername],[layertype],[layersql],[layerorder],[applied],[opacity],[scope],[floor_id]) SELECT @layerid, @layername, @layertype, @layersql, @layerorder, @applied, @opacity, @scope, @floorid"

            Else

                ' layer_id is set from the same parameter used in the WHERE clause, so the id
                ' itself does not change.
                checkwhere = "UPDATE [_Layers] SET [layer_id] = @layerid, [layername] = @layername, [layertype] = @layertype, [layersql] = @layersql, [layerorder] = @layerorder, [applied] = @applied, [opacity] = @opacity, [scope] = @scope, [floor_id] = @floorid WHERE [layer_id] = @layerid"

            End If

            cmdLayer.Parameters.AddWithValue("@layerid", layerid)
            cmdLayer.Parameters.AddWithValue("@layername", layername)
            cmdLayer.Parameters.AddWithValue("@layertype", layertype)
            cmdLayer.Parameters.AddWithValue("@layersql", layersql)
            cmdLayer.Parameters.AddWithValue("@layerorder", layerorder)
            cmdLayer.Parameters.AddWithValue("@applied", applied)
            cmdLayer.Parameters.AddWithValue("@opacity", opacity)
            cmdLayer.Parameters.AddWithValue("@scope", scope)
            ' An empty floor id is stored as NULL. If() returns Object here so either branch fits
            ' the parameter.
            cmdLayer.Parameters.AddWithValue("@floorid", If(floorid <> "", floorid, DBNull.Value))

            cmdLayer.CommandText = checkwhere
            cmdLayer.ExecuteNonQuery()
            cmdLayer.Dispose()

            ' The audit entry is written on the still-open connection, so it must come before
            ' cn.Close.
            If mode = "new" Then
                _Misc.RecordAction(projectname, cn, "Add Layer", "Added Layer: '" & layername & "'", Request, Session)
            Else
                _Misc.RecordAction(projectname, cn, "Edit Layer", "Edited Layer: '" & layername & "'", Request, Session)
            End If

            cn.Close()

        End If

        ' Output to control
        Response.Clear()
        ' The caller treats an empty response as success and any text as the message to show.
        Response.Write(lockMsg)
        Response.End()

    End Sub
    ''' <summary>
    ''' Deletes a layer only when the project is not locked. Otherwise it does nothing and writes no
    ''' message.
    ''' </summary>
    Sub DeleteLayer()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")
        Dim cn As Object
        Dim cmdLayer As Object
        Dim checkwhere As String
        Dim layerid As String = Request.Form("layerid")
        Dim layername As String = Request.Form("layername")
        Dim layertype As String = Request.Form("layertype")

        If _Misc.GetLockMsg(sRoot, projectname) = "" Then

            Call _Misc.opendb(cn, sRoot, projectname)

            ' This runs while the row still exists in _Layers, before the DELETE below removes it.
            _RecycleBin.MoveToRecycleBin(sRoot, projectname, "layer", layerid, cn, Request, Session)

            ' Delete from database
            checkwhere = "Delete from [_Layers] where layer_id = @layerid"

            cmdLayer = cn.CreateCommand
            cmdLayer.Parameters.AddWithValue("@layerid", layerid)
            cmdLayer.CommandText = checkwhere
            cmdLayer.ExecuteNonQuery()
            cmdLayer.Dispose()

            ' The log text uses the layername posted by the client, not a value read from the
            ' database.
            _Misc.RecordAction(projectname, cn, "Delete Layer", "Deleted Layer: '" & layername & "'", Request, Session)

            cn.Close()

        End If

    End Sub
    ''' <summary>
    ''' parm1 is a comma-separated list of currently visible layer names, and parm2 is the current
    ''' floor id. Returns the HTML for a modal dialog with one toggle per layer.
    ''' </summary>
    Sub ShowVisibleLayersList()

        Dim result As String = ""
        Dim checkwhere As String
        Dim cmdLayers As Object, rstLayers As Object, cn As Object
        Dim projectname As String, sRoot As String, layername As String, layerid As String, checked As String
        Dim i As Integer = 0
        sRoot = _Misc.GetRoot_FromEngine(Request)
        projectname = Request.Form("projectname")
        ' Database names are lowercased before the lookup, so entries in parm1 must already be
        ' lowercase to match. For example, "assigned desks,notes" checks those two layers.
        Dim arrVisibleLayers As String() = Request.Form("parm1").Split(",")
        Dim currentFloorId As String = Request.Form("parm2") & ""

        Call _Misc.opendb(cn, sRoot, projectname)

        result &= "<div Class=""modal-header"">"
        result &= "<h4 Class=""modal-title"">Visible Layers</h4>"
        result &= "<Button type=""button"" Class=""close"" onclick=""$('#divPopupDialog').modal('hide');"">&times;</button>"
        result &= "</div>"
        result &= "<div id=""divLayerList"" class=""modal-body"">"

        ' Returns unscoped and global layers plus those tied to the current floor. An empty floor
        ' id is sent as NULL, and "[floor_id] = NULL" matches no row under standard NULL
        ' comparison, so only unscoped and global layers appear.
        checkwhere = "Select * from _Layers WHERE ([scope] IS NULL OR LOWER([scope]) = 'global' OR [floor_id] = @currentfloorid) order by [layerorder]"

        cmdLayers = cn.CreateCommand
        cmdLayers.CommandText = checkwhere
        cmdLayers.Parameters.AddWithValue("@currentfloorid", If(currentFloorId <> "", currentFloorId, DBNull.Value))
        rstLayers = cmdLayers.ExecuteReader
        While rstLayers.Read

            layerid = "" & rstLayers.Item("layer_id")
            layername = "" & rstLayers.Item("layername")
            checked = ""

            ' The counter gives each checkbox and label a matching id: "layer1", "layer2", and so
            ' on.
            i += 1

            If Array.IndexOf(arrVisibleLayers, LCase(layername)) > -1 Then checked = " checked "
            result &= "<div Class=""custom-control custom-switch"" style=""height:34px"">"
            ' Id and name go into attributes HTML-attribute-encoded, so quotes in a name cannot
            ' end the attribute.
            result &= "<input type=""checkbox"" class=""custom-control-input"" id=""layer" & i & """ " & checked & " layerid=""" & HttpUtility.HtmlAttributeEncode(layerid) & """ layername=""" & HttpUtility.HtmlAttributeEncode(layername) & """>"
            result &= "<Label class=""custom-control-label"" for=""layer" & i & """ style=""font-size:18px; line-height:24px;"">" & HttpUtility.HtmlEncode(layername) & "</label>"

            If Session(projectname & "_Permissions").Edit_Side_Menu = True Then
                ' The id sits in a quoted JavaScript argument inside an onclick attribute. It is
                ' therefore encoded for JavaScript first and then for the HTML attribute, inner
                ' context first.
                result &= "<span class=""sm-edit-btn"" style=""cursor:pointer;margin-left:4px;"" title=""Edit Layer"" onclick=""LoadAjaxPopup('layer.aspx', 'showlayerform','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(layerid)) & "','edit')""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M11 4H4a2 2 0 0 0-2 2v14a2 2 0 0 0 2 2h14a2 2 0 0 0 2-2v-7""/><path d=""M18.5 2.5a2.121 2.121 0 0 1 3 3L12 15l-4 1 1-4 9.5-9.5z""/></svg></span>"

                ' The Draw button is added only for layers whose type is exactly "annotation", a
                ' case-sensitive match.
                If rstLayers("layertype") = "annotation" Then
                    result &= "<span class=""sm-icon-circle"" style=""cursor:pointer;margin-left:4px;background:rgba(142,68,173,0.85);"" title=""Draw"" onclick=""LoadAnnotationWindow('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(layerid)) & "')""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M12 19l7-7 3 3-7 7-3-3z""/><path d=""M18 13l-1.5-7.5L2 2l3.5 14.5L13 18l5-5z""/><path d=""M2 2l7.586 7.586""/><circle cx=""11"" cy=""11"" r=""2""/></svg></span>"
                End If
            End If

            result &= "</div>"

        End While
        rstLayers.Close()
        cmdLayers.Dispose()

        ' Add Layer row
        If Session(projectname & "_Permissions").Edit_Side_Menu = True Then
            ' The "-1" id is never read, because ShowLayerForm skips the database in "new" mode.
            result &= "<div class=""sm-add-layer-row"" onclick=""LoadAjaxPopup('layer.aspx', 'showlayerform','-1', 'new')"" title=""Add Layer"">"
            result &= "<span class=""sm-add-btn"" style=""pointer-events:none;""><svg xmlns=""http://www.w3.org/2000/svg"" width=""16"" height=""16"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;""><line x1=""12"" y1=""5"" x2=""12"" y2=""19""/><line x1=""5"" y1=""12"" x2=""19"" y2=""12""/></svg></span>"
            result &= "<span class=""sm-add-layer-label"">Add Layer</span>"
            result &= "</div>"
        End If

        result &= "</div>"

        result &= "<div class=""modal-footer"">"
        result &= "<button type=""button"" class=""btn btn-primary"" onclick=""ApplyLayers()"">&nbsp;&nbsp;&nbsp;Apply&nbsp;&nbsp;&nbsp;</button>"
        result &= "</div>"

        ' The connection stays open until the whole list is built and the reader has been closed.
        cn.Close()

        ' Output to control
        Response.Clear()
        ' The built markup is the entire response. Response.End keeps the page's own markup from
        ' following it.
        Response.Write(result)
        Response.End()

    End Sub

End Class
