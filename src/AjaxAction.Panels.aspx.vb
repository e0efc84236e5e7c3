Imports ObbeLia._StringEncrypter
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Web.HttpContext
Imports System.IO.Path
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Net.Http

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads every configured default for the panel's form type, normalises it by field type and
    ''' appends it to the two ByRef lists that SaveFloorPanels splices into its INSERT column list
    ''' and SELECT value list. Each entry ends with ", " so the caller's fixed columns can follow.
    ''' Defaults are written as quoted literals, not parameters, with single quotes doubled; for
    ''' example, a default of O'Neil for Dept adds "[Dept], " and "'O''Neil', ".
    ''' </summary>
    Public Sub AddDefaultValues(sPanelType As String, sProjectName As String, ByRef SQLFields_AddFields As String, ByRef SQLFields_AddValues As String, cn As Object)
        Dim sSQL, sDefaultValue, sFieldType, sDatePattern As String
        Dim rs, cmd As Object

        ' Any other panel type leaves the form type and table suffix empty, so the query below
        ' filters on FormType = ''.
        Dim sFormType As String = ""
        If LCase(sPanelType) = "asset" Then sFormType = "asset"
        If LCase(sPanelType) = "desk" Then sFormType = "desk"
        If LCase(sPanelType) = "employee" Then sFormType = "employee"

        Dim sTableName_Ext As String = "" ' _Employees, _Desks, _Assets
        If sFormType = "asset" Then sTableName_Ext = "_Assets"
        If sFormType = "desk" Then sTableName_Ext = "_Desks"
        If sFormType = "employee" Then sTableName_Ext = "_Employees"

        Dim lsAddFieldNames As New List(Of String)
        Dim lsAddFieldValues As New List(Of String)

        Dim sDefaultValueDate As DateTime

        ' Null and empty defaults are filtered out in SQL, so only configured defaults reach the
        ' loop.
        sSQL = "SELECT FieldName, FieldType, DefaultValue FROM [_FieldProperties] WHERE (NOT (DefaultValue IS NULL)) AND (NOT (DefaultValue = '')) AND FormType = @formtype"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@formtype", sFormType)

        rs = cmd.ExecuteReader
        While rs.Read
            sDefaultValue = "" & rs("defaultvalue")
            sFieldType = LCase("" & rs("fieldtype"))
            ' A date default that parses is used, and any other text falls back to the current
            ' time. Either value is then formatted with the project's date pattern.
            If sFieldType = "date" Then
                sDefaultValueDate = Now
                If IsDate(sDefaultValue) Then sDefaultValueDate = CDate(sDefaultValue)
                sDatePattern = _Misc.GetProjectDatePattern(sProjectName, Session, Request)
                sDefaultValue = sDefaultValueDate.ToString(sDatePattern)
            ElseIf sFieldType = "number" Then
                If Not IsNumeric(sDefaultValue) Then sDefaultValue = ""
            ElseIf sFieldType = "check" Then 'true if checked
                If LCase(sDefaultValue) = "true" Then
                    sDefaultValue = "true"
                Else
                    sDefaultValue = "false"
                End If
            End If
            If sDefaultValue <> "" Then

                lsAddFieldNames.Add("" & rs("fieldname"))
                lsAddFieldValues.Add(sDefaultValue)

            End If
        End While
        rs.Close()
        cmd.Dispose()

        ' A default is skipped when its bracketed name already appears in the column list, so a
        ' posted value wins. The search ignores case, so "[firstname], " blocks a FirstName
        ' default. A default is also skipped when FieldExists rejects it for the table.
        For nx = 0 To lsAddFieldNames.Count - 1
            If InStr(SQLFields_AddFields, "[" & lsAddFieldNames.Item(nx) & "]", vbTextCompare) = 0 Then ' Lets not add it twice if it's already there 
                If _Misc.FieldExists(lsAddFieldNames.Item(nx), sTableName_Ext, cn) = True Then ' Has to be a valid field  
                    SQLFields_AddFields = SQLFields_AddFields & "[" & lsAddFieldNames.Item(nx) & "], "
                    SQLFields_AddValues = SQLFields_AddValues & "'" & lsAddFieldValues.Item(nx).Replace("'", "''") & "', "
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes one employee, desk or asset by panel id through the matching delete routine, passing
    ''' the deletefromdb flag. A blank id or an unknown panel type only opens and closes the
    ''' connection. No response body is written.
    ''' </summary>
    Public Sub DeletePanel()
        Dim cn As Object
        Dim sPanelID, sRootPath, sProjectName, sPanelType As String
        Dim bDeleteFromDB As Boolean

        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sPanelType = Request.Form("paneltype")
        ' The form string is converted to Boolean by Visual Basic's implicit conversion, so the
        ' client sends a value such as "true" or "false".
        bDeleteFromDB = Request.Form("deletefromdb")

        _Misc.opendb(cn, sRootPath, sProjectName)

        sPanelID = Request.Form("panelid")
        If Trim(sPanelID) <> "" Then

            ' A "stafflist" panel is deleted the same way as an employee panel.
            If LCase(sPanelType) = "employeepanel" Or LCase(sPanelType) = "stafflist" Then
                _Employee.DeleteEmp(sRootPath, sProjectName, sPanelID, cn, Page, bDeleteFromDB)
            ElseIf LCase(sPanelType) = "deskpanel" Then
                _Asset.DeleteDesk(sRootPath, sProjectName, sPanelID, cn, Page, bDeleteFromDB)
            ElseIf LCase(sPanelType) = "assetpanel" Then
                _Asset.DeleteAsset(sRootPath, sProjectName, sPanelID, cn, Page, bDeleteFromDB)
            End If

        End If

        cn.Close()

    End Sub

    ''' <summary>
    ''' Writes the floor's panel markup from GetPanels_HTML. When SessionOK fails, nothing is
    ''' written.
    ''' </summary>
    Public Sub GetPanels()
        Dim cn As Object
        Dim sRootPath, sProjectName, sFloorID, sHTML As String

        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sFloorID = Request.Form("floorid")

        If _Misc.SessionOK(sRootPath, sProjectName, Page) = True Then

            _Misc.opendb(cn, sRootPath, sProjectName)

            sHTML = GetPanels_HTML(cn, sRootPath, sProjectName, sFloorID)

            cn.Close()

            Response.Clear()
            Response.Write(sHTML)
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Replies with a string that changes when the floor's employee or desk rows change. On SQLite
    ''' it is six parts: counts plus the highest rowid, so 3 employees (max rowid 17), 2 desks (max
    ''' 9) and 50 employees in all (max 60) give "3|17|2|9|50|60". The other branch carries only the
    ''' three counts, "3|2|50", so an edit that keeps the counts leaves it unchanged.
    ''' </summary>
    Public Sub GetFloorHash()
        Dim cn As Object = Nothing
        Dim sRootPath, sProjectName, sFloorID, sHash As String

        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sFloorID = Request.Form("floorid")

        If _Misc.SessionOK(sRootPath, sProjectName, Page) = True Then

            _Misc.opendb(cn, sRootPath, sProjectName)
            sHash = ""

            Try
                Dim cmd = cn.CreateCommand
                ' SQLite joins text with || and exposes rowid, while the other branch concatenates
                ' CAST values with +.
                If TypeOf cn Is SQLiteConnection Then
                    cmd.CommandText = "SELECT (SELECT COUNT(*) FROM _Employees WHERE Floor_Id = @fid) || '|' || COALESCE((SELECT MAX(rowid) FROM _Employees WHERE Floor_Id = @fid), 0) || '|' || (SELECT COUNT(*) FROM _Desks WHERE Floor_Id = @fid) || '|' || COALESCE((SELECT MAX(rowid) FROM _Desks WHERE Floor_Id = @fid), 0) || '|' || (SELECT COUNT(*) FROM _Employees) || '|' || COALESCE((SELECT MAX(rowid) FROM _Employees), 0)"
                Else
                    cmd.CommandText = "SELECT CAST((SELECT COUNT(*) FROM _Employees WHERE Floor_Id = @fid) AS VARCHAR(20)) + '|' + CAST((SELECT COUNT(*) FROM _Desks WHERE Floor_Id = @fid) AS VARCHAR(20)) + '|' + CAST((SELECT COUNT(*) FROM _Employees) AS VARCHAR(20))"
                End If

                cmd.Parameters.AddWithValue("@fid", sFloorID)
                sHash = "" & cmd.ExecuteScalar
                cmd.Dispose()
            Catch ex As Exception
                ' A fresh GUID on each failure means no two failed replies match each other or any
                ' earlier hash.
                sHash = Guid.NewGuid.ToString() ' Assume the engine was upgraded and missing new SQL fields to force a client refresh
            End Try

            cn.Close()

            Response.Clear()
            Response.Write(sHash)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Builds the floor markup in a fixed order: annotation layer images (skipped in drawannotation
    ''' mode), then bookings, desks, employees and assets. Every builder gets the same floor scale
    ''' and no-cache suffix. The result is wrapped in a span keyed by floor id that carries this
    ''' user's move and service request permissions.
    ''' </summary>
    Public Function GetPanels_HTML(cn As Object, sRootPath As String, sProjectName As String, sFloorID As String) As String
        Dim sHTML, sNoCache As String
        Dim dFloorScale As Double

        sHTML = ""

        ' The suffix is computed once and shared, so every image URL in one reply uses the same
        ' value.
        sNoCache = "?noCache=" & _Employee.GetNoCacheValue(cn)

        dFloorScale = _Misc.GetFloorScale(cn, sFloorID)

        If Request.Form("mode") <> "drawannotation" Then sHTML = sHTML & GetAnnotationLayerImages(sProjectName, sFloorID, cn, sNoCache)

        sHTML = sHTML & GetPanels_Booking(sProjectName, sRootPath, cn, sFloorID, dFloorScale, sNoCache)
        sHTML = sHTML & GetPanels_Desk(sProjectName, sRootPath, cn, sFloorID, dFloorScale, sNoCache)
        sHTML = sHTML & GetPanels_Employee(sProjectName, sRootPath, cn, sFloorID, dFloorScale, sNoCache)
        sHTML = sHTML & GetPanels_Asset(sProjectName, sRootPath, cn, sFloorID, dFloorScale, sNoCache)

        ' The project's permissions object must already be in the session. The floor id is
        ' attribute-encoded, and the permission values are lowercased into the attributes.
        Dim sPanelsOpenTag As String = "<span id='spanPanels_" & System.Web.HttpUtility.HtmlAttributeEncode(sFloorID) & "' canrequestmove='" & LCase(Session(sProjectName & "_Permissions").Request_Move) & "' canrequestservice='" & LCase(Session(sProjectName & "_Permissions").Request_Service) & "'>"
        sHTML = sPanelsOpenTag & sHTML & "</span>"

        Return sHTML
    End Function

    ''' <summary>
    ''' Returns the theme's CSS wrapped in a style tag, for example
    ''' root\_engine\themes\paneltheme_dark.css for theme "dark". When the file is missing it
    ''' returns "".
    ''' </summary>
    Public Function GetPanelThemeStyles(sPanelTheme As String, cn As Object, sRootPath As String) As String
        Dim sr As StreamReader
        Dim sStyles As String
        sStyles = ""

        If File.Exists(sRootPath & "\_engine\themes\paneltheme_" & sPanelTheme & ".css") Then
            'load style file
            sr = New StreamReader(sRootPath & "\_engine\themes\paneltheme_" & sPanelTheme & ".css")
            sStyles = sr.ReadToEnd
            'build as style tag
            sStyles = "<style>" & sStyles & "</style>"
            sr.Close()
        End If 'assurance that file exists

        Return sStyles
    End Function

End Class
