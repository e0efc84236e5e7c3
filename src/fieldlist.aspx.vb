Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack


Public Class FieldList
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sAction As String
        Dim sProjectName As String = ""
        ' Every action works against the project named in the posted projectname field, and the
        ' root comes from the engine path of the request.
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form.Item("projectname")

        ' With no project there is no database to open, so the response is ended with an empty
        ' body. The Exit Sub after Response.End keeps the method from going on to the action
        ' dispatch.
        If sProjectName = "" Then
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub
        End If

        ' When the application-level AppName value is empty, _Misc.ReloadSession runs with root,
        ' project and page before either action touches the database.
        If Application("AppName") = "" Then _Misc.ReloadSession(sRoot, sProjectName, Page)
        ' The action is lowercased, so "LoadFieldList" and "loadfieldlist" both match. Any other
        ' value runs neither handler, and the page renders with whatever its controls already
        ' hold.
        sAction = LCase(Request.Form.Item("action"))

        If sAction = "loadfieldlist" Then LoadFieldList()
        If sAction = "savefieldprops" Then SaveFieldProps()

    End Sub

    ''' <summary>
    ''' Builds the field editor markup from the list filled by GetFieldArray, one collapsible row
    ''' per visible field, and writes it into divFieldList in one assignment. It then fills
    ''' lstFieldsCategory, closes the connection and tags the div with the record id, form type and
    ''' form mode for the client script. Row ids use the list index i even for skipped hidden system
    ''' fields, so ids can have gaps, such as field0 followed by field2.
    ''' </summary>
    Public Sub LoadFieldList()

        Dim sRoot As String
        Dim sProjectName As String
        Dim dbs As Object = Nothing
        Dim sHTML As String = ""
        Dim Fields As New List(Of String())
        sRoot = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form.Item("projectname")

        ' On this action the form type arrives in parm3. SaveFieldProps reads it from formtype
        ' instead, and the formtype attribute set at the end of this method carries it back to the
        ' page.
        Dim sFormType As String = Request.Form.Item("parm3")
        _Misc.opendb(dbs, sRoot, sProjectName)

        'get the fields
        GetFieldArray(Fields, sFormType, dbs)

        Dim sFieldName As String
        Dim sFieldType As String

        ' Each entry is a String array laid out as name, type, default value, list items, hidden
        ' categories, required, panel class, edit profile, admin only, locked, system field and
        ' alias (indexes 0 to 11). The flags come back as "True"/"False" strings and are converted
        ' again where they are used.
        For i As Integer = 0 To Fields.Count - 1

            sFieldName = Fields(i)(0)
            sFieldType = LCase(Fields(i)(1))

            Dim sEnabled As String
            Dim sHideStyle As String = ""
            Dim sNameChangeAttrs As String
            Dim systemfield_for_javascript As String
            Dim hidden_categories As String

            'system fields
            If CBool(Fields(i)(10)) = True Then
                ' A system field keeps its name. Its textbox is rendered disabled, it gets no
                ' rename handlers, and it is marked with systemfield="true" for the client script.
                sEnabled = "disabled"
                systemfield_for_javascript = " systemfield=""true"" "
                sNameChangeAttrs = ""
            Else
                sEnabled = ""
                systemfield_for_javascript = ""
                sNameChangeAttrs = " onkeyup=""fieldname_Changed(this)"" onchange=""fieldname_Changed(this)"" "
            End If

            'hide the template
            If sFieldName = "-template-" Then
                ' The -template- row is rendered but kept invisible. It is also the only row that
                ' gets the new-field type dropdown, further down.
                sHideStyle = "style=""display:none"""
            Else
                sHideStyle = ""
            End If

            ' The comma-separated hidden-category list is copied as stored into an attribute of
            ' the row.
            hidden_categories = " hidecategories=""" & Fields(i)(4) & """ "


            'don't display hidden system fields
            If _Asset.IsHiddenSystemField(sFieldName, sFormType) = False Then

                ' The row id "field" & i is the base for the collapse panel id "field" & i &
                ' "_collapse", and the arrow's data-target points at that panel. The two must stay
                ' in step.
                sHTML = sHTML & "<div id=""field" & i & """ class=""fieldproprow"" fieldname=""" & sFieldName & """ fieldtype=""" & sFieldType & """ " & sHideStyle & systemfield_for_javascript & hidden_categories & " onclick=""FieldRowClicked(this)"">"
                sHTML = sHTML & "<table><tr>"
                ' The icon file name is built from the lowercased type. For example, "list" gives
                ' field_typelist.png and the template gives field_type-template-.png.
                sHTML = sHTML & "<td style=""width:20px""><img class=""propicon flddatatype"" src=""../_engine/images/field_type" & sFieldType & ".png"" /></td>"
                sHTML = sHTML & "<td>"
                sHTML = sHTML & "<input type=""text"" value=""" & sFieldName & """ class=""fieldtextbox nodrag"" autocomplete=""off"" autocorrect=""off"" autocapitalize=""off"" spellcheck=""false"" " & sEnabled & sNameChangeAttrs & " /></td>"
                sHTML = sHTML & "<td align=""right"" style=""white-space: nowrap;"">"
                If sFieldName = "-template-" Then sHTML = sHTML & GetAddTypeList()


                ' The default-value icon is shown only when a default value exists. The icons on
                ' the following lines appear only when their flag is "True".
                sHTML = sHTML & "<img class=""propicon flddefault"" src=""../_engine/images/field_default.png"" " & GetFieldStyle_Default(Fields(i)(2)) & "/>"
                sHTML = sHTML & "<img class=""propicon fldrequired"" src=""../_engine/images/field_required.png"" " & GetFieldStyle(Fields(i)(5)) & "/>"
                sHTML = sHTML & "<img class=""propicon fldpanelclass"" src=""../_engine/images/field_panelclass.png"" " & GetFieldStyle(Fields(i)(6)) & "/>"
                sHTML = sHTML & "<img class=""propicon fldeditprofile"" src=""../_engine/images/field_editprofile.png"" " & GetFieldStyle(Fields(i)(7)) & "/>"
                sHTML = sHTML & "<img class=""propicon fldadminonly"" src=""../_engine/images/field_adminonly.png"" " & GetFieldStyle(Fields(i)(8)) & "/>"
                sHTML = sHTML & "<img class=""propicon fldlocked"" src=""../_engine/images/field_locked.png"" " & GetFieldStyle(Fields(i)(9)) & "/>"
                ' The hidden icon follows the hidden-category list instead of a flag. It shows
                ' only when "-blank-" is one of the categories.
                sHTML = sHTML & "<img class=""propicon fldhidden"" src=""../_engine/images/field_hidden.png"" " & GetFieldStyle_Hidden(Fields(i)(4)) & "/>"
                sHTML = sHTML & "<svg class=""fieldarrow"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" data-toggle=""collapse"" data-target=""#field" & i & "_collapse""><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
                sHTML = sHTML & "</td>"
                sHTML = sHTML & "</tr></table>"

                'hide depending on field type
                Dim sLabel As String = ""
                ' These flags decide which property controls the collapse panel gets. The
                ' list-items box starts hidden and every other control starts shown. For example,
                ' an "image" field loses Hidden, Required and Panel Class, which leaves Locked,
                ' Edit Profile, Admin Only, the default value and the alias.
                Dim hidden_ListItems As Boolean = True
                Dim hidden_DefaultValue As Boolean = False
                Dim hidden_required As Boolean = False
                Dim hidden_editprofile As Boolean = False
                Dim hidden_locked As Boolean = False
                Dim hidden_visible As Boolean = False
                Dim hidden_panelclass As Boolean = False

                ' Only list and customhtml fields get a placeholder label. The template's textarea
                ' is shown with an empty placeholder.
                If sFieldType = "list" Then sLabel = "List Items"
                If sFieldType = "customhtml" Then sLabel = "Custom HTML"

                ' A customhtml field keeps only the Hidden and Admin Only checkboxes, the alias
                ' box and a textarea labelled Custom HTML. The textarea holds its markup in the
                ' list-items slot.
                If sFieldType = "customhtml" Then hidden_ListItems = False
                If sFieldType = "customhtml" Then hidden_DefaultValue = True
                If sFieldType = "customhtml" Then hidden_required = True
                If sFieldType = "customhtml" Then hidden_locked = True
                If sFieldType = "customhtml" Then hidden_panelclass = True
                If sFieldType = "customhtml" Then hidden_editprofile = True

                If sFieldType = "image" Then hidden_visible = True
                If sFieldType = "image" Then hidden_required = True
                If sFieldType = "image" Then hidden_panelclass = True


                If sFieldType = "list" Then hidden_ListItems = False
                If sFieldType = "-template-" Then hidden_ListItems = False
                If sFieldType = "check" Then hidden_required = True
                ' This compares the exact lowercase name "assigned to", not the type, and the
                ' comparison is case-sensitive.
                If sFieldName = "assigned to" Then hidden_panelclass = True


                ' The panel starts collapsed, and it opens through the arrow's data-toggle and
                ' data-target pair.
                sHTML = sHTML & "<div id=""field" & i & "_collapse"" class=""collapse fieldprops"" style=""padding-top:10px; padding-bottom:10px;padding-left:5px"">"


                If hidden_required = False Then
                    sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_required"" " & GetFieldChecked(Fields(i)(5)) & " onclick=""fieldProp_Clicked(this, 'fldrequired')""> Required</div>"
                End If

                If hidden_visible = False Then
                    ' Hidden is shown as checked when the categories contain "-blank-", which is
                    ' the same test GetFieldStyle_Hidden uses for the icon.
                    sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_hidden"" " & GetFieldChecked_hidden(Fields(i)(4)) & " onclick=""fieldProp_Clicked(this, 'fldhidden')""> Hidden</div>"
                End If

                If hidden_locked = False Then
                    sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_locked"" " & GetFieldChecked(Fields(i)(9)) & " onclick=""fieldProp_Clicked(this, 'fldlocked')""> Locked</div>"
                End If

                If hidden_editprofile = False Then
                    sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_editprofile"" " & GetFieldChecked(Fields(i)(7)) & " onclick=""fieldProp_Clicked(this, 'fldeditprofile')""> Edit Profile</div>"
                End If

                If hidden_panelclass = False Then
                    sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_panelclass"" " & GetFieldChecked(Fields(i)(6)) & " onclick=""fieldProp_Clicked(this, 'fldpanelclass')""> Panel Class</div>"
                End If


                '#################################################################################
                'admin only
                sHTML = sHTML & "<div class=""fieldpropcheckbox""><input type=""checkbox"" class=""f_adminonly"" " & GetFieldChecked(Fields(i)(8)) & " onclick=""fieldProp_Clicked(this, 'fldadminonly')""> Admin Only</div>"
                '#################################################################################


                'DEFAULTVALUE
                If hidden_DefaultValue = False Then
                    ' The stored default value is HTML-encoded into the value attribute. The keyup
                    ' handler also receives the row id "field" & i.
                    sHTML = sHTML & "<input type=""text"" placeholder=""Default Value"" class=""fieldDefault nodrag"" onkeyup=""fieldDefault_Changed(this, 'field" & i & "')"" onchange=""fieldDefault_Changed(this)"" autocomplete=""off"" autocorrect=""off"" autocapitalize=""off"" spellcheck=""false"" value=""" & HttpUtility.HtmlEncode(Fields(i)(2)) & """/>"
                End If

                'ALIAS
                sHTML = sHTML & "<input type=""text"" placeholder=""Alias"" class=""fieldAlias nodrag"" onkeyup=""fieldAlias_Changed(this, 'field" & i & "')"" onchange=""fieldAlias_Changed(this)"" autocomplete=""off"" autocorrect=""off"" autocapitalize=""off"" spellcheck=""false"" value=""" & HttpUtility.HtmlEncode(Fields(i)(11)) & """/>"

                'LIST ITEMS
                If hidden_ListItems = False Then
                    ' List items were joined with CRLF in GetFieldArray, so each item sits on its
                    ' own line in the textarea.
                    sHTML = sHTML & "<textarea placeholder=""" & sLabel & """ class=""fieldListItems nodrag"" onkeyup=""fieldList_Changed(this, 'field" & i & "')"" onchange=""fieldList_Changed(this)"" autocomplete=""off"" autocorrect=""off"" autocapitalize=""off"" spellcheck=""false"">" & HttpUtility.HtmlEncode(Fields(i)(3)) & "</textarea>"
                End If

                sHTML = sHTML & "</div>"
                sHTML = sHTML & "</div>"

            End If

        Next

        ' All rows are collected into one string and assigned once, which replaces any earlier
        ' content of the div.
        divFieldList.InnerHtml = sHTML

        'list the categories
        PopulateCategoriesList(dbs, sFormType)

        'close
        dbs.Close()

        ' The record id (parm4) and form mode (parm5) are echoed back untouched so the client
        ' script can read them from the div.
        divFieldList.Attributes("recid") = Request.Form.Item("parm4")
        divFieldList.Attributes("formtype") = sFormType
        divFieldList.Attributes("formmode") = Request.Form.Item("parm5")

    End Sub

    ''' <summary>
    ''' Fills the category dropdown. It always starts with -Blank-, whose value is "-blank-", the
    ''' same token the hidden-category checks look for. After that come the comma-separated items
    ''' stored for this form's category field. For example, "Desk,Chair" adds Desk/desk and
    ''' Chair/chair. Items are not trimmed, so "Desk, Chair" yields " Chair".
    ''' </summary>
    Public Sub PopulateCategoriesList(cn As Object, sFormType As String)

        'add empty list item
        Dim li As New System.Web.UI.WebControls.ListItem("-Blank-", "-blank-")
        lstFieldsCategory.Items.Add(li)

        'get the category field for the form
        Dim sSQL As String
        ' These are late-bound because the connection is passed as Object.
        Dim cmd3, ds3

        ' LOWER on fieldname makes "Category" and "category" both match. When no such row exists,
        ' the dropdown holds only -Blank-.
        sSQL = "Select * from [_FieldProperties] where [formtype] = @formtype and LOWER([fieldname]) = 'category'"
        cmd3 = cn.CreateCommand
        cmd3.CommandText = sSQL
        cmd3.Parameters.AddWithValue("@formtype", sFormType)
        ds3 = cmd3.ExecuteReader()

        If ds3.Read() = True Then

            ' Prefixing "" turns a DBNull value into an empty string, so an unset list skips the
            ' split below.
            Dim sListItems As String = "" & ds3.Item("listitems")

            If Trim(sListItems) <> "" Then

                Dim arrCategories() As String = sListItems.Split(",")
                For i As Integer = 0 To arrCategories.Length - 1

                    ' The item text keeps its case for display, while the value is lowercased to
                    ' match the lowercased comparisons used elsewhere.
                    li = New System.Web.UI.WebControls.ListItem(arrCategories(i), LCase(arrCategories(i)))
                    lstFieldsCategory.Items.Add(li)

                Next

            End If

        End If

        ds3.Close()
        cmd3.Dispose()

    End Sub

    ''' <summary>
    ''' Returns a display:none style attribute when the flag is false and nothing otherwise. Callers
    ''' pass "True"/"False" strings, which VB converts to Boolean here.
    ''' </summary>
    Public Function GetFieldStyle(value As Boolean) As String

        Dim sHTML As String
        Dim sHideStyle As String

        If value = False Then sHideStyle = " style=""display:none"" " Else sHideStyle = ""

        sHTML = sHideStyle

        Return sHTML

    End Function

    ''' <summary>
    ''' The list is lowercased and split on commas, and "-blank-" must match a whole element.
    ''' "-Blank-,desk" shows the icon, while "desk" or an empty string hides it.
    ''' </summary>
    Public Function GetFieldStyle_Hidden(Categories As String) As String

        Dim sHTML As String
        Dim sHideStyle As String
        Dim arrCategories() As String

        arrCategories = Categories.ToLower.Split(",")
        If Array.IndexOf(arrCategories, "-blank-") = -1 Then sHideStyle = " style=""display:none"" " Else sHideStyle = ""

        sHTML = sHideStyle

        Return sHTML

    End Function

    ''' <summary>
    ''' The default-value icon is hidden for an empty default, and any non-empty text, even a single
    ''' space, shows it.
    ''' </summary>
    Public Function GetFieldStyle_Default(sDefaultValue As String) As String

        Dim sHTML As String
        Dim sHideStyle As String

        If sDefaultValue = "" Then sHideStyle = " style=""display:none"" " Else sHideStyle = ""

        sHTML = sHideStyle

        Return sHTML

    End Function

    ''' <summary>
    ''' Returns the checked attribute text for a true flag, so an unset flag leaves the checkbox
    ''' cleared.
    ''' </summary>
    Public Function GetFieldChecked(value As Boolean) As String

        Dim sHTML As String

        If value = True Then sHTML = " checked " Else sHTML = ""

        Return sHTML

    End Function

    ''' <summary>
    ''' Mirrors GetFieldStyle_Hidden. The Hidden checkbox is checked exactly when the hidden icon is
    ''' visible.
    ''' </summary>
    Public Function GetFieldChecked_hidden(sCategories As String) As String

        Dim arrCategories() As String

        arrCategories = sCategories.ToLower.Split(",")

        If Array.IndexOf(arrCategories, "-blank-") = -1 Then
            Return ""
        Else
            Return " checked "
        End If

    End Function

    ''' <summary>
    ''' Builds the type picker placed on the template row. Its option values are the same keys
    ''' GetSQLFieldType maps to column types, and "text" falls through to that function's default.
    ''' </summary>
    Public Function GetAddTypeList()

        Dim sHTML As String

        sHTML = ""
        sHTML = sHTML & "<select class=""fldnewfieldtype nodrag"" onchange=""AddFieldTypeChanged(this)"">"
        sHTML = sHTML & "<option value=""text"">Text</option>"
        sHTML = sHTML & "<option value=""memo"">Memo</option>"
        sHTML = sHTML & "<option value=""list"">List</option>"
        sHTML = sHTML & "<option value=""check"">Checkbox</option>"
        sHTML = sHTML & "<option value=""number"">Number</option>"
        sHTML = sHTML & "<option value=""date"">Date</option>"
        sHTML = sHTML & "<option value=""phone"">Phone</option>"
        sHTML = sHTML & "</select>"

        Return sHTML
    End Function

    ''' <summary>
    ''' Appends into the caller's list in three stages. First come the stored property rows for the
    ''' form in [order] order. Next come the backing table's columns that have no property row. Last
    ''' come fixed extra entries: custom html, the template and the per-form join fields. Each later
    ''' stage adds a name only if inFieldArray does not find it, case-insensitively, so stored
    ''' properties always win over the defaults.
    ''' </summary>
    Public Sub GetFieldArray(Fields As List(Of String()), sFormType As String, cn As Object)

        Dim sFieldName As String
        Dim sFieldType As String
        Dim sSQL As String
        Dim cmd, ds, cmd1, ds1

        Dim sDefaultValue As String = ""
        Dim sAlias As String = ""
        Dim sListItems As String
        Dim sHiddenCategories As String

        ' Ordering by [order] reproduces the sequence in which SaveFieldProps inserted the rows.
        sSQL = "Select * from [_FieldProperties] where [formtype] = @formtype order by [order]"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@formtype", sFormType)
        ds = cmd.ExecuteReader()

        Do Until ds.Read = False

            Dim bFieldRequired As Boolean = False
            Dim bFieldPanelClass As Boolean = False
            Dim blDisableEditProfile As Boolean = False
            Dim blDisallowOnForm As Boolean = False
            Dim bFieldLocked As Boolean = False
            Dim bSystemField As Boolean = False

            ' Prefixing "" turns DBNull columns into empty strings, so the string array never
            ' holds Nothing for these slots.
            sFieldName = "" & ds.Item("fieldname")
            sFieldType = "" & ds.Item("fieldtype")
            sDefaultValue = "" & ds.Item("defaultvalue")
            sAlias = "" & ds.Item("alias")
            sListItems = "" & ds.Item("listitems")
            sHiddenCategories = "" & ds.Item("hidecategories")

            ' A NULL flag column leaves its flag False. Otherwise CBool converts the stored value.
            If Information.IsDBNull(ds.Item("Required")) = False Then bFieldRequired = CBool(ds.Item("required"))
            If Information.IsDBNull(ds.Item("NamePanelClass")) = False Then bFieldPanelClass = CBool(ds.Item("NamePanelClass"))
            If Information.IsDBNull(ds.Item("EditProfile")) = False Then blDisableEditProfile = CBool(ds.Item("EditProfile"))
            If Information.IsDBNull(ds.Item("AdminOnly")) = False Then blDisallowOnForm = CBool(ds.Item("AdminOnly"))
            If Information.IsDBNull(ds.Item("Locked")) = False Then bFieldLocked = CBool(ds.Item("Locked"))

            ' The system-field flag is not stored in the table. It is worked out on every load
            ' from the name and the form type.
            bSystemField = _Asset.IsSystemField(sFieldName, sFormType)

            ' Items are stored comma-separated but edited one per line. Save turns line feeds back
            ' into commas.
            sListItems = sListItems.Replace(",", vbCrLf)

            ' The Boolean flags are stored in the String array as "True"/"False".
            Fields.Add(New String() {sFieldName,
                                     sFieldType,
                                     sDefaultValue,
                                     sListItems,
                                     sHiddenCategories,
                                     bFieldRequired,
                                     bFieldPanelClass,
                                     blDisableEditProfile,
                                     blDisallowOnForm,
                                     bFieldLocked,
                                     bSystemField,
                                     sAlias})

        Loop

        ' The alias is cleared so that every entry added after this point carries an empty alias
        ' instead of the last row's value.
        sAlias = ""

        'get all field types 
        If sFormType = "employee" Then sSQL = "SELECT * from [_Employees]"
        If sFormType = "asset" Then sSQL = "SELECT * from [_Assets]"
        If sFormType = "desk" Then sSQL = "SELECT * from [_Desks]"
        If sFormType = "booking" Then sSQL = "SELECT * from [_Bookings]"
        If sFormType = "move" Then sSQL = "SELECT * from [_Moves]"
        If sFormType = "request" Then sSQL = "SELECT * from [_ServiceRequests]"

        ' The column query returns rows, but only its schema (FieldCount, GetName) is read below.
        cmd1 = cn.CreateCommand
        cmd1.CommandText = sSQL
        ds1 = cmd1.ExecuteReader()

        If ds1.FieldCount > 0 Then
            For i = 0 To ds1.FieldCount - 1
                sFieldName = ds1.GetName(i)
                sFieldType = ds1.GetDataTypeName(i)

                ' Columns are listed as "text" whatever their database type is. The one exception
                ' is a column named category in any case, which becomes "list" so its items can be
                ' edited.
                sFieldType = "text"
                If LCase(sFieldName) = "category" Then sFieldType = "list"

                ' Columns already described by a property row are skipped. New entries get empty
                ' strings and False for every flag.
                If inFieldArray(sFieldName, Fields) = False Then
                    Fields.Add(New String() {sFieldName, sFieldType, "", "", "", False, False, False, False, False, False, sAlias})
                End If
            Next
        End If

        'add "custom html" field if it doesn't exist
        If inFieldArray("custom html", Fields) = False Then
            ' The custom html entry always exists, so a form can hold one block of custom markup
            ' even without a table column for it.
            Fields.Add(New String() {"custom html", "customhtml", "", "", "", False, False, False, False, False, False, sAlias})
        End If

        'add template field if it doesn't exist
        If inFieldArray("-template-", Fields) = False Then
            ' The template row is always present, because LoadFieldList hides it and attaches the
            ' new-field type picker to it.
            Fields.Add(New String() {"-template-", "-template-", "", "", "", False, False, False, False, False, False, sAlias})
        End If

        'add virtual fields for employee form (join fields)
        If sFormType = "employee" Then

            ' These employee names are added only for display and editing of properties and come
            ' from no table column here. Like every other entry, they are skipped when a property
            ' row already exists.
            If inFieldArray("floorname", Fields) = False Then Fields.Add(New String() {
                                                                "floorname", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("security group", Fields) = False Then Fields.Add(New String() {
                                                                "security group", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("deskname", Fields) = False Then Fields.Add(New String() {
                                                                "deskname", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("picture", Fields) = False Then Fields.Add(New String() {
                                                                "picture", "image", "", "", "", False, False, False, False, False, False, sAlias})


        End If

        'add virtual fields for asset form (join fields)
        If sFormType = "asset" Then

            ' The asset form gets floorname and picture as extra entries, and picture uses the
            ' image type.
            If inFieldArray("floorname", Fields) = False Then Fields.Add(New String() {
                                                                "floorname", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("picture", Fields) = False Then Fields.Add(New String() {
                                                                "picture", "image", "", "", "", False, False, False, False, False, False, sAlias})


        End If

        'add virtual fields for desk form (join fields)
        If sFormType = "desk" Then

            ' The desk form gets the same floorname and picture entries as the asset form.
            If inFieldArray("floorname", Fields) = False Then Fields.Add(New String() {
                                                                "floorname", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("picture", Fields) = False Then Fields.Add(New String() {
                                                                "picture", "image", "", "", "", False, False, False, False, False, False, sAlias})


        End If

        'add virtual fields for bookings form (join fields)
        If sFormType = "booking" Then

            ' The booking form gets booking for, desk and date, all as text.
            If inFieldArray("booking for", Fields) = False Then Fields.Add(New String() {
                                                                "booking for", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("desk", Fields) = False Then Fields.Add(New String() {
                                                                "desk", "text", "", "", "", False, False, False, False, False, False, sAlias})

            If inFieldArray("date", Fields) = False Then Fields.Add(New String() {
                                                                "date", "text", "", "", "", False, False, False, False, False, False, sAlias})

        End If

        'add virtual fields for requests form (join fields)
        If sFormType = "request" Then

            ' The request form gets a single request for entry.
            If inFieldArray("request for", Fields) = False Then Fields.Add(New String() {
                                                                "request for", "text", "", "", "", False, False, False, False, False, False, sAlias})

        End If

    End Sub

    ''' <summary>
    ''' Scans every entry without stopping early and compares lowercased names. For example,
    ''' "Category" against a stored "category" returns True. An empty list returns False.
    ''' </summary>
    Public Function inFieldArray(sFieldName As String, Fields As List(Of String()))

        inFieldArray = False

        For i As Integer = 0 To Fields.Count - 1

            If LCase(sFieldName) = LCase(Fields(i)(0)) Then inFieldArray = True

        Next

    End Function

    ''' <summary>
    ''' Returns an empty string when the items pass and an error message otherwise. The items arrive
    ''' already comma-joined. Each check overwrites the message, so when several fail the last one
    ''' wins; for example, "a&lt;b&gt;" reports the &gt; message.
    ''' </summary>
    Public Function ValidateListItems(sListItems As String, sFieldName As String) As String

        ValidateListItems = ""

        If sListItems.IndexOf("&") > -1 Then ValidateListItems = "Error: list items cannot contain the & character"
        If sListItems.IndexOf("\") > -1 Then ValidateListItems = "Error: list items cannot contain the \ character"
        If sListItems.IndexOf("<") > -1 Then ValidateListItems = "Error: list items cannot contain the < character"
        If sListItems.IndexOf(">") > -1 Then ValidateListItems = "Error: list items cannot contain the > character"
        If sListItems.IndexOf("""") > -1 Then ValidateListItems = "Error: list items cannot contain double quotes"
        If sListItems.IndexOf("&quot;") > -1 Then ValidateListItems = "Error: list items cannot contain double quotes"

        ' The apostrophe and the stricter pattern apply only to the category field, whose items
        ' become dropdown values in PopulateCategoriesList.
        If LCase(sFieldName) = "category" And sListItems.IndexOf("'") > -1 Then ValidateListItems = "Error: list items cannot contain the ' character"

        If LCase(sFieldName) = "category" And Trim(sListItems) <> "" Then

            ' Only letters, digits, commas and spaces are allowed. "Desk,Chair 2" passes, while
            ' "Desk-1" fails.
            If Not System.Text.RegularExpressions.Regex.IsMatch(sListItems, "^[a-zA-Z0-9, ]+$") Then

                ValidateListItems = "Error: Category list items can only contain letters and numbers"

            End If

        End If

    End Function

    ''' <summary>
    ''' Applies an edited field list to one form. The posted JSON holds parallel arrays keyed by
    ''' origfieldname, newfieldname, fieldtype, listitems, alias, required, defaultvalue,
    ''' hidecategories, panelclass, editprofile, adminonly and locked, and index i across all of
    ''' them is one field. Everything is validated first. Then all property rows for the form are
    ''' deleted and rebuilt in posted order, and the table columns are added, dropped or renamed to
    ''' match. The response body is the error text, or empty on success.
    ''' </summary>
    Public Sub SaveFieldProps()


        Dim doc As New HtmlAgilityPack.HtmlDocument()

        Dim sSQL As String
        Dim cmd
        Dim sOrigFieldName As String
        Dim sNewFieldName As String
        Dim i As Integer = 0
        Dim sHTML As String = ""
        Dim sJson As String
        Dim dbs As Object = Nothing
        Dim sTableName As String = ""
        Dim sFieldType As String
        Dim sRoot As String
        Dim sProjectName As String
        Dim sFormType As String
        Dim sListItems As String
        Dim sAlias As String
        Dim sError As String = ""

        sRoot = _Misc.GetRoot_FromEngine(Request)

        sProjectName = Request.Form.Item("projectname")
        sFormType = Request.Form.Item("formtype")

        ' The form type picks the table whose columns are changed. Any other value is refused
        ' before the database is opened.
        If sFormType = "employee" Then sTableName = "_Employees"
        If sFormType = "asset" Then sTableName = "_Assets"
        If sFormType = "desk" Then sTableName = "_Desks"
        If sFormType = "booking" Then sTableName = "_Bookings"
        If sFormType = "move" Then sTableName = "_Moves"
        If sFormType = "request" Then sTableName = "_ServiceRequests"

        If sTableName = "" Then
            Response.Clear()
            Response.Write("Table not defined")
            Response.End()
            Exit Sub
        End If

        'get the json
        sJson = Request.Unvalidated.Form.Item("json")
        ' The value is URL-decoded here, after the form has already been decoded once.
        sJson = HttpUtility.UrlDecode(sJson)
        Dim js As New JavaScriptSerializer()
        ' JavaScriptSerializer turns each JSON array into a list. Its values are indexed
        ' late-bound below, which requires every key above to be present.
        Dim dictResult As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(sJson)

        _Misc.opendb(dbs, sRoot, sProjectName)

        Try

        'validate the fieldnames
        sError = ValidateFields(dictResult, sFormType)

        'validate list items before anything is changed
        For i = 0 To dictResult("origfieldname").count - 1
            ' List items are checked for every kept list field before the delete below, so a bad
            ' list fails the save while the stored properties and columns are still unchanged.
            If sError = "" AndAlso dictResult("newfieldname")(i) <> "-delete-" AndAlso dictResult("fieldtype")(i) = "list" Then sError = ValidateListItems(("" & dictResult("listitems")(i)).Replace(vbLf, ","), dictResult("newfieldname")(i))
        Next

        ' Nothing is written unless both validation passes returned an empty message.
        If sError = "" Then

            'delete all records from _fieldproperties
            sSQL = "delete from [_FieldProperties] where formtype = @formtype"
            ' Every property row for the form is removed. The loop below writes back the fields
            ' that were not deleted.
            cmd = dbs.CreateCommand
            cmd.Parameters.AddWithValue("@formtype", sFormType)
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'loop through each field 
            For i = 0 To dictResult("origfieldname").count - 1

                ' Two marker values drive the loop. An original name of "-new-" means the field
                ' was added in the editor, and a new name of "-delete-" means it was removed.
                sOrigFieldName = dictResult("origfieldname")(i)
                sNewFieldName = dictResult("newfieldname")(i)
                sFieldType = dictResult("fieldtype")(i)
                sListItems = "" & dictResult("listitems")(i)
                sAlias = "" & dictResult("alias")(i)

                'fields deleted from the form are not added back to _fieldproperties
                If sNewFieldName <> "-delete-" Then

                    'validate list items
                    If sFieldType = "list" Then

                        'replace line feeds with commas 
                        sListItems = sListItems.Replace(vbLf, ",")
                        ' Runs the same list check as the pre-pass, on the same comma-joined text
                        ' that is stored.
                        sError = ValidateListItems(sListItems, sNewFieldName)

                    End If

                    'stop on error
                    If sError <> "" Then Exit For

                    'insert the field into _fieldproperties
                    sSQL = "INSERT INTO [_FieldProperties] ("
                    sSQL = sSQL & "[fieldname], "
                    sSQL = sSQL & "[fieldtype], "
                    sSQL = sSQL & "[required], "
                    sSQL = sSQL & "[defaultvalue], "
                    sSQL = sSQL & "[alias], "
                    sSQL = sSQL & "[listitems], "
                    sSQL = sSQL & "[hidecategories], "
                    sSQL = sSQL & "[namepanelclass], "
                    sSQL = sSQL & "[editprofile], "
                    sSQL = sSQL & "[adminonly], "
                    sSQL = sSQL & "[locked], "
                    sSQL = sSQL & "[formtype], "
                    sSQL = sSQL & "[order]"

                    sSQL = sSQL & ") "
                    sSQL = sSQL & " Select "
                    sSQL = sSQL & "@newfieldname, "
                    sSQL = sSQL & "@fieldtype, "
                    sSQL = sSQL & "@required, "
                    sSQL = sSQL & "@defaultvalue, "
                    sSQL = sSQL & "@alias, "
                    sSQL = sSQL & "@listitems, "
                    sSQL = sSQL & "@hidecategories, "

                    sSQL = sSQL & "@panelclass, "
                    sSQL = sSQL & "@editprofile, "
                    sSQL = sSQL & "@adminonly, "
                    sSQL = sSQL & "@locked, "
                    sSQL = sSQL & "@formtype, "
                    ' The order column takes the posted index i. Deleted fields still use up an
                    ' index, so stored orders can skip numbers; GetFieldArray only sorts by them.
                    sSQL = sSQL & "'" & i & "' "
                    cmd = dbs.CreateCommand
                    cmd.Parameters.AddWithValue("@newfieldname", sNewFieldName)
                    cmd.Parameters.AddWithValue("@fieldtype", sFieldType)

                    ' The flag values are bound exactly as they were deserialized from the JSON.
                    cmd.Parameters.AddWithValue("@required", dictResult("required")(i))


                    cmd.Parameters.AddWithValue("@defaultvalue", dictResult("defaultvalue")(i))

                    cmd.Parameters.AddWithValue("@alias", dictResult("alias")(i))

                    cmd.Parameters.AddWithValue("@listitems", sListItems)

                    cmd.Parameters.AddWithValue("@hidecategories", "" & dictResult("hidecategories")(i))


                    cmd.Parameters.AddWithValue("@panelclass", dictResult("panelclass")(i))

                    cmd.Parameters.AddWithValue("@editprofile", dictResult("editprofile")(i))


                    cmd.Parameters.AddWithValue("@adminonly", dictResult("adminonly")(i))


                    cmd.Parameters.AddWithValue("@locked", dictResult("locked")(i))


                    cmd.Parameters.AddWithValue("@formtype", sFormType)
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                End If

                'execute sql to add new field to table
                If sNewFieldName = "-delete-" And sOrigFieldName <> "-new-" Then

                    ' A field that existed and was deleted loses its column. Doubling ] escapes it
                    ' inside the bracketed identifier. A "-new-" field deleted before saving
                    ' touches no column.
                    sSQL = "alter Table [" & sTableName & "] drop column [" & sOrigFieldName.Replace("]", "]]") & "]"
                    cmd = dbs.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                    ' The summary builds up as text such as "deleted 'cost', added 'color', " and
                    ' is passed to RecordAction.
                    sHTML = sHTML & "deleted '" & sOrigFieldName & "', "

                ElseIf sOrigFieldName = "-new-" Then

                    ' The new column's SQL type comes from the posted field type through
                    ' GetSQLFieldType.
                    sSQL = "alter Table [" & sTableName & "] add [" & sNewFieldName.Replace("]", "]]") & "] " & GetSQLFieldType(sFieldType)
                    cmd = dbs.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                    sHTML = sHTML & "added '" & sNewFieldName & "', "

                ElseIf LCase(sOrigFieldName) <> LCase(sNewFieldName) Then

                    'create new field with the new name
                    sSQL = "alter Table [" & sTableName & "] add [" & sNewFieldName.Replace("]", "]]") & "] " & GetSQLFieldType(sFieldType)
                    ' A rename is done as add, copy, drop, in that order, so the data is copied
                    ' before the old column goes away. The comparison ignores case, so changing
                    ' only the case, as in "Cost" to "cost", changes no column.
                    cmd = dbs.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()


                    'copy data to new field with target name
                    sSQL = "update [" & sTableName & "] set [" & sNewFieldName.Replace("]", "]]") & "] = [" & sOrigFieldName.Replace("]", "]]") & "]"
                    ' Each row's value is copied into the new column, and SQL Server converts it
                    ' to the new column's type.
                    cmd = dbs.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                    'delete the field
                    sSQL = "alter Table [" & sTableName & "] drop column [" & sOrigFieldName.Replace("]", "]]") & "]"
                    cmd = dbs.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                    sHTML = sHTML & "renamed '" & sOrigFieldName & "' to '" & sNewFieldName & "', "

                End If

            Next

            ' The accumulated summary is recorded as the "Customize <formtype> Form" action.
            _Misc.RecordAction(sProjectName, dbs, "Customize " & sFormType & " Form", sHTML, Request, Session)
            cmd.Dispose()

        End If

        Finally
            ' The connection is closed even if a statement or the JSON access throws.
            dbs.Close()
        End Try

        ' The client treats an empty body as success and any other text as the error to show.
        Response.Clear()
        Response.Write(sError)
        Response.End()

    End Sub

    ''' <summary>
    ''' Checks every posted field name and returns an error message, or empty when all pass. sError
    ''' is never reset, so one failing field makes the whole save fail. When several checks fail,
    ''' the message from the last one is returned.
    ''' </summary>
    Public Function ValidateFields(dictResult As Dictionary(Of String, Object), sFormType As String) As String

        'loop through each field and validate the fieldnames
        Dim i As Integer
        Dim p As Integer
        Dim sOrigFieldName As String
        Dim sNewFieldName As String
        Dim sError As String = ""

        For i = 0 To dictResult("origfieldname").count - 1

            sOrigFieldName = dictResult("origfieldname")(i)
            sNewFieldName = dictResult("newfieldname")(i)

            ' A blank new name fails. The "-delete-" and "-new-" markers contain none of the
            ' characters rejected below.
            If Trim(sNewFieldName) = "" Then sError = "Fieldnames cannot be blank"
            If InStr(sNewFieldName, "[") > 0 Then sError = "Fieldnames cannot contain the character: ["
            If InStr(sNewFieldName, "]") > 0 Then sError = "Fieldnames cannot contain the character: ]"
            If InStr(sNewFieldName, "\") > 0 Then sError = "Fieldnames cannot contain the character: \"
            If InStr(sNewFieldName, """") > 0 Then sError = "Fieldnames cannot contain the character: """
            If InStr(sNewFieldName, "<") > 0 Then sError = "Fieldnames cannot contain the character: <"
            If InStr(sNewFieldName, ">") > 0 Then sError = "Fieldnames cannot contain the character: >"
            If InStr(sNewFieldName, "`") > 0 Then sError = "Fieldnames cannot contain the character: `"
            If InStr(sNewFieldName, "~") > 0 Then sError = "Fieldnames cannot contain the character: ~"
            If InStr(sNewFieldName, "&") > 0 Then sError = "Fieldnames cannot contain the character: &"
            If InStr(sNewFieldName, ":") > 0 Then sError = "Fieldnames cannot contain the character: :"

            ' A name that matches a hidden system field is rejected unless the field is being
            ' deleted.
            If sNewFieldName <> "-delete-" AndAlso _Asset.IsHiddenSystemField(sNewFieldName, sFormType) = True Then sError = "The field '" & sNewFieldName & "' is a reserved word or system field"

            ' For a new field, the name is compared, trimmed and case-insensitively, with every
            ' original name. For example, adding "Color" while "color" exists fails.
            If sOrigFieldName = "-new-" And sNewFieldName <> "-delete-" Then

                'new field, check that it doesn't exist
                For p = 0 To dictResult("origfieldname").count - 1
                    If Trim(LCase(sNewFieldName)) = Trim(LCase(dictResult("origfieldname")(p))) Then sError = "The field '" & sNewFieldName & "' already exists"
                Next

            ElseIf LCase(sOrigFieldName) <> LCase(sNewFieldName) Then

                'name has been changed, check that it don't exist
                For p = 0 To dictResult("origfieldname").count - 1
                    ' A renamed field must not take any original name, including a name that
                    ' another row is giving up in this same save.
                    If Trim(LCase(sNewFieldName)) = Trim(LCase(dictResult("origfieldname")(p))) Then sError = "The field '" & sNewFieldName & "' already exists"
                Next

            Else

                'hasn't been renamed, just checked that it isn't a reserverd name
                If _Asset.IsHiddenSystemField(sNewFieldName, sFormType) = True Then sError = "The field '" & sNewFieldName & "' is a reserved word or system field"

            End If

        Next

        ' An empty string here lets SaveFieldProps go on to list-item validation.
        Return sError

    End Function

    ''' <summary>
    ''' Maps editor field types to SQL column types for added columns. Any unknown type, "text"
    ''' included, becomes nVARCHAR(255), and "date" is stored as TEXT.
    ''' </summary>
    Public Function GetSQLFieldType(sType As String) As String

        If sType = "memo" Then Return "nTEXT"
        If sType = "list" Then Return "nVARCHAR(255)"
        If sType = "check" Then Return "BIT"
        If sType = "number" Then Return "FLOAT"
        If sType = "date" Then Return "TEXT"
        If sType = "phone" Then Return "nVARCHAR(255)"

        Return "nVARCHAR(255)"

    End Function

End Class
