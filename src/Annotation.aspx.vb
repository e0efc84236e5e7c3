Imports System.Web.UI

''' <summary>
''' Page behind the annotation window: each post names an action that either renders the editor for
''' one floor layer or stores an edited layer image.
''' </summary>
Public Class Annotation
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The action is lower-cased, so "SaveAnnotationImage" and "saveannotationimage" both match;
    ''' any other value, or none, runs neither branch and the page renders as is.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim action = LCase(Request.Form("action"))

        Select Case action

            Case "loadannotationwindow"
                LoadAnnotationWindow()

            Case "saveannotationimage"
                SaveAnnotationImage()

        End Select

    End Sub

    ''' <summary>
    ''' Looks up the floor row for floorid, derives the scaled pixel size, and emits a script that
    ''' calls LoadAnnotationImage with layer, floor, width, height and image URL before showing the
    ''' window.
    ''' </summary>
    Sub LoadAnnotationWindow()

        Dim flayerid, floorid As String
        Dim htmlStr As String
        Dim iw = 0
        Dim ih = 0
        ' Scale 1.0 and size 0 x 0 stay in force when no floor row is found or a column is null.
        Dim floorscale As Double = 1.0
        Dim floorURL As String
        Dim root = _Misc.GetRoot_FromEngine(Request)
        Dim projectname = Request.Form("projectname")

        flayerid = Request.Form("layerid")
        floorid = Request.Form("floorid")

        ' The ids are kept on the window element so client script can read them back later.
        divAnnotationWindow.Attributes("layerid") = flayerid
        divAnnotationWindow.Attributes("floorid") = floorid

        Dim db As Object = Nothing
        ' opendb fills db by reference; because db is typed Object, the command and reader calls
        ' below are late bound.
        _Misc.opendb(db, root, projectname)


        Dim sql = "Select * from [_floors] where floor_id = @floorid"
        Dim dbCommand = db.CreateCommand
        dbCommand.Parameters.AddWithValue("@floorid", floorid)

        dbCommand.CommandText = sql
        Dim dbRead = dbCommand.ExecuteReader


        If dbRead.Read = True Then

            ' Concatenating with "" turns a DBNull URL into an empty string.
            floorURL = "" & dbRead.Item("floorURL")

            ' The scale is read before width and height because both are multiplied by it.
            If IsDBNull(dbRead.Item("floorscale")) = False Then
                floorscale = CDbl(dbRead.Item("floorscale"))
            End If

            If IsDBNull(dbRead.Item("width")) = False Then
                ' CInt rounds half to even: width 800 at scale 1.5 gives 1200, and width 333 at
                ' scale 0.5 gives 166.5, which becomes 166.
                iw = CInt(dbRead.Item("width") * floorscale)
            End If

            If IsDBNull(dbRead.Item("height")) = False Then
                ih = CInt(dbRead.Item("height") * floorscale)
            End If

        End If

        ' The reader is closed before the command is disposed and the connection closed.
        dbRead.Close()
        dbCommand.Dispose()
        db.Close()

        htmlStr = "<script>"
        ' Both ids are JavaScript-string-encoded because they sit inside single-quoted arguments;
        ' width and height are plain integers.
        htmlStr += "LoadAnnotationImage('" & HttpUtility.JavaScriptStringEncode(flayerid) & "','" & HttpUtility.JavaScriptStringEncode(floorid) & "','" & iw & "','" & ih & "','" & floorURL & "')"
        htmlStr += "</script>"

        annotationscript.InnerHtml = htmlStr


        ' Clearing the display style makes the window visible.
        divAnnotationWindow.Style("display") = ""


    End Sub

    ''' <summary>
    ''' Stores the posted PNG data URL and an optional JSON snapshot as
    ''' layer_&lt;layerid&gt;_&lt;floorid&gt; files under the project's images folder, then ends
    ''' with an empty response.
    ''' </summary>
    Sub SaveAnnotationImage()

        Dim img, floorid, flayerid, sSnapshotJson, sSnapshotPath As String
        Dim root = _Misc.GetRoot_FromEngine(Request)
        Dim projectname = Request.Form("projectname")

        ' A non-empty lock message stops the save, and the page then renders normally.
        If _Misc.GetLockMsg(root, projectname) <> "" Then
            Exit Sub
        End If

        img = Request.Form("image")
        floorid = Request.Form("floorid")
        flayerid = Request.Form("layerid")

        'sanitise inputs

        floorid = System.Text.RegularExpressions.Regex.Replace(floorid & "", "[^0-9A-Za-z]", "")
        ' Both ids keep only ASCII letters and digits, so "a/b-1" becomes "ab1"; the & "" turns a
        ' missing field into "".
        flayerid = System.Text.RegularExpressions.Regex.Replace(flayerid & "", "[^0-9A-Za-z]", "")

        ' The target must resolve under root before anything is written.
        If Not IsInsideRoot(root, root & projectname & "\images\layer_" & flayerid & "_" & floorid & ".png") Then
            Exit Sub
        End If

        ' The data-URL prefix is removed case-insensitively, leaving base64; FromBase64String
        ' throws if the rest is not valid base64.
        img = Replace(img, "data:image/png;base64,", "", 1, -1, CompareMethod.Text)
        Dim bytes() As Byte = Convert.FromBase64String(img)
        Using ms As New System.IO.MemoryStream(bytes)
            ' Decoding through Image.FromStream means the payload must be a readable image, and
            ' the save re-encodes it as PNG.
            Dim i As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
            Dim filePath = root & projectname & "\images\layer_" & flayerid & "_" & floorid & ".png"
            ' Backslashes become the platform separator so the path also works where "\" is not a
            ' separator.
            i.Save(filePath.Replace("\"c, System.IO.Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Png) ' libgdiplus opens the path itself, without MONO_IOMAP
            ms.Close()
        End Using

        ' The snapshot is written only when non-empty; a write error is caught and ignored, and
        ' the PNG already saved stays in place.
        sSnapshotJson = Request.Form("snapshotjson") & ""
        sSnapshotPath = root & projectname & "\images\layer_" & flayerid & "_" & floorid & ".json"

        Try
            If sSnapshotJson <> "" Then
                System.IO.File.WriteAllText(sSnapshotPath, sSnapshotJson)
            End If
        Catch ex As Exception

        End Try

        _Employee.SetNoCacheValue(root, projectname, Page, Nothing)

        ' Buffered page output is discarded and the response ended, so the client receives an
        ' empty body.
        Response.Clear()
        Response.Write("")
        Response.End()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Both paths are resolved with GetFullPath and compared as prefixes ignoring case; for
    ''' example, root C:\data and path C:\data\p\..\..\x.png resolve to C:\data\ and C:\x.png,
    ''' giving False. The appended separator keeps C:\data2\x.png from matching C:\data, and an
    ''' empty root means the current directory.
    ''' </summary>
    Private Function IsInsideRoot(ByVal root As String, ByVal path As String) As Boolean
        Dim basePath = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(root), ".", root))
        If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            basePath &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullPath = System.IO.Path.GetFullPath(path)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function


End Class
