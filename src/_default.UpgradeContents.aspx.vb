' Upgrade routines for an existing project, run against a caller-supplied open database connection
' and the project's folder on disk. UpgradeContents loads the stored navigation tree as JSON text
' and passes it through successive JSON_AddPage calls, each returning the updated text that the
' next call receives. It then writes the final text back to the _contents table. JSON_AddPage and
' JSON_RemoveToolsPage each parse the tree once and hand its children list to a recursive helper
' that walks nested children arrays. AddUpgradeFieldProp inserts one field definition row, and
' Upgrade_Files resets project files and folders from a template folder.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.DirectoryServices

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Inserts one row into _FieldProperties with a command created from cn, so cn must already be
    ''' open. Each argument becomes a parameter whose SQL type is inferred from its .NET value,
    ''' including the Booleans and the integer order.
    ''' </summary>
    Public Sub AddUpgradeFieldProp(sFieldName As String, sAlias As String, sFieldType As String, bRequired As Boolean, sDefaultValue As String, sListItems As String, sHideCategories As String, bPanelClass As Boolean, bEditProfile As Boolean, bAdminOnly As Boolean, bLocked As Boolean, sFormType As String, iFieldOrder As Integer, cn As Object)

        Dim objAddCommand
        Dim sSQL As String

        sSQL = "INSERT INTO [_FieldProperties] ("
        sSQL += "[fieldname], "
        sSQL += "[alias], "
        sSQL += "[fieldtype], "
        sSQL += "[required], "
        sSQL += "[defaultvalue], "
        sSQL += "[listitems], "
        sSQL += "[hidecategories], "
        sSQL += "[namepanelclass], "
        sSQL += "[editprofile], "
        sSQL += "[adminonly], "
        sSQL += "[locked], "
        sSQL += "[formtype], "
        sSQL += "[order]"

        sSQL += ") "
        ' INSERT ... SELECT over a single list of parameters adds exactly one row. The select list
        ' must keep the column list's order: @panelclass fills namepanelclass and @fieldorder
        ' fills the bracketed order column.
        sSQL += " Select "
        sSQL += "@fieldname, @alias, @fieldtype, @required, @defaultvalue, "
        sSQL += "@listitems, @hidecategories, @panelclass, @editprofile, "
        sSQL += "@adminonly, @locked, @formtype, @fieldorder"

        objAddCommand = cn.CreateCommand
        objAddCommand.CommandText = sSQL

        objAddCommand.Parameters.AddWithValue("@fieldname", sFieldName)
        objAddCommand.Parameters.AddWithValue("@alias", sAlias)
        objAddCommand.Parameters.AddWithValue("@fieldtype", sFieldType)
        objAddCommand.Parameters.AddWithValue("@required", bRequired)
        objAddCommand.Parameters.AddWithValue("@defaultvalue", sDefaultValue)
        objAddCommand.Parameters.AddWithValue("@listitems", sListItems)
        objAddCommand.Parameters.AddWithValue("@hidecategories", sHideCategories)
        objAddCommand.Parameters.AddWithValue("@panelclass", bPanelClass)
        objAddCommand.Parameters.AddWithValue("@editprofile", bEditProfile)
        objAddCommand.Parameters.AddWithValue("@adminonly", bAdminOnly)
        objAddCommand.Parameters.AddWithValue("@locked", bLocked)
        objAddCommand.Parameters.AddWithValue("@formtype", sFormType)
        objAddCommand.Parameters.AddWithValue("@fieldorder", iFieldOrder)

        objAddCommand.ExecuteNonQuery()
        ' Only the command is disposed; the connection stays open for the caller.
        objAddCommand.Dispose()

    End Sub


    Function UpgradeContents(cn As Object, sProjectName As String, sRootPath As String) As String

        Try
            Dim sContentsJSON = _Contents.GetContentsJSON(cn)


            ' Order matters here. The Service Requests folder is added first, with an empty
            ' children array, so the five list pages that follow can find folder_servicerequests
            ' as their parent. Every addition also needs a folder_tools node to exist already;
            ' otherwise the JSON passes through unchanged.
            sContentsJSON = JSON_AddPage(sContentsJSON, "folder_servicerequests", "Service Requests", "../_engine/images/pageicon_request.png", "folder_tools", True)
            sContentsJSON = JSON_AddPage(sContentsJSON, "list_openrequests", "Open Requests", "../_engine/images/pageicon_request.png", "folder_servicerequests", False)
            sContentsJSON = JSON_AddPage(sContentsJSON, "list_closedrequests", "Closed Requests", "../_engine/images/pageicon_request.png", "folder_servicerequests", False)
            sContentsJSON = JSON_AddPage(sContentsJSON, "list_myrequests", "My Requests", "../_engine/images/pageicon_request.png", "folder_servicerequests", False)
            sContentsJSON = JSON_AddPage(sContentsJSON, "list_myclosedrequests", "My Closed Requests", "../_engine/images/pageicon_request.png", "folder_servicerequests", False)
            sContentsJSON = JSON_AddPage(sContentsJSON, "list_myassignedrequests", "My Assigned Requests", "../_engine/images/pageicon_request.png", "folder_servicerequests", False)


            ' bAddFolder is False, so this page is added as a leaf with no children array.
            sContentsJSON = JSON_AddPage(sContentsJSON, "tool_spaceanalytics", "Space Analytics", "../_engine/images/pageicon_report.png", "folder_tools", False)


            Dim cm
            ' The whole tree is one text value in the _contents row named contents, so this update
            ' replaces it wholesale.
            Dim sSQL As String = "UPDATE [_contents] SET [value] = @json WHERE [name] = 'contents'"

            cm = cn.CreateCommand
            cm.CommandText = sSQL
            cm.Parameters.AddWithValue("@json", sContentsJSON)
            cm.ExecuteNonQuery()
            cm.Dispose()
            cm = Nothing


        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Adds one node under the node whose key matches sAddToFolderID and returns the re-serialized
    ''' tree. Empty input, or a root with no children property, comes back unchanged. Example: root
    ''' children [ {key: folder_tools} ] plus key tool_x gives folder_tools.children = [ {icon, key:
    ''' tool_x, title} ].
    ''' </summary>
    Function JSON_AddPage(sJson As String, sKey As String, sTitle As String, sIcon As String, sAddToFolderID As String, bAddFolder As Boolean) As String

        If String.IsNullOrEmpty(sJson) Then Return sJson

        Dim bFound As Boolean = False
        Dim NodeRoot As Object


        ' DeserializeObject yields a Newtonsoft JObject for an object root, so the late-bound
        ' indexers and Add calls edit this live tree, and serializing NodeRoot afterwards captures
        ' the changes.
        NodeRoot = JsonConvert.DeserializeObject(sJson)
        If NodeRoot Is Nothing OrElse NodeRoot("children") Is Nothing Then
            Return sJson
        End If

        JSON_AddPage_Children(NodeRoot("children"), sKey, sTitle, sIcon, sAddToFolderID, bFound, bAddFolder)

        sJson = JsonConvert.SerializeObject(NodeRoot)

        Return sJson

    End Function

    ''' <summary>
    ''' Depth-first search of a children array. Only the node's key is lowercased before comparing,
    ''' so sAddToFolderID matches only when passed in lowercase, as every call in UpgradeContents
    ''' does.
    ''' </summary>
    Function JSON_AddPage_Children(ByRef jsonObjChildren As Object, sKey As String, sTitle As String, sIcon As String, sAddToFolderID As String, ByRef bFound As Boolean, ByRef bAddFolder As Boolean) As String

        ' bFound is shared ByRef across the recursion, so once the node is inserted, later
        ' recursive calls into other subtrees return at once.
        If bFound = True Then Exit Function

        For n = 0 To jsonObjChildren.count - 1

            If LCase(jsonObjChildren(n)("key").value) = sAddToFolderID Then

                ' A matched parent without a children property first gets an empty array, so the
                ' Add below has a target.
                If jsonObjChildren(n)("children") Is Nothing Then
                    jsonObjChildren(n).Add(New JProperty("children", New JArray))
                End If
                ' A folder receives its own empty children array, which lets later calls insert
                ' pages beneath it.
                If bAddFolder = True Then
                    jsonObjChildren(n)("children").add(New JObject(New JProperty("icon", sIcon), New JProperty("key", sKey), New JProperty("title", sTitle), New JProperty("children", New JArray)))
                Else
                    jsonObjChildren(n)("children").add(New JObject(New JProperty("icon", sIcon), New JProperty("key", sKey), New JProperty("title", sTitle)))
                End If
                bFound = True
                Exit For
            End If

            If IsNothing(jsonObjChildren(n)("children")) = False Then
                JSON_AddPage_Children(jsonObjChildren(n)("children"), sKey, sTitle, sIcon, sAddToFolderID, bFound, bAddFolder)
            End If

        Next

    End Function

    ''' <summary>
    ''' Removes every node whose key equals sKey, ignoring case, at any depth, and returns the
    ''' re-serialized tree. JavaScriptSerializer turns objects into dictionaries, so the helper
    ''' works on plain collections rather than JObjects.
    ''' </summary>
    Function JSON_RemoveToolsPage(sJson As String, sKey As String) As String

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()

        Dim NodeRoot As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)
        Dim NodeChildren As Object = ""

        ' TryGetValue already fills NodeChildren. The list is written back to the root after the
        ' helper edits it.
        If NodeRoot.TryGetValue("children", NodeChildren) Then
            NodeChildren = NodeRoot("children")
            JSON_RemoveToolsPage_Children(NodeChildren, sKey)
            NodeRoot("children") = NodeChildren
        End If

        Return serializer.Serialize(NodeRoot)

    End Function

    Sub JSON_RemoveToolsPage_Children(ByRef NodeChildren As Object, sKey As String)

        Dim bRemoved As Boolean = False

        ' Walks backwards so removing item n shifts only items already visited. A forward loop
        ' would skip whatever element slides into position n.
        For n As Integer = NodeChildren.count - 1 To 0 Step -1

            bRemoved = False

            ' Both sides are lowercased here, unlike the match test in the add helper.
            If LCase(sKey) = LCase(NodeChildren(n)("key")) Then
                NodeChildren.remove(NodeChildren(n))
                bRemoved = True
            End If

            ' A removed node is not searched further: index n now points at an already-visited
            ' element, and the removed node's subtree went with it.
            If bRemoved = False Then
                If NodeChildren(n).TryGetValue("children", "") = True Then
                    JSON_RemoveToolsPage_Children(NodeChildren(n)("children"), sKey)

                End If
            End If


        Next

    End Sub

    ''' <summary>
    ''' Brings a project folder in line with a template folder. Paths are built by plain
    ''' concatenation, so sRootPath must end with a path separator, and the project and template
    ''' names are folder names beneath it.
    ''' </summary>
    Public Function Upgrade_Files(sRootPath As String, sProjectName As String, sTemplateName As String) As String

        Try

            Dim file As System.IO.StreamWriter
            ' Append is False, so the marker file is created or overwritten with a single UTF-8
            ' line.
            file = New System.IO.StreamWriter(sRootPath & sProjectName & "\data\Obbelia5.txt", False, System.Text.Encoding.UTF8)
            file.WriteLine("Create a Obbelia project.")
            file.Close()

            ' The other marker file is removed, leaving only the one just written.
            If System.IO.File.Exists(sRootPath & sProjectName & "\data\obbelia4.txt") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\data\obbelia4.txt")
            End If


            ' Leftover import and sync result pages are deleted, each guarded by an existence
            ' check.
            If System.IO.File.Exists(sRootPath & sProjectName & "\importcsv_results.htm") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\importcsv_results.htm")
            End If

            If System.IO.File.Exists(sRootPath & sProjectName & "\synccsv_results.htm") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\synccsv_results.htm")
            End If

            If System.IO.File.Exists(sRootPath & sProjectName & "\importad_results.htm") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\importad_results.htm")
            End If

            If System.IO.File.Exists(sRootPath & sProjectName & "\syncad_results.htm") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\syncad_results.htm")
            End If

            ' File.Copy without the overwrite flag throws if the target exists, so the project's
            ' default.aspx is deleted before the template's copy is made. If the template has no
            ' default.aspx, the project ends up without one.
            If System.IO.File.Exists(sRootPath & sProjectName & "\default.aspx") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\default.aspx")
            End If

            If System.IO.File.Exists(sRootPath & sTemplateName & "\default.aspx") = True Then
                System.IO.File.Copy(sRootPath & sTemplateName & "\default.aspx", sRootPath & sProjectName & "\default.aspx")
            End If

            If System.IO.File.Exists(sRootPath & sProjectName & "\projectstyles.css") = True Then
                System.IO.File.Delete(sRootPath & sProjectName & "\projectstyles.css")
            End If

            Dim path As String

            'import folder
            path = sRootPath & sProjectName & "\import"
            ' A plain file named import would make CreateDirectory fail, so it is deleted first.
            ' An existing import folder is left as it is.
            If System.IO.File.Exists(path) = True Then
                System.IO.File.Delete(path)
            End If
            If System.IO.Directory.Exists(path) = False Then
                System.IO.Directory.CreateDirectory(path)
            End If

        Catch ex As Exception
        End Try

    End Function


End Class
