Imports System.IO

''' <summary>
''' Page whose load handler sends each request to one of four handlers by its action value.
''' EditTheme fills form controls on this page, SaveTheme and DeleteTheme change theme files, and
''' LoadSettingsThemeList replaces the whole response with a fragment of HTML.
''' </summary>
Public Class Tools_Theme
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The project name is read from the form first and from the query string second. Only after
    ''' SessionOK accepts it is the action read and dispatched.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sroot, sProjectName As String
        Dim action As String

        'Portal Session
        sroot = _Misc.GetRoot_FromEngine(Request)

        sProjectName = Request.Form("projectname")
        ' Only the query-string fallback is lowercased; a name from the form is used exactly as
        ' posted.
        If sProjectName = "" Then sProjectName = LCase(Request.QueryString("projectname"))
        ' When SessionOK returns False, the handler stops and no action runs.
        If _Misc.SessionOK(sroot, sProjectName, Me.Page) = False Then Exit Sub

        action = LCase(Request.Form("action"))
        ' Both sources are lowercased, so "SaveTheme" and "savetheme" both match. An empty or
        ' unknown action runs no handler.
        If action = "" Then action = LCase(Request.QueryString("action"))

        If action = "edittheme" Then
            Call EditTheme()

        ElseIf action = "savetheme" Then
            Call SaveTheme()

        ElseIf action = "deletetheme" Then
            Call DeleteTheme()

        ElseIf action = "loadsettingsthemelist" Then
            Call LoadSettingsThemeList()

        End If


    End Sub

    ''' <summary>
    ''' Reads a theme file and fills the edit form. The file's header lines become three panel field
    ''' lists, and the rest becomes the CSS text. The theme name comes from the "parm3" form value.
    ''' </summary>
    Public Sub EditTheme()

        Dim sthemename As String = Request.Form("parm3")
        Dim sroot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn
        Dim html As String = ""

        Dim sFile As String = ""
        Dim sPanelFields As String = ""
        Dim sAssetFields As String = ""
        Dim sDeskFields As String = ""
        Dim sCSS As String = ""

        'Check that user has EditSideMenu permission
        '-------------------------------------------------------------------------------
        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            ' Clearing the buffer first makes the denial message the whole response.
            Response.Clear()
            Response.Write("Access Denied. User must have EditSideMenu Permission.")
            Response.End()
            Exit Sub
        End If
        '-------------------------------------------------------------------------------

        'Open data connection to project database
        Call _Misc.opendb(cn, sroot, sProjectName)

        'Check if theme exists
        If File.Exists(sroot & sProjectName & "\" & sthemename & ".css") = True Then
            'User-defined theme
            sFile = sroot & sProjectName & "\" & sthemename & ".css"
        ElseIf File.Exists(sroot & "_engine\themes\" & sthemename & ".css") = True Then
            'System theme                
            sFile = sroot & "_engine\themes\" & sthemename & ".css"
            ' The project folder is checked before the system folder, so a project theme with the
            ' same name hides the system one. The delete control is hidden only when the file is
            ' found in the system folder.
            imgDeleteTheme.Visible = False
        End If

        'Get theme file
        '--------------------------------------------------------------------------------------------------
        If sFile <> "" Then
            Dim oReader As New StreamReader(sFile)

            'get panel fields
            oReader.ReadLine()
            sPanelFields = oReader.ReadLine()
            sAssetFields = oReader.ReadLine()
            sDeskFields = oReader.ReadLine()
            oReader.ReadLine()

            'get css
            sCSS = oReader.ReadToEnd()
            oReader.Close()
        Else
            'theme file not found
            'add default css
            sCSS = ".employeepanel {}" & vbNewLine _
                    & ".assetpanel {}" & vbNewLine _
                    & ".deskpanel {}"
        End If

        'clean up panelfields (for displaying only)
        If Left(LCase(sPanelFields), 14) = "employeepanel=" Then sPanelFields = Mid(sPanelFields, 15)
        ' Each prefix is matched case-insensitively and removed by starting Mid one past its
        ' length. For example, "assetpanel=name,+serial" (an 11-character prefix) becomes
        ' "name,+serial". A line without its prefix is kept whole.
        If Left(LCase(sAssetFields), 11) = "assetpanel=" Then sAssetFields = Mid(sAssetFields, 12)
        If Left(LCase(sDeskFields), 10) = "deskpanel=" Then sDeskFields = Mid(sDeskFields, 11)

        'Populate theme edit form
        '--------------------------------------------------------------------------------------------------
        txtThemeName.Value = sthemename
        ' The name as loaded is stored next to the editable value, so both are still available
        ' after the user retypes the name.
        txtThemeName.Attributes("origthemename") = sthemename

        txtThemeCSS.Value = sCSS

        ' Each panel gets its rendered checkboxes plus its raw field list in a panelfields
        ' attribute. All three calls share the connection opened above.
        html = Me.GetThemePanelFields("employeepanel", sPanelFields, cn)
        divThemeFields_employeepanel.InnerHtml = html
        divThemeFields_employeepanel.Attributes("panelfields") = sPanelFields

        html = Me.GetThemePanelFields("assetpanel", sAssetFields, cn)
        divThemeFields_assetpanel.InnerHtml = html
        divThemeFields_assetpanel.Attributes("panelfields") = sAssetFields

        html = Me.GetThemePanelFields("deskpanel", sDeskFields, cn)
        divThemeFields_deskpanel.InnerHtml = html
        divThemeFields_deskpanel.Attributes("panelfields") = sDeskFields

        ' The connection is closed only after all three panels are built, because
        ' GetThemePanelFields runs its query on it.
        cn.Close()

    End Sub

    ''' <summary>
    ''' Builds the checkbox rows for one panel. A "picture" row comes first, then one row per column
    ''' of the panel's table, minus the columns excluded for that table. A field is checked when it
    ''' appears in the saved list.
    ''' </summary>
    Public Function GetThemePanelFields(sPanelType As String, sFields As String, cn As Object) As String

        'dim variables
        '---------------------------------------------------------------------------------------------------
        Dim html As String = ""
        Dim rs, cmdTmp
        Dim sql As String
        Dim iCtr
        Dim sValueLCase
        Dim bAddField As Boolean
        Dim sTable As String

        'Checkboxes
        '-------------------------------------------
        'get current values, then add to split array
        '-------------------------------------------
        'employeepanel 
        Dim sName, sType As String
        Dim x As Integer

        Dim sFieldsOnly As String = sFields

        ' Only the text before the first "|" is a field list. For example,
        ' "firstname,+department|x" yields {"firstname", "+department"}.
        x = sFieldsOnly.IndexOf("|"c)
        If x >= 0 Then
            sFieldsOnly = sFieldsOnly.Substring(0, x)
        End If
        
        ' An empty list splits into one empty element, which matches no field, so every box comes
        ' out unchecked.
        Dim sFieldArray() As String = Split(sFieldsOnly, ",")

        ' Any panel type other than assetpanel or deskpanel falls back to the _Employees table.
        If sPanelType = "assetpanel" Then
            sTable = "_Assets"
        ElseIf sPanelType = "deskpanel" Then
            sTable = "_Desks"
        Else
            sTable = "_Employees"
        End If

        'employeephoto
        html = html & Me.AddThemeFieldCheckbox("picture", sPanelType, 999, sFieldArray)

        ' The table name comes only from the three fixed values above. The reader is used only for
        ' column names; no row is read.
        sql = "SELECT * from [" & sTable & "]"

        ' cn is typed Object, so CreateCommand and ExecuteReader are bound at run time.
        cmdTmp = cn.CreateCommand
        cmdTmp.CommandText = sql
        rs = cmdTmp.ExecuteReader

        If rs.FieldCount > 0 Then

            ' The column ordinal becomes the checkbox id suffix, e.g. "assetpanel3". The picture
            ' row uses 999 to stay apart from these ordinals.
            For iCtr = 0 To rs.FieldCount - 1

                sName = rs.GetName(iCtr)
                sValueLCase = LCase(sName)
                sType = rs.GetDataTypeName(iCtr)

                bAddField = True

                ' Exclusions compare the lowercased name, so they ignore the column's case.
                If LCase(sTable) = "_employees" Then
                    'exclude
                    If sValueLCase = "id" Or sValueLCase = "password" Or
                            sValueLCase = "top" Or sValueLCase = "left" Or sValueLCase = "width" Or sValueLCase = "height" Or
                            sValueLCase = "securitygroup_id" Or sValueLCase = "picalign" Or sValueLCase = "latitude" Or sValueLCase = "longitude" Or
                            sValueLCase = "sys_adimagebytes" Or sValueLCase = "enable my ical" Or
                        sValueLCase = "floor_id" Then
                        bAddField = False
                    End If

                    ' The exclusion check runs on the original name, so desk_id is kept and shown
                    ' as DeskName. A saved list must therefore contain "deskname" for this box to
                    ' be checked.
                    If sValueLCase = "desk_id" Then
                        'pull DeskName instead
                        sName = "DeskName"
                    End If
                End If

                If LCase(sTable) = "_assets" Then
                    If sValueLCase = "asset_id" Or sValueLCase = "floor_id" Then bAddField = False
                    If sValueLCase = "top" Or sValueLCase = "left" Or sValueLCase = "width" Or sValueLCase = "height" Then bAddField = False
                    If sValueLCase = "employee_id" Or sValueLCase = "latitude" Or sValueLCase = "longitude" Or sValueLCase = "picalign" Then bAddField = False
                End If

                If LCase(sTable) = "_desks" Then
                    If sValueLCase = "desk_id" Or sValueLCase = "top" Or sValueLCase = "left" Or sValueLCase = "width" Or sValueLCase = "height" _
                    Or sValueLCase = "floor_id" Or sValueLCase = "latitude" Or sValueLCase = "longitude" Or sValueLCase = "picalign" Then bAddField = False
                End If

                If bAddField = True Then
                    html = html & Me.AddThemeFieldCheckbox(sName, sPanelType, iCtr, sFieldArray)
                End If
            Next

        End If

        Return html

    End Function

    ''' <summary>
    ''' Emits one row: a switch that is checked when the field is in the list, and usually a "label"
    ''' checkbox. The label box is checked when the matching entry starts with "+". For example, {"
    ''' +Department"} with "department" is trimmed, has its "+" dropped, matches case-insensitively,
    ''' and checks both boxes.
    ''' </summary>
    Public Function AddThemeFieldCheckbox(sFieldName As String, sPanelType As String, i As Integer, sFieldArray() As String) As String

        Dim html As String = ""
        Dim sChecked As String = ""
        Dim sLabelChecked As String = ""
        ' The label box starts disabled and is enabled only when the field is selected.
        Dim sLabelDisabled As String = " disabled"
        Dim sField As String = LCase(sFieldName)
        Dim bFieldFound As Boolean = False
        Dim bDisplayAsLabel As Boolean = False

        Dim sLabel As String
        Dim bIsPlus As Boolean
        For Each item In sFieldArray
            sLabel = item.Trim()
            bIsPlus = sLabel.StartsWith("+")
            sLabel = If(bIsPlus, sLabel.Substring(1), sLabel)
            If LCase(sLabel) = sField Then
                bFieldFound = True
                bDisplayAsLabel = bIsPlus
                ' The first match decides, so a later duplicate entry with a different "+" is
                ' ignored.
                Exit For
            End If
        Next item

        'set checked value
        If bFieldFound = True Then
            sChecked = " checked "
            sLabelDisabled = ""
            If bDisplayAsLabel = True Then sLabelChecked = " checked "
        End If

        'disable certain checkboxes
        Dim bNoLabel As Boolean = False
        ' The picture row and each panel's own name field get no label checkbox.
        If sField = "picture" Then
            bNoLabel = True
        End If

        If sPanelType = "employeepanel" Then
            If sField = "firstname" OrElse sField = "lastname" Then bNoLabel = True
        End If

        If sPanelType = "assetpanel" Then
            If sField = "name" Then bNoLabel = True
        End If

        If sPanelType = "deskpanel" Then
            If sField = "deskname" Then bNoLabel = True
        End If

        'output checkbox
        html = html & "<div class=""ThemeFieldRow"">"

        html = html & "<div class=""custom-control custom-switch ThemeFieldToggle"">"
        ' The switch and its label share the id formed from panel type plus index, e.g.
        ' "employeepanel5".
        html = html & "<input type=""checkbox"" class=""custom-control-input"" id=""" & sPanelType & i & """ " & sChecked _
                    & " themefield=""" & sFieldName & """ onclick=""ThemeFieldClicked(this,'" & sPanelType & "')"">"
        html = html & "<label class=""custom-control-label"" for=""" & sPanelType & i & """>"
        html = html & sFieldName
        html = html & "</label>"
        html = html & "</div>"

        If Not bNoLabel Then
            html = html & "<label class=""ThemeLabelToggle" & sLabelDisabled & """ title=""Show the field name as a label on the panel (e.g. 'Department: Engineering')"">"
            html = html & "<input type=""checkbox"" " & sLabelChecked _
                        & " themelabel=""" & sFieldName & """ onclick=""ThemeLabelClicked(this,'" & sPanelType & "')"" /> label"
            html = html & "</label>"
        End If

        html = html & "</div>"

        Return html

    End Function

    Public Sub SaveTheme()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sOldThemeName As String = Request.Form("oldthemename")
        Dim sNewThemeName As String = Request.Form("newthemename")
        Dim sPanelFields_employeepanel As String
        Dim sPanelFields_assetpanel As String
        Dim sPanelFields_deskpanel As String
        Dim sStyles As String

        sPanelFields_employeepanel = Request.Unvalidated.Form("fields_employeepanel")
        sPanelFields_assetpanel = Request.Unvalidated.Form("fields_assetpanel")
        sPanelFields_deskpanel = Request.Unvalidated.Form("fields_deskpanel")
        sStyles = Request.Unvalidated.Form("styles")
        ' Percent-escapes are decoded, so "%7B" becomes "{".
        sStyles = System.Uri.UnescapeDataString(sStyles)

        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("Access Denied. User must have EditSideMenu Permission.")
            Response.End()
            Exit Sub
        End If

        'exit if project/theme name is blank
        If sProjectName = "" Or sNewThemeName = "" Then Exit Sub
        ' If IsPlainName rejects any of the three names, the method returns with nothing deleted
        ' or written. Past this check, the old file is deleted first, so a rename leaves only the
        ' new file and a save under the same name replaces it.
        If Not IsPlainName(sProjectName) Or Not IsPlainName(sOldThemeName) Or Not IsPlainName(sNewThemeName) Then Exit Sub

        'delete existing theme file
        If File.Exists(sRoot & sProjectName & "\" & sOldThemeName & ".css") = True Then File.Delete(sRoot & sProjectName & "\" & sOldThemeName & ".css")

        'Create theme file
        Dim sw As New StreamWriter(sRoot & sProjectName & "\" & sNewThemeName & ".css", False, System.Text.Encoding.UTF8)
        sw.WriteLine("/*")
        sw.WriteLine("employeepanel=" & sPanelFields_employeepanel)
        sw.WriteLine("assetpanel=" & sPanelFields_assetpanel)
        sw.WriteLine("deskpanel=" & sPanelFields_deskpanel)
        sw.WriteLine("*/")
        sw.WriteLine("")
        ' Write rather than WriteLine stores the styles exactly, with no line break added.
        sw.Write(sStyles)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Deletes only from the project folder; system themes are never touched. If the file is
    ''' missing, nothing happens.
    ''' </summary>
    Public Sub DeleteTheme()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sThemeName As String = Request.Form("themename")

        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("Access Denied. User must have EditSideMenu Permission.")
            Response.End()
            Exit Sub
        End If
        If Not IsPlainName(sProjectName) Or Not IsPlainName(sThemeName) Then Exit Sub

        If File.Exists(sRoot & sProjectName & "\" & sThemeName & ".css") = True Then File.Delete(sRoot & sProjectName & "\" & sThemeName & ".css")

    End Sub

    ''' <summary>
    ''' Returns the theme dropdown items: project themes first, then system themes not already
    ''' listed. Names starting with "paneltheme_" are skipped in both folders, and "projectstyles"
    ''' is skipped in the project folder.
    ''' </summary>
    Public Sub LoadSettingsThemeList()

        Dim sTheme As String
        Dim html As String = ""
        Dim alist As New ArrayList
        Dim sroot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName = Request.Form("projectname")

        'get project themes
        Dim di As New IO.DirectoryInfo(sroot & sProjectName & "\")
        Dim z As IO.FileInfo() = di.GetFiles("*.css")
        For i = 0 To z.Length - 1
            sTheme = IO.Path.GetFileNameWithoutExtension(z(i).Name)

            ' The 11 in Left is the length of "paneltheme_".
            If LCase(Left(sTheme, 11)) <> "paneltheme_" And LCase(sTheme) <> "projectstyles" Then
                alist.Add(sTheme)
            End If
        Next

        'get system \theme\ themes
        Dim di2 As New IO.DirectoryInfo(sroot & "_engine\themes\")
        Dim z2 As IO.FileInfo() = di2.GetFiles("*.css")
        For i = 0 To z2.Length - 1
            sTheme = IO.Path.GetFileNameWithoutExtension(z2(i).Name)
            If LCase(Left(sTheme, 11)) <> "paneltheme_" Then
                ' ArrayList.IndexOf compares case-sensitively, so "Dark" in the project and "dark"
                ' in the system folder are both listed.
                If alist.IndexOf(sTheme) = -1 Then
                    alist.Add(sTheme)
                End If
            End If
        Next

        For i = 0 To alist.Count - 1
            ' The link text is HTML-encoded. The onclick argument is JavaScript-escaped first and
            ' attribute-encoded second, because the browser decodes the attribute before running
            ' the script.
            html = html & "<div class=""dropdown-item""><a href=""JavaScript:void(0);"" onclick=""ThemeClicked(this)"">" & System.Web.HttpUtility.HtmlEncode(CStr(alist(i))) & "</a><img src=""../_engine/images/settings.png"" onclick=""EditTheme('" & System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(CStr(alist(i)))) & "')"" title=""Edit Theme""/></div>"
        Next

        ' Clearing the buffer drops the page markup, so the response holds only the list.
        Response.Clear()
        Response.Write(html)
        Response.End()

    End Sub

End Class
