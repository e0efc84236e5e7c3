Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.IO
Partial Public Class DetailForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Decides whether one field is displayed. Field(0) is the name, Field(1) the type and Field(6)
    ''' a comma list of categories. The rules run in sequence and a later assignment overrides an
    ''' earlier one, so the final PICTURE check beats every other rule.
    ''' </summary>
    Function ShowField(ByVal myReader As Object, ByVal Field() As String, ByVal sMode As String, ByVal sFormType As String, sCustomHTML_Template As String, ByVal sSelectedCategory As String) As Boolean
        Dim sValue As String = ""

        Dim bDefaultShow As Boolean
        Dim bShowField As Boolean = True
        Dim sFieldName As String
        Dim sFieldType As String
        Dim sVisible() As String
        Dim bHideEmpty As Boolean = False

        ' The name is upper-cased, so every name comparison below uses capitals. The type is
        ' compared through LCase instead.
        sFieldName = UCase(Field(0))
        sFieldType = Field(1)
        ' The entries are not trimmed or lower-cased, so "lab, office" gives " office". That entry
        ' never matches the category check further down.
        sVisible = Field(6).Split(",")

        'DIRTY FIX **************
        'Prepare var to decide whether to show this field on DeskForm (for fields "ASSIGNED TO", "requested by", ...)
        If sFormType = "asset" And sFieldName = "ASSIGNED TO" Then
            bHideEmpty = True
        End If

        If sFormType = "desk" And sFieldName = "ASSIGNED TO" And sMode = "live" Then
            bHideEmpty = True
        End If
        If sFormType = "booking" And sFieldName = "BOOKING FOR" Then
            bHideEmpty = True
        End If
        If sFormType = "booking" And sFieldName = "DESK" Then
            bHideEmpty = True
        End If
        If sFormType = "booking" And sFieldName = "DATE" Then
            bHideEmpty = True
        End If
        If sFormType = "move" And sFieldName = "EMPLOYEE" Then
            bHideEmpty = True
        End If
        If sFormType = "move" And sFieldName = "DESK" Then
            bHideEmpty = True
        End If
        If sFormType = "move" And sMode = "edit" And sFieldName = "REQUESTED BY" Then
            bHideEmpty = True
        End If
        If sFormType = "move" And sMode = "edit" And sFieldName = "OLD DESK" Then
            bHideEmpty = True
        End If
        If sFormType = "request" And sFieldName = "REQUEST FOR" Then
            bHideEmpty = True
        End If
        If sFormType = "request" And sFieldName = "REQUESTED BY" Then
            bHideEmpty = True
        End If

        'get value of field ****************
        If bHideEmpty = False Then
            ' A field the reader does not contain is hidden, since bDefaultShow keeps its default
            ' of False.
            If _Asset.FieldExists_byReader(myReader, sFieldName) = True Then
                'Pass field value *********************************
                If sMode <> "new" Then
                    ' In "new" mode there is no row to read, so sValue stays "". Concatenating
                    ' with "" turns a null column into "".
                    sValue = "" & myReader(sFieldName)
                End If
            Else

                bShowField = bDefaultShow
            End If
        End If

        ' System fields, latitude and longitude are hidden in every mode, though later overrides
        ' can still show CUSTOM HTML or PICTURE.
        If _Asset.IsHiddenSystemField(sFieldName, sFormType) = True Then
            bShowField = False
        End If

        If sFieldName = "LATITUDE" Or sFieldName = "LONGITUDE" Then
            bShowField = False
        End If

        If sMode = "live" Then

            If sFormType = "employee" Then
                ' CITY, STATE, ZIP and COUNTRY are hidden on their own. ADDRESS is hidden only
                ' when all five parts are empty, because GetEmpAddress_Live then returns "".
                Dim sEncodedAddress As String = GetEmpAddress_Live(myReader)
                If sFieldName = "PASSWORD" Then
                    bShowField = False
                End If
                If sFieldName = "CITY" Or sFieldName = "STATE" Or sFieldName = "ZIP" Or sFieldName = "COUNTRY" Then
                    bShowField = False
                End If
                If sEncodedAddress = "" And sFieldName = "ADDRESS" Then
                    bShowField = False
                End If
                If sFieldName = "ENABLE MY ICAL" Then
                    bShowField = False

                End If
                'hide empty fields (except address)
                If Trim(sValue) = "" And sFieldName <> "ADDRESS" Then
                    ' Empty employee values are hidden, except ADDRESS. For example, an empty
                    ' street with city "Austin" still shows ADDRESS, because the composed address
                    ' is not empty.
                    bShowField = False
                End If
            End If

            'checkboxes
            If LCase(sFieldType) = "check" And LCase(sValue) = "false" Then
                ' A checkbox whose value is "false", in any case, is hidden in live view.
                bShowField = False
            End If

            'HIDE FIELD KHI selected category nam trong list category hidden
            If Array.IndexOf(sVisible, LCase(sSelectedCategory)) > -1 Then
                ' The field is hidden when the lower-cased selected category is one of the
                ' Field(6) entries, compared exactly.
                bShowField = False
            End If

            'HIDE FIELD KHI LA FIELDNUMBER = 0
            If LCase(sFieldType) = "number" And sValue = "0" Then
                ' Only the exact text "0" hides a number field, so a value such as "0.0" still
                ' shows.
                bShowField = False
            End If

            'Hide field nam trong custom html (do se hien o trong html theo vi tri ma ng dung dat)
            If InStr(sCustomHTML_Template, "[*" & sFieldName & "]", vbTextCompare) > 0 Then
                ' A field the custom template places with "[*NAME]", matched ignoring case, is
                ' left out of the generic list because the template renders it itself.
                bShowField = False
            End If

            If UCase(sFieldName) = "CUSTOMCLICKURL" Then
                bShowField = False
            End If

            If UCase(sFieldName) = "CUSTOM HTML" Then
                ' CUSTOM HTML is forced visible here. This overrides every earlier live-mode rule,
                ' including the empty-value and template checks.
                bShowField = True
            End If

        Else ' edit or new mode ********************
            ' Outside live mode only these form-specific hides apply, on top of the system-field
            ' rule.
            If sMode = "new" And sFormType = "move" Then 'an 2 field khong can thiet khi moi tao moi: STATUS and requestdate
                If sFieldName = "STATUS" Then
                    bShowField = False
                End If
                If sFieldName = "REQUESTDATE" Then
                    bShowField = False
                End If
            ElseIf sFormType = "booking" Then 'hide bookingtype
                ' Booking forms hide BOOKINGTYPE and RECURRENCE in both edit and new mode.
                If sFieldName = "BOOKINGTYPE" Then
                    bShowField = False
                End If
                If sFieldName = "RECURRENCE" Then
                    bShowField = False
                End If
            End If
        End If

        If UCase(sFieldName) = "PICTURE" Then
            ' PICTURE is shown in every mode, even when an earlier rule such as the
            ' hidden-system-field check cleared it.
            bShowField = True
        End If
        ShowField = bShowField
    End Function

    ''' <summary>
    ''' Fills the tab template for one record and ends the response with it. Only the four form
    ''' types below set a template path. Any other type leaves sFileName empty, and the sub exits
    ''' without writing.
    ''' </summary>
    Sub GetDetailTabHTML()
        Dim Result = ""
        Dim cn As Object
        Dim cmd As Object
        Dim MyReader As Object
        Dim sRoot As String
        Dim sProjectName As String
        Dim sFormType As String
        Dim sRecId As String
        Dim sSQL As String = ""
        Dim sFileName As String = ""
        Dim sHTML As String = ""
        Dim x As Integer
        Dim sDefaultImagePath As String = ""

        sRoot = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sRecId = Request.Form("recid")
        sFormType = Request.Form("formtype")

        'get sql
        If sFormType = "asset" Then
            sSQL = "SELECT * FROM _Assets WHERE asset_id = @id"
            sFileName = sRoot & "_engine\system_AssetTab.htm"
            sDefaultImagePath = "../_engine/images/qs_asset.png"
            ' A per-record image in the project's images folder replaces the default icon. For
            ' example, recid 12 looks for images\asset12.png.
            If File.Exists(sRoot & sProjectName & "\images\asset" & sRecId & ".png") Then
                sDefaultImagePath = "images/asset" & sRecId & ".png"
            End If

        ElseIf sFormType = "employee" Then
            sSQL = "SELECT * FROM _Employees WHERE id = @id"
            sFileName = sRoot & "_engine\system_EmployeeTab.htm"
            sDefaultImagePath = "../_engine/images/qs_employee.png"
            If File.Exists(sRoot & sProjectName & "\images\" & sRecId & ".jpg") Then
                sDefaultImagePath = "images/" & sRecId & ".jpg"
            End If
        ElseIf sFormType = "desk" Then
            sSQL = "SELECT * FROM _Desks WHERE desk_id = @id"
            sFileName = sRoot & "_engine\system_DeskTab.htm"
            sDefaultImagePath = "../_engine/images/qs_desk.png"
            If File.Exists(sRoot & sProjectName & "\images\desk" & sRecId & ".png") Then
                sDefaultImagePath = "images/desk" & sRecId & ".png"
            End If
        ElseIf sFormType = "booking" Then
            sSQL = "SELECT _Bookings.*, _Desks.deskname, _Employees.firstname, _Employees.lastname " & _
                "FROM   _Bookings LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id LEFT OUTER JOIN " & _
                " _Employees ON _Bookings.employee_id = _Employees.Id " & _
                "WHERE [_Bookings].booking_id = @id"
            sFileName = sRoot & "_engine\system_BookingTab.htm"
            sDefaultImagePath = "../_engine/images/qs_booking.png"
        End If
        ' Missing posted values or an unknown form type end here with no response written.
        If sFileName = "" Or sProjectName = "" Or sFormType = "" Or sRecId = "" Then
            Exit Sub
        End If

        ' When the template file is missing, Result stays "". The query still runs, but there is
        ' nothing to replace, so the output is empty.
        If File.Exists(sFileName) = True Then
            Dim sr As StreamReader = New StreamReader(sFileName)
            sHTML = sr.ReadToEnd()
            sr.Close()
        End If
        Result = sHTML

        If sSQL <> "" Then
            'Open connection.
            _Misc.opendb(cn, sRoot, sProjectName)
            Try
            'SQL Command.
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@id", sRecId)
            'myReader
            MyReader = cmd.ExecuteReader

            If MyReader.Read = True Then
                ' [imagepath] is filled only when the row exists. With no row, the template is
                ' returned with all its placeholders unchanged.
                Result = Replace(Result, "[imagepath]", Server.HtmlEncode(sDefaultImagePath), , , vbTextCompare)
                For x = 0 To MyReader.FieldCount - 1

                    ' Presence is tested against the untouched template sHTML, while replacement
                    ' works on Result. Placeholders match ignoring case, so column "DeskName"
                    ' fills "[deskname]".
                    If InStr(sHTML, "[" & MyReader.GetName(x) & "]", vbTextCompare) > 0 Then
                        ' A null column leaves its placeholder text in the output.
                        If Not IsDBNull(MyReader.Item(x)) Then
                            If UCase(MyReader.GetName(x)) = "CUSTOM HTML" Then
                                ' The CUSTOM HTML column is inserted as markup, while every other
                                ' column is HTML-encoded first.
                                Result = Replace(Result, "[" & MyReader.GetName(x) & "]", MyReader.Item(x), , , vbTextCompare)
                            Else
                                Result = Replace(Result, "[" & MyReader.GetName(x) & "]", Server.HtmlEncode(CStr(MyReader.Item(x))), , , vbTextCompare)
                            End If
                        End If
                    End If

                Next
            End If

            'dispose.
            Finally
                ' The Finally block releases the reader, command and connection even if the query
                ' throws. Each is checked for Nothing because a failure can happen before it is
                ' set.
                If MyReader IsNot Nothing Then MyReader.Close()
                If cmd IsNot Nothing Then cmd.Dispose()
                If cn IsNot Nothing Then cn.Close()
            End Try
        End If




        Response.Clear()
        Response.Write(Result)
        Response.End()
    End Sub


    ''' <summary>
    ''' Deletes the posted comma-separated employee ids one at a time over a single shared
    ''' connection. An empty body is written to signal success.
    ''' </summary>
    Sub DeleteEmployees()
        Dim sRoot As String
        Dim sprojname As String
        Dim sIDs As String
        Dim aIDs() As String
        Dim conn
        Dim i As Integer
        sRoot = _Misc.GetRoot_FromEngine(Request)
        sprojname = Request.Form("projectname")
        sIDs = Request.Form("ids")

        ' A non-empty lock message for the project stops the deletion, and no response body is
        ' written.
        If _Misc.GetLockMsg(sRoot, sprojname) <> "" Then
            Exit Sub
        End If

        If Trim(sIDs) = "" Then Exit Sub

        'split ids to array
        aIDs = Split(sIDs, ",")

        'delete rq
        _Misc.opendb(conn, sRoot, sprojname)

        For i = 0 To UBound(aIDs) - 1
            If Trim(aIDs(i)) <> "" Then
                ' Blank entries, such as the empty item in "3,,5", are skipped. Each delete reuses
                ' the open connection.
                _Employee.DeleteEmp(sRoot, sprojname, aIDs(i), conn, Me.Page, True)
            End If
        Next

        conn.Close()

        Response.Clear()
        Response.Write("") '--> to know succeeded
        Response.End()

    End Sub


    ''' <summary>
    ''' Writes a JSON array of five objects, each holding one value: floor id, floor URL, latitude,
    ''' longitude and error text, always in that order.
    ''' </summary>
    Sub GetEmpValues()
        Dim sRoot As String
        Dim sProjName As String
        Dim sSQL As String
        Dim sId As String

        Dim conn As Object
        Dim cmd As Object
        Dim Reader As Object
        Dim J As New Web.Script.Serialization.JavaScriptSerializer
        Dim Values(4) As Object

        Dim sFloorID As String = ""
        Dim sFloorURL As String = ""
        Dim sLatitude As String = ""
        Dim sLongitude As String = ""
        Dim sError As String = ""

        sRoot = _Misc.GetRoot_FromEngine(Request)
        sProjName = Request.Form("projectname")
        sId = Request.Form("id")

        'get employee data.
        _Misc.opendb(conn, sRoot, sProjName)
        ' The LEFT join keeps an employee who has no floor. FloorURL is then null and becomes "".
        sSQL = "Select _Employees.*, _Floors.FloorURL From _Employees LEFT OUTER Join _Floors On _Employees.Floor_Id = _Floors.floor_id WHERE [id] = @id"

        cmd = conn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@id", sId)

        Reader = cmd.ExecuteReader
        If Reader.Read = True Then
            sFloorID = "" & Reader.Item("floor_id") '---floor id
            sFloorURL = "" & Reader.Item("floorurl") '---url
            sLatitude = "" & Reader.Item("latitude")
            sLongitude = "" & Reader.Item("longitude")
        Else
            ' A missing record still produces all five entries, with the first four empty and the
            ' last "Record not found.".
            sError = "Record not found."
        End If
        Reader.Close() : cmd.Dispose() : conn.Close()


        Values(0) = New With {.value = sFloorID}
        Values(1) = New With {.value = sFloorURL}
        Values(2) = New With {.value = sLatitude}
        Values(3) = New With {.value = sLongitude}
        Values(4) = New With {.value = sError}

        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(J.Serialize(Values))
        Response.End()
    End Sub

    '--> get lat n long of 1 asset
    Sub GetAssetValues()
        ' Returns the same five-entry array as GetEmpValues, looked up by asset_id in _Assets.
        Dim sFloorID As String = ""
        Dim sFloorURL As String = ""
        Dim strsql As String
        Dim sRoot As String
        Dim sprojname As String
        Dim conn As Object
        Dim cmd As Object
        Dim Reader As Object
        Dim sassetid As String
        Dim J As New Web.Script.Serialization.JavaScriptSerializer
        Dim Values(4) As Object

        Dim sLatitude As String = ""
        Dim sLongitude As String = ""
        Dim sError As String = ""
        sRoot = _Misc.GetRoot_FromEngine(Request)
        sprojname = Request.Form("projectname")
        sassetid = Request.Form("assetid")

        _Misc.opendb(conn, sRoot, sprojname)
        strsql = "Select _Assets.*, _Floors.FloorURL From _Assets LEFT OUTER Join _Floors On _Assets.Floor_Id = _Floors.floor_id WHERE [asset_id] = @id"
        cmd = conn.CreateCommand
        ' The parameter is added before CommandText is set. The order does not matter, because
        ' parameters are bound only when the command executes.
        cmd.Parameters.AddWithValue("@id", sassetid)
        cmd.CommandText = strsql
        Reader = cmd.ExecuteReader
        If Reader.Read = True Then
            sFloorID = "" & Reader.Item("floor_id") '---floor id
            sFloorURL = "" & Reader.Item("floorurl") '---url
            sLatitude = "" & Reader.Item("latitude")
            sLongitude = "" & Reader.Item("longitude")
        Else
            sError = "Record not found."
        End If
        Reader.Close() : cmd.Dispose() : conn.Close()


        Values(0) = New With {.value = sFloorID}
        Values(1) = New With {.value = sFloorURL}
        Values(2) = New With {.value = sLatitude}
        Values(3) = New With {.value = sLongitude}
        Values(4) = New With {.value = sError}

        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(J.Serialize(Values))
        Response.End()

    End Sub

End Class
