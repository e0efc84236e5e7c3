Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads projectname, branchid and branchname from the post and looks up _Assets by asset_id.
    ''' If no row matches, it passes the id and name to AddBranchRecord with an empty third
    ''' argument; if a row exists, it answers with an empty body.
    ''' </summary>
    Public Sub CheckBranchRecord()
        'Ensure branch exists in _Assets table
        Dim dbc
        Dim sqlString As String
        Dim cmd, rs
        Dim hasRecord As Boolean
        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        Dim id As String = Request.Form("branchid")
        Dim name As String = Request.Form("branchname")

        opendb(dbc, root, sProject)

        sqlString = "Select * From _Assets WHERE [asset_id] = @id"
        cmd = dbc.CreateCommand
        cmd.Parameters.AddWithValue("@id", id)
        cmd.CommandText = sqlString
        rs = cmd.ExecuteReader
        ' Only whether a first row exists matters. The reader, command and connection are all
        ' closed here, before AddBranchRecord runs, so nothing from the lookup stays open during
        ' that call.
        If rs.Read = True Then hasRecord = True Else hasRecord = False
        rs.Close()
        cmd.Dispose()
        dbc.Close()

        'If no record was found for our branch then add record
        If Not hasRecord Then
            AddBranchRecord(id, name, "")
        Else
            ' Response.End stops the page, so nothing written after it reaches the client; an
            ' empty body is the answer when the record already exists.
            Response.Clear()
            Response.Write("")
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Removes the _Assets row for branchid and then its image file asset&lt;id&gt;.png under the
    ''' project's images folder. Nothing runs unless the permission check passes, GetLockMsg returns
    ''' an empty string and the trimmed id is not blank. No response body is written in any case.
    ''' </summary>
    Public Sub DeleteBranch()
        Dim dbc, cmd
        Dim sqlString As String

        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        If Not RequirePermission(sProject, "manage_assets") Then Exit Sub

        Dim sId As String = Request.Form("branchid")
        If GetLockMsg(root, sProject) = "" Then
            If Trim(sId) <> "" Then
                opendb(dbc, root, sProject)

                sqlString = "DELETE FROM [_assets] WHERE [asset_id] = @branchid"
                cmd = dbc.CreateCommand
                cmd.CommandText = sqlString
                cmd.Parameters.AddWithValue("@branchid", sId)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                cmd.Dispose()
                dbc.Close()

                ' The image path is built by plain concatenation. For example, root "C:\data\",
                ' project "P" and id "7" give "C:\data\P\images\asset7.png", so root must already
                ' end with a separator. The file is deleted only when IsInImagesFolder accepts
                ' that path and the file exists.
                If IsInImagesFolder(root, sProject, root & sProject & "\images\asset" & sId & ".png") AndAlso File.Exists(root & sProject & "\images\asset" & sId & ".png") Then
                    File.Delete(root & sProject & "\images\asset" & sId & ".png")
                End If

            End If
        End If

    End Sub

