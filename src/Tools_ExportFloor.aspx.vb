Imports System.IO
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Public Class Tools_ExportFloor
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every other step runs only when _Misc.SessionOK returns True for the root path and the
    ''' posted project name; otherwise the floor list, the buttons and the header keep their markup
    ''' defaults.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sAction As String
        Dim sRootPath As String
        Dim sProjectName As String
        sAction = Request.Form("action")
        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")

        If _Misc.SessionOK(sRootPath, sProjectName, Page) = True Then
            LoadFloorList(sRootPath, sProjectName)

            ' All three export buttons are hidden first, so at most one is shown. An action other
            ' than "pdf", "jpg" or "print" leaves every button hidden and the header unchanged.
            btnExporttoPrint.Visible = False
            btnExportJPG.Visible = False
            btnExportPDF.Visible = False
            If sAction = "pdf" Then
                btnExportPDF.Visible = True
                spanExportPDFHeader.InnerHtml = "Export to PDF"
            ElseIf sAction = "jpg" Then
                btnExportJPG.Visible = True
                spanExportPDFHeader.InnerHtml = "Export to JPG"
                ' The PDF settings block stays visible only for "pdf" or for an unrecognised
                ' action.
                divPDFSettings.Visible = False
            ElseIf sAction = "print" Then
                btnExporttoPrint.Visible = True
                spanExportPDFHeader.InnerHtml = "Print Floors"
                divPDFSettings.Visible = False
            End If


        End If
    End Sub
    ''' <summary>
    ''' Builds one checkbox per floor, in the order that GetExportFloorList returns the ids, and
    ''' puts the result into divExportFloors. Ids with no matching row are skipped.
    ''' </summary>
    Sub LoadFloorList(ByVal sRootPath As String, ByVal sProjectName As String)
        Dim cn As Object
        Dim sSQL As String
        Dim cmd As Object
        Dim rs As Object
        Dim sFloorID As String, sFloorName As String, sFloorURL As String
        Dim sHTML As String = ""
        Dim iWidth As Integer, iHeight As Integer
        Dim dblScale As Double = 1
        Dim FloorList As New List(Of String)

        ' The connection opened here is shared by the contents lookup and every per-floor query,
        ' and is closed only after the loop.
        _Misc.opendb(cn, sRootPath, sProjectName)


        FloorList = GetExportFloorList(cn, sProjectName)

        For i As Integer = 0 To FloorList.Count - 1
            sSQL = "Select * from [_floors] WHERE floor_id = @floorid"
            cmd = cn.CreateCommand
            cmd.Parameters.AddWithValue("@floorid", FloorList(i))

            cmd.CommandText = sSQL
            rs = cmd.ExecuteReader

            If rs.Read = True Then
                ' Concatenating with "" turns a DBNull column into an empty string instead of
                ' throwing.
                sFloorID = "" & rs.Item("floor_id")
                sFloorName = "" & rs.Item("floorname")
                sFloorURL = "" & rs.Item("floorURL")

                dblScale = 1
                If Not IsDBNull(rs.Item("floorscale")) Then dblScale = CDbl(rs.Item("floorscale"))

                iWidth = 0
                iHeight = 0
                If Not IsDBNull(rs.Item("width")) Then iWidth = CInt(rs.Item("width"))
                If Not IsDBNull(rs.Item("height")) Then iHeight = CInt(rs.Item("height"))

                ' Stored sizes are multiplied by the floor scale, which defaults to 1 when it is
                ' null. For example, a width of 800 with scale 0.5 becomes 400. CInt rounds to the
                ' nearest integer, so 0.5 fractions go to the even value.
                iWidth = CInt(iWidth * dblScale)
                iHeight = CInt(iHeight * dblScale)

                ' The floor URL and the name are HTML-encoded. The floor id is written as is into
                ' the element ids and the floorid attribute.
                sHTML &= "<div class=""form-check""><label class=""form-check-label""><input id=""chkExportFloor_" & sFloorID & """ type=""checkbox"" class=""form-check-input"" floorid=""" & sFloorID & """ floorurl=""" & Server.HtmlEncode(sFloorURL) & """ floorwidth=""" & iWidth & """ floorheight=""" & iHeight & """/><span id=""spanExportFloor_" & sFloorID & """>" & Server.HtmlEncode(sFloorName) & "</span></label></div>"
            End If

            ' The reader and the command are released on each pass, before the next floor's
            ' command runs on the same connection.
            rs.Close
            cmd.Dispose
        Next

        cn.Close

        divExportFloors.InnerHtml = sHTML
    End Sub
    Function GetExportFloorList(ByVal cn As Object, ByVal sProjectName As String) As List(Of String)
        Dim sJSON As String = ""
        Dim js As New JavaScriptSerializer
        Dim FloorList As New List(Of String)


        sJSON = _Contents.GetContentsJSON(cn)

        If sJSON <> "" Then
            ' The raw contents JSON is passed back to _Contents with this project's session
            ' security group id, and only the returned JSON is parsed. An empty first result gives
            ' an empty list.
            sJSON = _Contents.GetContentsJSON_NoHidden(sJSON, CStr(Session(sProjectName & "_securitygroupid")), cn)

            Dim dict As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(sJSON)  'read the json file into dictionary object.

            If dict.TryGetValue("children", "") = True Then
                GetExportFloorList_Children(dict("children"), FloorList)
            End If

        End If

        GetExportFloorList = FloorList

    End Function
    Sub GetExportFloorList_Children(ByRef NodeChildren As Object, ByRef FloorIDList As List(Of String))
        Dim i As Integer

        For i = 0 To NodeChildren.count - 1
            ' Any key starting with "floor_", in any case, adds the text after those six
            ' characters. For example, "Floor_12" adds "12". Matching nodes are still searched for
            ' nested children.
            If LCase(Left(NodeChildren(i)("key"), 6)) = "floor_" Then
                FloorIDList.Add(Mid(NodeChildren(i)("key"), 7))
            End If

            ' The recursion is depth-first, so ids come out in tree order: a parent comes before
            ' its descendants.
            If NodeChildren(i).TryGetValue("children", "") = True Then
                GetExportFloorList_Children(NodeChildren(i)("children"), FloorIDList)
            End If
        Next

    End Sub
End Class
