' Builds the HTML pieces for employee, asset and desk panels: the option list for a floor
' dropdown, the fields a panel shows, and a template div filled with each field's default text.
' GetPanelThemeFields reads a panel's field list from fixed lines of the theme CSS file. It keeps
' the fields that pass its checks and fills parallel ArrayLists, which GetPanelTemplate then
' renders, asking GetPanelTemplateDefault for each field's text from _FieldProperties. Except for
' the floor list, these functions use a connection that the caller opened and still owns.
Imports System.IO
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Web
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module _Asset

    ''' <summary>
    ''' Concatenates one option element per _Floors row, sorted by name, and marks selected the row
    ''' whose floor_id equals sFloorID, ignoring case; ids and names are HTML-encoded.
    ''' </summary>
    Public Function GetPopupDeskList_Floors(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sFloorID As String, ByVal page As System.Web.UI.Page) As String

        GetPopupDeskList_Floors = ""
        Dim dr As Object
        Dim cn
        ' This is the only function here that opens its own connection, and it closes that
        ' connection after the loop.
        opendb(cn, sRootPath, sProjectName)
        Dim strFloors = "select * from [_Floors] order by [FloorName]"

        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = strFloors
        dr = cmd.ExecuteReader

        Do While dr.Read
            ' Prefixing with "" turns a DBNull column into an empty string, so the comparison and
            ' encoding do not fail on null ids or names.
            If LCase(sFloorID) = LCase("" & dr.Item("floor_id")) Then
                GetPopupDeskList_Floors &= "<option selected value=""" & HttpUtility.HtmlEncode("" & dr.Item("floor_id")) & """>" & HttpUtility.HtmlEncode("" & dr.Item("floorname")) & "</option>"
            Else
                GetPopupDeskList_Floors &= "<option value=""" & HttpUtility.HtmlEncode("" & dr.Item("floor_id")) & """>" & HttpUtility.HtmlEncode("" & dr.Item("floorname")) & "</option>"
            End If
        Loop
        dr.Close()
        cmd.Dispose()
        cn.Close()

    End Function

    Public Sub GetPanelThemeFields(ByVal sListMode As String, ByVal sListType As String, ByVal sRootPath As String, ByVal sProjectName As String _
        , ByRef PanelFields_Name As ArrayList, ByRef PanelFields_value As ArrayList, ByRef PanelFields_class As ArrayList, ByVal cn As Object, ByVal page As System.Web.UI.Page, Optional ByVal PanelFields_ShowLabel As ArrayList = Nothing, Optional ByRef bStack As Boolean = False)

        Dim i As Integer
        Dim sThemeFile As String = ""
        Dim sTheme As String
        Dim sEmpPanelLine As String = ""
        Dim sFRPList As String = ""
        Dim sAssetPanelLine As String = ""
        Dim sDeskPanelLine As String = ""
        Dim bThisPanelField As Boolean = False
        Dim sTable As String = ""

        ' Without a settings object in the session, sTheme stays Nothing, which compares equal to
        ' "" in VB, so no theme file is read and the defaults below apply.
        If Not IsNothing(page.Session(sProjectName & "_Settings")) Then
            sTheme = page.Session(sProjectName & "_Settings").theme
        End If

        If sTheme <> "" Then
            ' A theme file in the project folder takes precedence over one of the same name among
            ' the engine themes.
            If System.IO.File.Exists(sRootPath & sProjectName & "\" & sTheme & ".css") Then
                sThemeFile = sRootPath & sProjectName & "\" & sTheme & ".css"
            ElseIf System.IO.File.Exists(sRootPath & "_engine\themes\" & sTheme & ".css") Then
                sThemeFile = sRootPath & "_engine\themes\" & sTheme & ".css"
            End If
        End If

        If sThemeFile <> "" Then
            ' Open template file
            Dim sr As New System.IO.StreamReader(sThemeFile)
            ' The theme file is read by position: the first line is skipped, and lines two to four
            ' hold the employee, asset and desk panel lists.
            sr.ReadLine()
            sEmpPanelLine = sr.ReadLine()
            sAssetPanelLine = sr.ReadLine()
            sDeskPanelLine = sr.ReadLine()
            ' Disregard Ad Panel fields line
            sr.ReadLine()

            sr.Close()
        End If

        If sListType = "employee" Then
            ' Example: the line "EmployeePanel= +FirstName,LastName|stack" passes the 14-character
            ' prefix check and leaves sFRPList as "+firstname,lastname|stack".
            If LCase(Left(sEmpPanelLine, 14)) = "employeepanel=" Then
                sFRPList = Trim(LCase(sEmpPanelLine).Substring(14))
            End If

            ' A missing line, a wrong prefix or an empty list falls back to these built-in
            ' defaults; a list type other than the three leaves both the list and the table empty.
            If sFRPList = "" Then sFRPList = "picture,firstname,lastname"
            sTable = "_Employees"

        ElseIf sListType = "asset" Then
            If LCase(Left(sAssetPanelLine, 11)) = "assetpanel=" Then
                sFRPList = Trim(LCase(sAssetPanelLine).Substring(11))
            End If

            If sFRPList = "" Then sFRPList = "picture,name"
            sTable = "_Assets"

        ElseIf sListType = "desk" Then
            If LCase(Left(sDeskPanelLine, 10)) = "deskpanel=" Then
                sFRPList = Trim(LCase(sDeskPanelLine).Substring(10))
            End If

            If sFRPList = "" Then sFRPList = "picture,deskname"
            sTable = "_Desks"
        End If

        ' Parse stack hint: "field1,field2|stack"
        Dim iPipe As Integer = sFRPList.IndexOf("|"c)
        If iPipe >= 0 Then
            ' Example: "picture,deskname|stack" sets bStack and leaves "picture,deskname". Any
            ' other text after the pipe is dropped without setting bStack.
            If LCase(sFRPList.Substring(iPipe + 1).Trim()) = "stack" Then bStack = True
            sFRPList = sFRPList.Substring(0, iPipe)
        End If

        'Is the field in question in the panel list or part of the name?
        Dim aFRPList() As String = sFRPList.Split(",")
        For i = 0 To aFRPList.Length - 1
            Dim sTrimmedField As String = aFRPList(i).Trim()
            Dim bShowLabel As Boolean = False

            ' Check if field value shows label (has "+" prefix)
            If sTrimmedField.StartsWith("+") Then
                bShowLabel = True
                sTrimmedField = sTrimmedField.Substring(1)
            End If

            bThisPanelField = False
            ' deskname and picture are accepted whether or not FieldExists finds them in the
            ' table.
            If LCase(sTrimmedField) = "deskname" Or LCase(sTrimmedField) = "picture" Then bThisPanelField = True

            If FieldExists(sTrimmedField, sTable, cn) Then bThisPanelField = True

            ' Each list gets its entry in the same step, so one index refers to the same field in
            ' every list. Values and classes start empty for the caller to fill.
            If bThisPanelField Then
                PanelFields_Name.Add(sTrimmedField)
                PanelFields_value.Add("")
                PanelFields_class.Add("")
                If PanelFields_ShowLabel IsNot Nothing Then
                    PanelFields_ShowLabel.Add(bShowLabel)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renders a div whose id and class are the panel type plus "_template". It contains one span
    ''' per field, with the field name in attribute f, an optional label and the HTML-encoded
    ''' default text.
    ''' </summary>
    Public Function GetPanelTemplate(ByVal sPanelType As String, ByVal PanelFields_Name As ArrayList, ByVal cn As Object, Optional ByVal sDeskIconFile As String = "desk.svg", Optional ByVal PanelFields_ShowLabel As ArrayList = Nothing, Optional ByVal bStack As Boolean = False) As String

        Dim sStrings = ""
        Dim i As Integer
        Dim sFieldValue As String
        Dim sClass As String
        Dim sSep As String = If(bStack, "<br>", " ")

        sStrings &= "<div id=""" & sPanelType & "_template"" class=""" & sPanelType & "_template"">"

        ' A picture field appears as the desk icon image only in desk panels; in other panel types
        ' it produces no output.
        If PanelFields_Name.IndexOf("picture") > -1 AndAlso sPanelType = "deskpanel" Then
            sStrings &= "<img src=""../_engine/images/" & sDeskIconFile & """/>"
        End If

        'Build Panel Template
        For i = 0 To PanelFields_Name.Count - 1
            If LCase(PanelFields_Name(i)) <> "picture" Then

                ' Each field runs its own query through GetPanelTemplateDefault on the caller's
                ' connection.
                sFieldValue = HttpUtility.HtmlEncode(GetPanelTemplateDefault(sPanelType, PanelFields_Name(i), cn))

                sClass = "canedit"
                ' Remove canedit class for deskname field in employeepanel
                If sPanelType = "employeepanel" And LCase(PanelFields_Name(i)) = "deskname" Then
                    sClass = ""
                End If

                Dim sLabel As String = ""
                ' The i < Count check stops a label list that is shorter than the name list from
                ' throwing; fields without an entry get no label.
                If PanelFields_ShowLabel IsNot Nothing AndAlso i < PanelFields_ShowLabel.Count AndAlso PanelFields_ShowLabel(i) Then
                    sLabel = "<span class=""ThemeFieldLabel"">" & PanelFields_Name(i) & ":</span> "
                End If
                ' The separator follows every span, including the last, so a stacked panel ends
                ' with a trailing br.
                sStrings &= "<span f='" & PanelFields_Name(i) & "' class='" & sClass & "'>" & sLabel & sFieldValue & "</span>" & sSep
            End If
        Next

        sStrings &= "</div>"

        GetPanelTemplate = sStrings

    End Function

    ''' <summary>
    ''' Maps the panel type to a form type and reads that field's row from _FieldProperties. A row
    ''' with an empty default returns the field name; no row, or an unknown panel type, returns "".
    ''' </summary>
    Public Function GetPanelTemplateDefault(ByVal sPanelType As String, ByVal sFieldName As String, ByVal cn As Object) As String

        Dim SQL As String
        Dim dr As Object
        Dim cmd As Object
        Dim sDefaultValue = ""
        Dim sFormType As String = ""

        If sPanelType = "employeepanel" Then sFormType = "employee"
        If sPanelType = "assetpanel" Then sFormType = "asset"
        If sPanelType = "deskpanel" Then sFormType = "desk"

        ' Quotes in the field name are doubled so the name stays inside the SQL string literal.
        SQL = "Select * from [_FieldProperties] where formtype = '" & sFormType & "' and fieldname = '" & Replace(sFieldName, "'", "''") & "'"

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        dr = cmd.ExecuteReader

        If dr.Read() = True Then
            If "" & dr.Item("defaultvalue") = "" Then
                sDefaultValue = sFieldName
            Else
                sDefaultValue = dr.Item("defaultvalue")
            End If
        End If
        dr.Close()
        cmd.Dispose()

        GetPanelTemplateDefault = sDefaultValue

    End Function

    ''' <summary>
    ''' Collects the names of fields flagged NamePanelClass for a form type. It accepts the flag
    ''' stored either as the text 'true' or as 1.
    ''' </summary>
    Public Function GetPanelClassFields(ByVal sFormType As String, ByVal cn As Object) As ArrayList

        Dim dr As Object
        Dim cmd As Object
        Dim SQL As String
        Dim sFieldName As String
        Dim alFields As New ArrayList

        SQL = "SELECT * FROM _FieldProperties WHERE formtype='" & Replace(sFormType, "'", "''") & "' and ([NamePanelClass] = 'true' OR [NamePanelClass] = 1)"

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        dr = cmd.ExecuteReader

        Do While dr.Read
            sFieldName = "" & dr.Item("fieldname")
            ' The "security group" row is returned under the column name securitygroup_id;
            ' floorname, picture and deskname are never included.
            If LCase(sFieldName) = "security group" Then
                sFieldName = "securitygroup_id"
            End If

            If LCase(sFieldName) <> "floorname" And LCase(sFieldName) <> "picture" And LCase(sFieldName) <> "deskname" Then
                alFields.Add(sFieldName)
            End If
        Loop
        dr.Close()
        cmd.Dispose()

        GetPanelClassFields = alFields

    End Function

    ''' <summary>
    ''' Expects parallel arrays "fieldname" and "fieldvalue" and returns the value at the first name
    ''' that matches without regard to case. A missing key or a short value array is caught and
    ''' gives "", as does a name that is not found.
    ''' </summary>
    Public Function GetJsonFieldValue(ByVal jsonObj As Object, ByVal sFieldName As String) As String
        Try
            For i = 0 To jsonObj("fieldname").count - 1
                If LCase("" & jsonObj("fieldname")(i).value) = LCase(sFieldName) Then
                    Return ("" & jsonObj("fieldvalue")(i).value)
                End If
            Next
        Catch ex As Exception

        End Try
        Return ""
    End Function

End Module
