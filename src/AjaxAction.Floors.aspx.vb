Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Math

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds one div per row of _floors, each holding an empty FloorImage img, and passes the
    ''' floor's URL, name, scaled size and panel theme as attributes for client code to read. Rows
    ''' come in whatever order the reader returns them.
    ''' </summary>
    Public Function GetFloorWindows_HTML(cn As Object, sProjectName As String, sRootPath As String) As String
        Dim sPageHTML As String = ""

        Dim sSQL As String = "Select * from [_floors]"

        Dim cmdBuildings As Object = cn.CreateCommand
        cmdBuildings.CommandText = sSQL
        Dim drProjects As Object
        drProjects = cmdBuildings.ExecuteReader

        While drProjects.Read()
            Dim sFloorid As String = "" & drProjects("floor_id")
            Dim sText As String = "" & drProjects("floorname")
            sText = sText.Replace("""", "&quot;")

            Dim sFloorURL As String = HttpUtility.HtmlAttributeEncode("" & drProjects("floorURL"))
            Dim sPanelTheme As String = "" & drProjects("PanelTheme")

            ' A null floorscale leaves the scale at 1, so the stored width and height are used
            ' unchanged.
            Dim nFloorScale As Double = 1
            If Not IsDBNull(drProjects("floorscale")) Then nFloorScale = CDbl(drProjects("floorscale"))

            Dim nWidth As Integer = 0
            Dim nHeight As Integer = 0


            ' Assigning the scaled Double to an Integer rounds it. For example, width 1000 at
            ' scale 0.75 gives 750, and 333 at 1.5 gives 499.5, which rounds to 500. A null width
            ' or height stays 0.
            If Not IsDBNull(drProjects("width")) Then nWidth = (drProjects("width") * nFloorScale)
            If Not IsDBNull(drProjects("height")) Then nHeight = (drProjects("height") * nFloorScale)

            ' The same rounded numbers feed both the inline style and the floorwidth and
            ' floorheight attributes, so they always agree.
            Dim sStyle As String = "width:" & nWidth & "px; height:" & nHeight & "px;"
            sPageHTML &= "<div id=""divfloor_" & sFloorid & """ class=""Floor"" floorurl=""" & sFloorURL & """ floorname=""" & sText & """ floorwidth=""" & nWidth & """ floorheight=""" & nHeight & """ paneltheme=""" & sPanelTheme & """ style=""" & sStyle & """ >"
            sPageHTML &= "<img id=""imgfloor_" & sFloorid & """ class=""FloorImage""/>"
            sPageHTML &= "</div>"

        End While
        drProjects.Close()
        cmdBuildings.Dispose()

        GetFloorWindows_HTML = sPageHTML

    End Function

    ''' <summary>
    ''' Returns one absolutely positioned img for each annotation layer that is named in the posted
    ''' appliedlayers list and has a layer_&lt;layer_id&gt;_&lt;floor&gt;.png file in the project
    ''' images folder. Each img is stretched to the scaled floor size so it lies over the floor
    ''' image.
    ''' </summary>
    Public Function GetAnnotationLayerImages(sProjectName As String, sFloorid As String, cn As Object, noCache As String) As String

        Dim sHTML As String = ""

        ' get list of annotation layers that are active
        Dim sActiveLayers As String
        Dim asActiveLayers As New List(Of String)

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)

        Dim nFloorWidth, nFloorheight As Integer
        Dim nFloorScale As Double

        ' Floor width, height and scale are read once here and reused to size every layer image.
        Call _Misc.GetFloorValues(sFloorid, "", "", nFloorWidth, nFloorheight, nFloorScale, cn)

        sActiveLayers = Request.Form("appliedlayers")
        ' A blank list leaves the function before any layer query runs.
        If Trim(sActiveLayers) = "" Then
            'no active layers to add
            Exit Function
        Else
            ' The split does not trim or lower-case the entries, but layer names are lower-cased
            ' before the lookup. A match therefore needs a lower-case entry with no spaces:
            ' "walls" finds a layer named "Walls", while " walls" or "Walls" does not.
            asActiveLayers = sActiveLayers.Split(",").ToList()

        End If

        ' only use annotation layers explicitly requested by user - in active layer list
        Dim sSQL As String = "Select * from [_Layers] where [layertype] = 'annotation' AND ([scope] IS NULL OR LOWER([scope]) = 'global' OR [floor_id] = @currentfloorid)"

        Dim cmdLayers As Object = cn.CreateCommand
        cmdLayers.CommandText = sSQL
        ' An empty floor id binds DBNull, and comparing floor_id to NULL is never true, so only
        ' unscoped or global layers come back.
        cmdLayers.Parameters.AddWithValue("@currentfloorid", If(sFloorid <> "", sFloorid, DBNull.Value))
        Dim drLayers As Object

        ' Any exception from the query gives empty HTML instead of an error.
        Try
            drLayers = cmdLayers.ExecuteReader()
        Catch ex As Exception
            cmdLayers.Dispose()
            Return sHTML
        End Try

        While drLayers.Read()
            Dim sLayerNameLC As String = LCase("" & drLayers.item("layername"))
            Dim sLayerID As String = "" & drLayers.item("layer_id")

            If asActiveLayers.IndexOf(sLayerNameLC) > -1 AndAlso System.IO.File.Exists(sRoot & sProjectName & "\images\layer_" & sLayerID & "_" & sFloorid & ".png") Then
                Dim nOpacity As Double = 1.0
                Try
                    ' An opacity that is null or cannot be converted keeps the default 1.0.
                    If Not IsDBNull(drLayers("opacity")) Then nOpacity = CDbl(drLayers("opacity"))
                Catch ex As Exception

                End Try
                Dim sOpacity As String = ""
                ' A style is written only below 1. Under a dot-decimal culture, 0.5 gives
                ' "opacity:0.50;". Values of 1 or more add nothing.
                If nOpacity < 1.0 Then
                    sOpacity = "opacity:" & nOpacity.ToString("F2") & ";"
                End If
                ' The size is the stored floor size times the scale, e.g. height 800 at scale 1.5
                ' gives 1200px.
                sHTML &= "<img src=""images/layer_" & sLayerID & "_" & sFloorid & ".png" & noCache & """ class=""FloorImage"" style=""position:absolute;top:0px;left:0px;height:" & nFloorheight * nFloorScale & "px;width:" & nFloorWidth * nFloorScale & "px;" & sOpacity & """/>"
            End If
        End While
        drLayers.Close()
        cmdLayers.Dispose()

        Return sHTML
    End Function

    ''' <summary>
    ''' Decodes a posted base64 image and saves it as ObbeLia_Large_&lt;floorname&gt;.jpg, then
    ''' saves a copy resized to a quarter of the width as ObbeLia_Small_&lt;floorname&gt;.jpg. It
    ''' stops without a response when manage permission is refused.
    ''' </summary>
    Public Sub SaveFloorImage()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)

        Dim sProjectName As String = Request.Form("projectname")
        If Not RequireManagePermission(sProjectName) Then Exit Sub

        Dim sFloorName As String = Request.Form("floorname")
        Dim sImageData As String = Request.Form("ImageStream")

        ' The data-URL prefixes are removed ignoring case, so only the base64 payload reaches
        ' FromBase64String. Any other prefix makes decoding fail, and the Catch handles it.
        sImageData = Replace(sImageData, "data:image/png;base64,", "", 1, -1, CompareMethod.Text)
        sImageData = Replace(sImageData, "data:image/jpeg;base64,", "", 1, -1, CompareMethod.Text)

        ' Have to use a try catch in case the imagedata is not base64, that would cause an exception on conversion
        Try
            Using ms As New MemoryStream(Convert.FromBase64String(sImageData))
                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                Dim sImagesFolder As String = (sRoot & sProjectName & "\images\").Replace("\"c, Path.DirectorySeparatorChar) ' libgdiplus saves to the path itself
                Dim sNewFilePath As String = sImagesFolder & "ObbeLia_Large_" & sFloorName & ".jpg"
                ' Both paths are resolved. The images folder must lie under the root, and the file
                ' must lie in the images folder, so a floor name containing "..\" that leaves the
                ' folder is rejected before anything is written.
                If Not IsPathInside(sImagesFolder, sRoot) OrElse Not IsPathInside(sNewFilePath, sImagesFolder) Then
                    Throw New ArgumentException("Invalid project or floor name.")
                End If

                img.Save(sNewFilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
                sNewFilePath = sImagesFolder & "ObbeLia_Small_" & sFloorName & ".jpg"
                If Not IsPathInside(sNewFilePath, sImagesFolder) Then
                    Throw New ArgumentException("Invalid project or floor name.")
                End If
                Dim newsize As New Size

                newsize.Width = img.Width / 4
                newsize.Height = img.Width / 4
                ' imgLarge keeps the original image so it can still be disposed after ResizeImage
                ' replaces img.
                Dim imgLarge As System.Drawing.Image = img
                img = _Misc.ResizeImage(img, newsize)
                img.Save(sNewFilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
                img.Dispose()
                imgLarge.Dispose()

                ms.Close()
            End Using
        Catch ex As Exception
            ' Any failure here, such as bad base64, an unreadable image, a rejected path or a
            ' failed save, replaces the response with "Error: " and the exception message.
            Response.Clear()
            Response.Write("Error: " & ex.Message)
            Response.End()
            Exit Sub
        End Try

    End Sub

    Private Shared Function IsPathInside(sPath As String, sBase As String) As Boolean
        ' An empty base means the current directory.
        Dim sFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sBase), ".", sBase))
        ' The trailing separator stops a sibling folder from passing: base "C:\imgs" must not
        ' accept "C:\imgs2\a.jpg". Case is ignored in the comparison.
        If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullBase &= Path.DirectorySeparatorChar
        Dim sFullPath As String = Path.GetFullPath(sPath)
        Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Registers a floor for an image file already in the images folder. It checks permission and
    ''' the project lock, enforces the standard-edition limit, works out the dimensions, inserts the
    ''' _FLOORS row, logs the action, and returns a JSON array of floor id, error and size message.
    ''' </summary>
    Public Sub AddFloor()

        Dim nFloorWidth As Integer = 0
        Dim nFloorHeight As Integer = 0

        Dim cn As Object

        ' The array has four slots. Only three are filled, so the fourth serializes as null.
        Dim ValueArray(3) As Object
        Dim jss As New JavaScriptSerializer()

        Dim sErrMsg As String = ""
        Dim sFloorWidthMessage As String = ""    ' message for notifying user if they use an unexpected file for floor image - and the width/height of the image could not be determined.
        Dim RequiredWidth As Integer = 800       ' only used when the uploaded floor image is an svg file.
        Dim RequiredHeight As Integer = 600      ' only used when the uploaded floor image is an svg file.

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)

        ' Get the posted values
        Dim sProjectName As String = Request.Form("projectname")
        If Not RequireManagePermission(sProjectName) Then Exit Sub

        Dim lockMsg As String = _Misc.GetLockMsg(sRoot, sProjectName)
        ' When the project is locked, the request ends without writing any response.
        If lockMsg <> "" Then Exit Sub

        Dim sFloorName As String = Request.Form("floorname")
        Dim sFloorFile As String = Request.Form("floorfile")
        ' These override the 800x600 default, which is used only for existing .svg files.
        If IsNumeric(Request.Form("svgwidth")) Then
            RequiredWidth = CInt(Request.Form("svgwidth"))
        End If
        If IsNumeric(Request.Form("svgheight")) Then
            RequiredHeight = CInt(Request.Form("svgheight"))
        End If

        ' Get a unique signature for the floor
        Dim sFloorID As String = _Misc.GetUniqueID()

        ' Open the project database
        Call _Misc.opendb(cn, sRoot, sProjectName)

        ' Get the floor width and height
        Dim sFloorPath As String = sRoot & sProjectName & "\images\" & sFloorFile
        sFloorPath = Replace(sFloorPath, "/", "\")

        ' Counts floors whose FloorURL is not 'map'. Rows with a null FloorURL are not counted
        ' either, because NOT (NULL = 'map') is not true. Three or more counted floors block the
        ' insert.
        If UCase(Page.Session("appedition")) = "STANDARD EDITION" Then
            Dim sSQL As String = "SELECT COUNT(floor_id) AS floorcount FROM [_Floors] WHERE (NOT (FloorURL = 'map'))"
            Dim cmd2 As Object = cn.CreateCommand()
            cmd2.CommandText = sSQL
            Dim rs2 As Object = cmd2.ExecuteReader()
            rs2.Read()
            Dim floorCount As Integer = rs2("floorcount")
            rs2.Close()
            cmd2.Dispose()
            If floorCount >= 3 Then
                sErrMsg = "error: Floor limit reached. The standard edition allows 3 floors."
            End If
        End If

        If sErrMsg = "" Then

            ' Try to get the floor image dimensions - but may need defaults if image can't be identified.
            If nFloorWidth = 0 Or nFloorHeight = 0 Then
                ' An existing .svg file takes the required size. Any other file, or a missing one,
                ' goes to GetFloorDimensions, which may also set the size message.
                If System.IO.File.Exists(sFloorPath) And (LCase(Right(sFloorFile, 4)) = ".svg") Then
                    nFloorWidth = RequiredWidth
                    nFloorHeight = RequiredHeight
                Else
                    Call _Misc.GetFloorDimensions(sFloorFile, sFloorPath, nFloorWidth, nFloorHeight, sFloorWidthMessage)
                End If
            End If

            ' Add the floor record
            Dim sSQL As String = "INSERT INTO [_FLOORS] ([floor_id],[floorname],[width],[height],[floorurl]) VALUES (@floor_id, @floorname, @width, @height, @floorurl)"
            Dim cmd As Object = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@floor_id", sFloorID)
            cmd.Parameters.AddWithValue("@floorname", sFloorName)
            cmd.Parameters.AddWithValue("@width", nFloorWidth)
            cmd.Parameters.AddWithValue("@height", nFloorHeight)
            ' The stored URL is relative: "images/" followed by the file name exactly as posted.
            cmd.Parameters.AddWithValue("@floorurl", "images/" & sFloorFile)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            ' Add a record to the action log
            Call _Misc.RecordAction(sProjectName, cn, "Add Floorplan", "Added Floorplan: '" & sFloorName & "'", Request, Session)

        End If
        ' The connection is closed on both paths. On the error path the generated floor id is
        ' still returned, although no row was inserted.
        cn.Close()

        ValueArray(0) = sFloorID
        ValueArray(1) = sErrMsg
        ValueArray(2) = sFloorWidthMessage

        ' Return the values 
        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(jss.Serialize(ValueArray))
        Response.End()

    End Sub

End Class
