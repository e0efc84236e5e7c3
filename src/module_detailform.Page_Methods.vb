' Server-side handlers and HTML builders for a detail form page. The four request handlers share
' one pattern: they read "projectname" and an id or id list from the posted form, open the project
' database with opendb, run a parameterized query or per-id delete, close everything, write the
' reply, and end the response. The two lookups reply with a positional JSON array. The two deletes
' first require GetLockMsg to return an empty string. The three builders take an already open
' reader or connection from the caller and return form markup; GetDetailFormPicture also sets the
' position of divDetailFormButtons.
Imports ErikEJ.SqlCe
Imports Newtonsoft
Imports System.IO

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Public Sub GetRequestValues()

        Dim sLoc As String = ""
        Dim sFloorURL As String = ""
        Dim sSQL As String
        Dim MyData As Object
        Dim MyReader As Object
        Dim cn As Object
        Dim sRet As String
        Dim sProjectName As String
        Dim sRequestID As String
        Dim sRequestTitle As String = ""
        Dim sRequestVer As String = ""
        Dim sFullName As String = ""
        Dim sRequestStatus As String = ""
        Dim sError As String = ""

        Dim MyResult(6) As Object
        Dim js = New System.Web.Script.Serialization.JavaScriptSerializer
        Dim sRoot As String

        sRoot = GetRoot_FromEngine(Request)
        sProjectName = Request.Form.Item("projectname")
        sRequestID = Request.Form.Item("requestid")

        opendb(cn, sRoot, sProjectName)
        sSQL = "Select requestrec from _ServiceRequests WHERE [request_id] = @id"
        MyData = cn.CreateCommand
        With MyData.Parameters
            .AddWithValue("@id", sRequestID)
        End With
        MyData.CommandText = sSQL
        MyReader = MyData.ExecuteReader
        ' requestrec holds a prefix and a title joined by an underscore. For "V2_Broken chair",
        ' IndexOf gives 2, so the title is Mid from character 4 ("Broken chair") and the version
        ' is the first 2 characters, lowercased ("v2").
        If MyReader.Read = True Then
            sRet = "" & MyReader.Item("requestrec")
            If sRet <> "" Then
                sRequestTitle = Mid(sRet, sRet.IndexOf("_") + 2)
                sRequestVer = LCase(Mid(sRet, 1, sRet.IndexOf("_")))
            End If
        Else
            sError = "Record not found."
        End If
        ' The reader, then the command, then the connection are closed before any response is
        ' written, so the connection is released even though Response.End stops the page.
        MyReader.Close()
        MyData.Dispose()
        cn.Close()

        ' The reply is read by position, with title at index 4, version at 5 and the error at 6.
        ' Slots 0 to 3 are never assigned in this method and keep their initial empty strings.
        MyResult(0) = New aa(Of String)(sLoc)
        MyResult(1) = New aa(Of String)(sFloorURL)
        MyResult(2) = New aa(Of String)(sFullName)
        MyResult(3) = New aa(Of String)(sRequestStatus)
        MyResult(4) = New aa(Of String)(sRequestTitle)
        MyResult(5) = New aa(Of String)(sRequestVer)
        MyResult(6) = New aa(Of String)(sError)


        ' Response.End stops page processing after the write, so only this JSON array reaches the
        ' client.
        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(js.Serialize(MyResult))
        Response.End()

    End Sub

    Public Sub GetDeskValues()

        Dim sFloor_ID As String = ""
        Dim sFloorURL As String = ""
        Dim sLat As String = ""
        Dim sLong As String = ""
        Dim sSQL As String
        Dim MyData As Object
        Dim MyReader As Object
        Dim cn As Object
        Dim sProjectName As String
        Dim sDeskID As String
        Dim sError As String = ""

        Dim MyResult(4) As Object
        Dim js = New System.Web.Script.Serialization.JavaScriptSerializer
        Dim sRoot As String

        sRoot = GetRoot_FromEngine(Request)
        sProjectName = Request.Form.Item("projectname")
        sDeskID = Request.Form.Item("deskid")

        opendb(cn, sRoot, sProjectName)
        ' The LEFT OUTER JOIN still returns a desk whose Floor_Id matches no floor. In that case
        ' FloorURL is null, and the "" & prefix below turns it into an empty string.
        sSQL = "Select _Desks.*, _Floors.FloorURL From _Desks LEFT OUTER Join _Floors On _Desks.Floor_Id = _Floors.floor_id WHERE [desk_id] = @id"
        MyData = cn.CreateCommand
        With MyData.Parameters
            .AddWithValue("@id", sDeskID)
        End With
        MyData.CommandText = sSQL
        MyReader = MyData.ExecuteReader
        If MyReader.Read = True Then
            sFloor_ID = "" & MyReader.Item("floor_id")
            sFloorURL = "" & MyReader.Item("floorurl")
            sLat = "" & MyReader.Item("latitude")
            sLong = "" & MyReader.Item("longitude")
        Else
            sError = "Record not found."
        End If
        MyReader.Close()
        MyData.Dispose()
        cn.Close()

        ' The reply order is floor id, floor URL, latitude, longitude, then the error text, which
        ' is "Record not found." when no desk matched.
        MyResult(0) = New aa(Of String)(sFloor_ID)
        MyResult(1) = New aa(Of String)(sFloorURL)
        MyResult(2) = New aa(Of String)(sLat)
        MyResult(3) = New aa(Of String)(sLong)
        MyResult(4) = New aa(Of String)(sError)

        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(js.Serialize(MyResult))
        Response.End()

    End Sub


    Public Sub DeleteAssets()
        Dim cn As Object
        Dim sRoot, sProjectName, sIDs, sLockMsg As String
        Dim sError As String = ""

        sRoot = GetRoot_FromEngine(Request)
        sProjectName = Request.Form.Item("projectname")
        sIDs = Request.Form.Item("ids")
        sLockMsg = GetLockMsg(sRoot, sProjectName)

        ' If the project is locked or the id list is blank, nothing is written and the response is
        ' not ended here.
        If sLockMsg = "" Then
            If Trim(sIDs) = "" Then Exit Sub
            Dim MyIDArray() As String = Split(sIDs, ",", , CompareMethod.Binary)

            opendb(cn, sRoot, sProjectName)

            ' The loop stops one short of the last array element. With ids "3,7," the split gives
            ' "3", "7" and "", so both ids are deleted. With ids "3,7", only 3 would be deleted.
            For i As Integer = 0 To UBound(MyIDArray) - 1
                If Trim(MyIDArray(i)) <> "" Then
                    ' Each call overwrites sError, so the reply carries only the text returned by
                    ' the last DeleteAsset call.
                    sError = DeleteAsset(sRoot, sProjectName, MyIDArray(i), cn, Me.Page, True)
                End If
            Next

            'Close the recordset
            cn.Close()

            Response.Clear()
            Response.Write(sError)
            Response.End()

        End If

    End Sub

    Public Sub DeleteDesks()
        Dim cn As Object
        Dim sRoot As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form.Item("projectname")
        Dim sIDs As String = Request.Form.Item("ids")
        Dim sLockMsg As String = GetLockMsg(sRoot, sProjectName)

        ' This follows the same lock check, trailing-comma rule and shared connection as
        ' DeleteAssets, but the reply is always an empty string.
        If sLockMsg = "" Then
            If Trim(sIDs) = "" Then Exit Sub
            Dim MyIDArray() As String = Split(sIDs, ",", , CompareMethod.Binary)

            opendb(cn, sRoot, sProjectName)

            For i As Integer = 0 To UBound(MyIDArray) - 1
                If Trim(MyIDArray(i)) <> "" Then
                    DeleteDesk(sRoot, sProjectName, MyIDArray(i), cn, Me.Page, True)
                End If
            Next

            'Close the recordset
            cn.Close()

            Response.Clear()
            Response.Write("")
            Response.End()
        End If
    End Sub

    Public Function GetDetailFormPicture(ByVal Field() As String, ByVal sFormType As String, ByVal sMode As String, ByVal MyReader As Object, ByVal sRootPath As String, ByVal sProjectName As String) As String

        Dim sValue As String = ""
        Dim sImagePath As String
        Dim sID As String
        Dim sUnique As String
        Dim sHidden As String = ""

        sImagePath = sRootPath & sProjectName & "\images\"
        ' The noCache query string changes on each render, so the browser reloads a picture that
        ' was replaced under the same file name.
        sUnique = "?noCache=" & GetUniqueID()

        ' Field(3) supplies the default picture source, so Field needs at least four elements. A
        ' stored image file for an existing record replaces it.
        If Field(3) <> "" Then
            sValue = Field(3)
        End If
        If sFormType = "employee" And sMode <> "new" Then
            sID = MyReader.Item("id")
            If System.IO.File.Exists(sImagePath & sID & ".jpg") Then
                sValue = "images/" & sID & ".jpg" & sUnique
            End If
        ElseIf sFormType = "asset" And sMode <> "new" Then
            sID = MyReader.Item("asset_id")
            ' Pictures are looked up by record key and form type. Asset 12 maps to
            ' images\asset12.png on disk and is served as "images/asset12.png?noCache=…".
            If System.IO.File.Exists(sImagePath & "asset" & sID & ".png") Then
                sValue = "images/asset" & sID & ".png" & sUnique
            End If
        ElseIf sFormType = "desk" And sMode <> "new" Then
            sID = MyReader.Item("desk_id")
            If System.IO.File.Exists(sImagePath & "desk" & sID & ".png") Then
                sValue = "images/desk" & sID & ".png" & sUnique
            End If
        End If

        ' With no picture, the wrapper is hidden and the buttons flow statically. With a picture,
        ' the buttons are positioned absolutely.
        If sValue = "" Then
            sHidden = "style=""display:none"""
            divDetailFormButtons.Style.Item("position") = "static"
        Else
            divDetailFormButtons.Style.Item("position") = "absolute"
        End If
        GetDetailFormPicture = "<div fieldname=""picture"" fieldtype=""image"" formtype=""" & sFormType & """ class=""DetailFormPicWrapper"" " & sHidden & "><img src=""" & sValue & """/></div>"

    End Function

    Public Sub GetCustomHTML(ByVal RecReader As Object, ByVal cn As Object, ByVal sFormType As String, ByRef sCustomHTML As String, ByRef sCustomHTML_Template As String, ByVal sSelectedCategory As String)

        ' A blank category is mapped to "-blank-" so it can be listed in hidecategories like any
        ' other category.
        If Trim(sSelectedCategory) = "" Then sSelectedCategory = "-blank-"

        Dim sSQL As String
        Dim MyData As Object
        Dim MyReader As Object

        'Getting the _FieldProperties data for the
        'form fields
        sSQL = "Select * from [_FieldProperties] where formtype=@formtype and [fieldname]='custom html'"
        MyData = cn.CreateCommand
        With MyData.Parameters
            .AddWithValue("@formtype", sFormType)
        End With
        MyData.CommandText = sSQL
        MyReader = MyData.ExecuteReader
        If MyReader.Read = True Then
            Dim vCategories As String = "" & MyReader.Item("hidecategories")
            ' The split does not trim, and IndexOf is case-sensitive. A list of "A, B" hides "A"
            ' and " B" but not "B".
            Dim aCategories() As String = vCategories.Split(",")

            'If the selected category is not in the hidden array, then set the custom html.
            If Array.IndexOf(aCategories, sSelectedCategory) = -1 Then
                ' If no custom html row exists for this form type, sCustomHTML_Template keeps the
                ' value the caller passed in.
                sCustomHTML_Template = "" & MyReader.Item("listitems")
            Else
                sCustomHTML_Template = ""
            End If
        End If
        MyReader.Close()
        MyData.Dispose()

        ' Both [field] and [*field] placeholders are replaced, ignoring case, with HTML-encoded
        ' values. For example, Name "A&B" turns "Desk [Name]" into "Desk A&amp;B". Placeholders
        ' for null fields are left as they are.
        sCustomHTML = sCustomHTML_Template
        For i As Integer = 0 To RecReader.FieldCount - 1
            If Not IsDBNull(RecReader.Item(i)) Then
                Dim sFieldValue As String = System.Web.HttpUtility.HtmlEncode("" & RecReader.Item(i))
                sCustomHTML = Replace(sCustomHTML, "[" & RecReader.GetName(i) & "]", sFieldValue, 1, -1, CompareMethod.Text)
                sCustomHTML = Replace(sCustomHTML, "[*" & RecReader.GetName(i) & "]", sFieldValue, 1, -1, CompareMethod.Text)
            End If
        Next
        ' The wrapper is always added, even when the template is empty or hidden.
        sCustomHTML = "<div class=""nodrag"">" & sCustomHTML & "</div>"

    End Sub

    Public Function BuildFloorList(ByVal cn As Object, ByVal RecReader As Object, ByVal sFormType As String, ByVal sMode As String) As String

        Dim sSQL As String
        Dim MyData As Object
        Dim MyReader As Object
        Dim sList As String = ""
        Dim sSel As String
        Dim sStr As String
        Dim sDisabled As String = ""

        ' The "[none]" option with value -1 always comes first. It stays selected by default when
        ' no floor matches.
        sList += "<option value=""-1"">[none]</option>"

        sSQL = "SELECT * from [_Floors]"
        MyData = cn.CreateCommand
        MyData.CommandText = sSQL
        MyReader = MyData.ExecuteReader
        Do While MyReader.Read = True
            sSel = ""
            If sMode <> "new" Then
                ' Both floor ids are compared as strings, so the record's floor is marked selected
                ' only on an exact text match. In "new" mode nothing is preselected.
                If "" & RecReader.Item("floor_id") = "" & MyReader.Item("floor_id") Then
                    sSel = " selected "
                End If
            End If
            ' The id is attribute-encoded and the floor name is HTML-encoded before they go into
            ' the markup.
            sList += "<option value=""" & System.Web.HttpUtility.HtmlAttributeEncode("" & MyReader.Item("floor_id")) & """" & sSel & ">" & System.Web.HttpUtility.HtmlEncode("" & MyReader.Item("floorname")) & "</option>"
        Loop
        MyReader.Close()
        MyData.Dispose()

        ' An employee record that already has a desk gets a disabled floor list, so its floor
        ' cannot be changed here.
        If sFormType = "employee" AndAlso ("" & RecReader.Item("desk_id") <> "") Then sDisabled = "disabled"

        sStr = "<select fieldname=""floor_id"" fieldtype=""list"" " & sDisabled & " onchange=""FieldChanged(this)"">" & sList & "</select>"

        Return sStr

    End Function

End Class