#Region "REPORTS"
    ''' <summary>
    ''' Creates a _FLOORS row whose floorurl is the literal 'map' and writes the new floor id back
    ''' as the response. It needs manage permission, no lock message and a non-blank name; otherwise
    ''' it returns with no body.
    ''' </summary>
    Public Sub AddMap()
        Dim dbc, cmd
        Dim sqlString As String

        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        If Not RequireManagePermission(sProject) Then Exit Sub

        Dim name As String = Request.Form("mapname")
        If GetLockMsg(root, sProject) = "" Then
            If Trim(name) <> "" Then
                ' Map ids are "m" followed by GetUniqueID. The id is placed directly into the SQL
                ' text, while the posted name goes through the @mapname parameter.
                Dim floorid As String = "m" & GetUniqueID()
                opendb(dbc, root, sProject)

                sqlString = "INSERT INTO [_FLOORS] ([floor_id],[floorname],[floorurl]) SELECT '" & floorid & "', @mapname, 'map'"
                cmd = dbc.CreateCommand
                cmd.CommandText = sqlString
                cmd.Parameters.AddWithValue("@mapname", name)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                ' The log entry is written on the same open connection, so it must come before
                ' dbc.Close.
                RecordAction(sProject, dbc, "Add Map", "Added Map: '" & name & "'", Request, Session)
                dbc.Close()

                Response.Clear()
                Response.Write(floorid)
                Response.End()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns HTML checkbox markup with one div per column of the requested table, read from the
    ''' schema of a select-all query. The layout columns id, top, left, width, height and picalign
    ''' are skipped, compared case-insensitively. Each input's id and label text are both the column
    ''' name.
    ''' </summary>
    Public Sub GetReportTableFields()
        Dim sHTML As String = ""
        Dim dbc, rs, cmd
        Dim sqlString As String
        Dim sField As String
        Dim lngLoop As Integer
        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        Dim table As String = Request.Form("table")

        opendb(dbc, root, sProject)

        ' Any "]" in the table name is doubled so the name stays inside the bracketed identifier;
        ' for example, "a]b" becomes "[a]]b]".
        sqlString = "select * from [" & Replace(table, "]", "]]") & "]"
        cmd = dbc.CreateCommand
        cmd.CommandText = sqlString
        rs = cmd.ExecuteReader
        For lngLoop = 0 To rs.FieldCount - 1
            ' The Select Case has only a Case Else branch, so every data type goes through the
            ' same filter.
            Select Case UCase(rs.GetDataTypeName(lngLoop))
                Case Else
                    sField = rs.GetName(lngLoop)
                    If LCase(sField) <> "id" And LCase(sField) <> "top" And LCase(sField) <> "left" And LCase(sField) <> "width" And LCase(sField) <> "height" And LCase(sField) <> "picalign" Then
                        sHTML = sHTML & "<div class=""checkbox""><label><input id=""" & sField & """ type=""checkbox"" value="""">" & sField & "</label></div>"
                    End If
            End Select
        Next
        rs.Close()
        cmd.Dispose()
        dbc.Close()

        Response.Clear()
        Response.Write(sHTML)
        Response.End()

    End Sub

    ''' <summary>
    ''' Inserts a _Reports row of type 'report' under a new id. The posted name fills both name and
    ''' description, and the posted SQL text and a default stylesheet fill the rest. It then logs
    ''' the action and writes the new id back.
    ''' </summary>
    Public Sub AddReport()
        Dim dbc, cmd
        Dim sqlString As String

        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        If Not RequireManagePermission(sProject) Then Exit Sub
        Dim reportname As String = Request.Form("reportname")
        'Require ValidateRequest(False) and Unvalidated.Form because we need accept HTML and script
        Dim sql As String = Request.Unvalidated.Form("sql")
        Dim styles As String = ""

        If GetLockMsg(root, sProject) <> "" Then Exit Sub
        If Trim(reportname) = "" Then Exit Sub

        Dim newreportid As String = GetUniqueID()
        ' The default stylesheet is a comment line followed by width-auto rules for .col1 to
        ' .col3, each line ending in CRLF.
        styles = ""
        styles &= "/* Column widths */" & vbCrLf
        styles &= ".col1 { width: auto }" & vbCrLf
        styles &= ".col2 { width: auto }" & vbCrLf
        styles &= ".col3 { width: auto }" & vbCrLf

        opendb(dbc, root, sProject)

        sqlString = "INSERT INTO [_Reports] ([id],[name],[type],[description],[sql],[styles]) SELECT @newreportid, @reportname, 'report', @reportname, @reportsql, @reportstyles"
        cmd = dbc.CreateCommand
        cmd.CommandText = sqlString
        cmd.Parameters.AddWithValue("@newreportid", newreportid)
        cmd.Parameters.AddWithValue("@reportname", reportname)
        cmd.Parameters.AddWithValue("@reportsql", sql)
        cmd.Parameters.AddWithValue("@reportstyles", styles)
        cmd.ExecuteNonQuery()
        RecordAction(sProject, dbc, "Add Report", "Added Report: '" & reportname & "'", Request, Session)
        dbc.Close()

        Response.Clear()
        Response.Write(newreportid)
        Response.End()

    End Sub

    ''' <summary>
    ''' Removes a report or list by id, calling MoveToRecycleBin on the same connection before the
    ''' DELETE. The posted type picks the log label: "list" in any case gives "Delete List", and any
    ''' other value gives "Delete Report". The posted name appears only in the log text.
    ''' </summary>
    Public Sub DeleteReport()
        Dim dbc, cmd
        Dim sqlString As String

        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")
        If Not RequireManagePermission(sProject) Then Exit Sub

        Dim id As String = Request.Form("id")
        Dim name As String = Request.Form("name")
        Dim type As String = Request.Form("type")

        If GetLockMsg(root, sProject) = "" Then
            If Trim(id) <> "" Then
                opendb(dbc, root, sProject)

                'Recycle it
                MoveToRecycleBin(root, sProject, "report", id, dbc, Request, Session)

                sqlString = "DELETE FROM [_reports] WHERE [id] = @id"
                cmd = dbc.CreateCommand
                cmd.CommandText = sqlString
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                cmd.Dispose()

                If LCase(type) = "list" Then
                    RecordAction(sProject, dbc, "Delete List", "Deleted List: '" & name & "'", Request, Session)
                Else
                    RecordAction(sProject, dbc, "Delete Report", "Deleted Report: '" & name & "'", Request, Session)
                End If
                dbc.Close()

            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Each wrapper only picks the panel type. GenerateNewPanelName treats anything other than
    ''' "asset" (any case) as a desk.
    ''' </summary>
    Public Sub GetNewDeskName()
        GenerateNewPanelName("desk")
    End Sub

    Public Sub GetNewAssetName()
        GenerateNewPanelName("asset")
    End Sub

    ''' <summary>
    ''' Builds a candidate name as prefix, middle text, start text, number and suffix, and writes
    ''' back the first one not already taken. Taken names come from the posted jsonpanels object and
    ''' from every row of the chosen table.
    ''' </summary>
    Public Sub GenerateNewPanelName(ByVal sType As String)
        Dim table, field, fieldtosearch, captioneng As String
        Dim root As String = GetRoot_FromEngine(Request)
        Dim sProject As String = Request.Form("projectname")

        Dim sFloorId As String = Request.Form("floorid")
        If sFloorId Is Nothing Then sFloorId = ""

        Dim dbc, rs, cmd
        Dim vPanels As New ArrayList
        Dim z As Integer
        Dim autoNum As Integer
        Dim newname As String

        Dim sSearchPrefix As String
        Dim sSearchMid As String
        Dim sSearchSuffix As String
        Dim sSearchStartNum As String

        If LCase(sType) = "asset" Then
            'Asset
            table = "_Assets"
            field = "name"
            fieldtosearch = "assetname"
            captioneng = "Asset"
        Else
            'Desk
            table = "_Desks"
            field = "deskname"
            fieldtosearch = "deskname"
            captioneng = "Desk"
        End If

        'Get valuetocheck
        Try
            ' jsonpanels should be a JSON object whose "assetname" or "deskname" key holds an
            ' array, and each element is added as a string. Any parse failure or wrong shape is
            ' swallowed by the empty Catch, leaving only database names to check against.
            Dim sJsonPanels As String = Request.Unvalidated.Form("jsonpanels")
            If sJsonPanels <> "" Then
                Dim js As New JavaScriptSerializer()
                Dim list As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(sJsonPanels)
                If list IsNot Nothing Then
                    If list.ContainsKey(fieldtosearch) Then
                        Dim g As Object = list.Item(fieldtosearch)
                        For z = 0 To CInt(g.count) - 1
                            vPanels.Add("" & g(z))
                        Next
                    End If
                End If
            End If
        Catch
        End Try

        opendb(dbc, root, sProject)

        ' These are defaults that LoadFloorNamingRulesForType may overwrite by reference. With no
        ' rule applied, a desk search tries "Desk 1", "Desk 2" and so on, starting from autoNum 1.
        sSearchPrefix = ""
        sSearchMid = captioneng
        sSearchSuffix = ""
        sSearchStartNum = " "
        autoNum = 1

        LoadFloorNamingRulesForType(dbc, sFloorId, sType, sSearchPrefix, sSearchMid, sSearchSuffix, sSearchStartNum, autoNum)

        'Get existing names
        cmd = dbc.CreateCommand
        ' All rows of the table are read, not only those on the given floor, so the new name must
        ' differ from every existing one in the table.
        cmd.CommandText = "Select [" & field & "] from [" & table & "]"
        rs = cmd.ExecuteReader
        Do While rs.Read
            vPanels.Add("" & rs.Item(field))
        Loop
        rs.Close()
        cmd.Dispose()

        'Search until we find a new name available as a desk/asset
        z = autoNum - 1
        Do
            z += 1
            ' Numbers autoNum through autoNum+10000 are tried. Once all 10001 are taken, the
            ' method closes the connection and returns without writing a body.
            If z > autoNum + 10000 Then dbc.Close() : Exit Sub
            newname = sSearchPrefix & sSearchMid & sSearchStartNum & z & sSearchSuffix
        Loop While vPanels.IndexOf(newname) <> -1
        dbc.Close()

        Response.Clear()
        Response.Write(newname)
        Response.End()

    End Sub

End Class
