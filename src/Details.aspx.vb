Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Public Sub BuildPopupEmpList()
        ' called by popup employee picker, to populate contents of modal popup
        Dim sHTML As String = ""

        Dim sFormType As String = Request.Form("parm1")
        Dim sFieldID As String = Request.Form("parm2")

        sHTML = sHTML & "<div class=""modal-body"">"
        sHTML = sHTML & "<table id=""tblPopupEmpList"" Class=""row-border compact"" cellspacing=""0"" style=""width: 100%;"">"

        sHTML = sHTML & "<thead>"
        sHTML = sHTML & "<tr>"
        sHTML = sHTML & "<th>id</th>"
        sHTML = sHTML & "<th>Employee</th>"
        sHTML = sHTML & "</tr>"
        sHTML = sHTML & "</thead>"

        sHTML = sHTML & "<tbody>"
        sHTML = sHTML & "</tbody>"

        sHTML = sHTML & "</table>"
        sHTML = sHTML & "</div>"

        sHTML = sHTML & "<script>EnablePopupEmpList('" & System.Web.HttpUtility.JavaScriptStringEncode(sFormType) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(sFieldID) & "');</script>"

        Response.Clear()
        Response.Write(sHTML)
        Response.End()
    End Sub


    Public Sub GetPopupEmpList_JSON()
        Dim MyCommand, MyReader, MyConn As Object
        Dim SQLstring, sConcat, sOutput As String
        Dim sFormType As String
        Dim sRecID As String
        Dim isadmin As Boolean
        Dim sID, sEmployee As String
        ' Function returns a result to the page in JSON format for the DataTables jquery plugin
        Dim sbJSON As New System.Text.StringBuilder
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.QueryString("projectname")
        sFormType = Request.QueryString("formtype")

        _Misc.opendb(MyConn, sRoot, sProjectName)

        sConcat = _Misc.StrConcatOp(MyConn)
        SQLstring = "select id, username, firstname " & sConcat & " ' ' " & sConcat & " lastname as employee from [_employees]"

        isadmin = (sFormType = "empsupervisor")
        sRecID = Trim(If(Request.QueryString("recid"), ""))

        ' EXECUTE SQL AND GET RECORDS
        MyCommand = MyConn.CreateCommand
        MyCommand.CommandText = SQLstring
        MyReader = MyCommand.ExecuteReader

        sbJSON.Append("{")
        sbJSON.Append("""data"": [")


        If sFormType = "asset" Then
            ' include a blank row at the top of results for asset lookups
            sbJSON.Append("[""""," & """&nbsp;""" & "],")
        End If

        sOutput = "["
        sOutput = sOutput & """""," ' lookup value
        sOutput = sOutput & """-none-""" ' friendly name
        sOutput = sOutput & "],"
        sbJSON.Append(sOutput)

        Do While MyReader.Read
            sID = MyReader.Item("id")
            sEmployee = "" & MyReader.item("employee")

            If isadmin = True Then
                Dim userid As String = LCase(Trim("" & MyReader.Item("username")))
                If userid = "admin" Then
                    Continue Do
                End If
                If userid = "user" Then
                    Continue Do
                End If
                If userid = "public" Then
                    Continue Do
                End If

                ' do not offer self as an option as supervisor:
                If sRecID <> "" Then
                    If String.Equals(Trim(sID & ""), sRecID, StringComparison.OrdinalIgnoreCase) Then
                        Continue Do
                    End If
                End If
            End If

            sEmployee = Replace(sEmployee, "\", "\\")
            sEmployee = Replace(sEmployee, Chr(34), "\""")

            sOutput = "["
            sOutput = sOutput & """" & sID & ""","
            sOutput = sOutput & """" & sEmployee & """"
            sOutput = sOutput & "],"

            sbJSON.Append(sOutput)
        Loop

        MyReader.Close()
        MyCommand.Dispose()
        MyConn.Close()

        If Right(sbJSON.ToString, 1) = "," Then
            sbJSON.Length -= 1
        End If

        sbJSON.Append("]") ' end results
        sbJSON.Append("}") ' end output

        Response.Clear()
        Response.Write(sbJSON.ToString)
        Response.End()


    End Sub


    Public Sub GetBookingValues()
        Dim sRoot, sSQL, sProjectName, sBookingID, sDeskID, sFloorID, sBookingType, sRecurrence As String

        Dim dtStart As DateTime
        Dim dtEnd As DateTime

        Dim MyReader, MyConn, cmd As Object
        Dim s As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim arrParms = New Object(6) {}
        Dim sWarningMessage As String = ""

        sDeskID = ""
        sFloorID = ""
        sBookingType = ""
        sRecurrence = ""

        sRoot = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        sBookingID = Request.Form("bookingid")

        _Misc.opendb(MyConn, sRoot, sProjectName)

        ' NOTE: we use desk.id instead of floor id or desk id because the user can change the floor, which will impact
        'the eventual floor_id and desk_id which are ultimate stored for this booking. 
        sSQL = "SELECT _Bookings.starttime, _Bookings.endtime, _Bookings.desk_id, _Bookings.BookingType, " & _
            "_Bookings.Recurrence, _Desks.floor_id " & _
            "FROM  _Bookings INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id " & _
            "where _Bookings.booking_id = @bookingid"
        cmd = MyConn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@bookingid", sBookingID)
        Try
            MyReader = cmd.ExecuteReader

            If MyReader.Read = True Then
                ' load selected values into strings
                sDeskID = "" & MyReader.Item("desk_id")
                sFloorID = "" & MyReader.Item("floor_id")
                dtStart = MyReader.Item("starttime")
                dtEnd = MyReader.Item("endtime")
                sBookingType = "" & MyReader.item("bookingtype")
                sRecurrence = "" & MyReader.item("recurrence")

            Else
                sWarningMessage = "Record not found."
            End If

        Finally
            If MyReader IsNot Nothing Then MyReader.Close()
            cmd.Dispose()
            MyConn.Close()
        End Try

        ' complex objects to serialize.
        arrParms(0) = New With {.value = sDeskID}
        arrParms(1) = New With {.value = sFloorID}
        arrParms(2) = New With {.value = dtStart.ToString("s")}
        arrParms(3) = New With {.value = dtEnd.ToString("s")}
        arrParms(4) = New With {.value = sBookingType}
        arrParms(5) = New With {.value = sRecurrence}
        arrParms(6) = New With {.value = sWarningMessage}

        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(s.Serialize(arrParms))
        Response.End()

    End Sub


    Public Function GetSaveField(MyCommand As Object, cn As Object, i As Integer, sFormType As String, _
                               ByRef SQLx As String, ByRef sSQLFields As String, _
                               ByRef sSQLValues As String, jsonObj As Object) As String
        Dim FieldName As String
        Dim FieldType As String
        Dim FieldValue As String
        Dim ParmName As String
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim RecID As String = Request.Form("recid")
        Dim mode As String = Request.Form("mode")

        FieldName = jsonObj("fieldname")(i).value
        FieldType = jsonObj("fieldtype")(i).value
        FieldValue = "" & jsonObj("fieldvalue")(i).value
        ParmName = "parm" & i

        If LCase(Session(sProjectName & "_Settings").allowfieldhtml) <> "true" Then
            '--- strip ALL html tags if applicable
            FieldValue = System.Text.RegularExpressions.Regex.Replace(FieldValue, "<.*?>", "")
        End If

        If sFormType = "booking" Then
            ' recurrence field should not be saved to the Bookings table
            ' unless it is actually scheduled to be a recurrence.
            ' The free-form "recurrence" field is REQUIRED even on the desktop app,
            ' but it is not used technically by the booking system, rather it is for 
            '      information only.  Recurrence_type, on the other hand, is used for calculating.
            If LCase(FieldName) = "recurrence" _
                OrElse LCase(FieldName) = "recurrence_type" _
                OrElse LCase(FieldName) = "recurrence_start" _
                OrElse LCase(FieldName) = "recurrence_end" Then
                ' field is not actually saved as a field in the table unless it's recurring
                Dim postedBookingType As String = GetPostedFieldValue(jsonObj, "bookingtype")
                If Not postedBookingType Is Nothing Then
                    If LCase(postedBookingType) <> "recurrence" Then
                        FieldValue = ""
                    End If
                End If
            End If
        End If


        If sFormType = "employee" And UCase(FieldName) = "PASSWORD" And FieldValue <> "" And FieldValue <> "*****" Then
            '-- new pwd was included.  Change hash.
            FieldValue = _Misc.Crypto.HashPassword(FieldValue)
        ElseIf sFormType = "employee" And UCase(FieldName) = "DESK_ID" Then
            '--- spec. case
            _Employee.GetSaveField_DeskID(sProjectName, jsonObj, RecID, cn, FieldValue, sSQLFields, sSQLValues, SQLx, mode)
        ElseIf sFormType = "move" And UCase(FieldName) = "EMPLOYEE_ID" Then
            '--- spec. case
            GetSaveField_MoveStatus(cn, sProjectName, sSQLFields, sSQLValues, mode)
        ElseIf UCase(FieldName) = "PICTURE" Then
            GetSaveField_Picture(sProjectName, RecID, FieldValue, SQLx, mode, sFormType, cn)
        End If

        If IncludeSaveField(FieldName, FieldValue, sFormType) = True Then
            If mode = "new" Then
                ' get SQL for {sqlx}
                sSQLFields = sSQLFields & "[" & FieldName.Replace("]", "]]") & "]" & ", "
                sSQLValues = sSQLValues & "@" & ParmName & ", "
            Else
                ' get SQL for {sqlx}
                SQLx = SQLx & "[" & FieldName.Replace("]", "]]") & "]" & "=" & "@" & ParmName & ", "
            End If

            If UCase(FieldType) = "DATE" Then
                If FieldValue <> "" Then
                    If IsDate(FieldValue) Then
                        FieldValue = CDate(FieldValue).ToString("yyyy-MM-dd HH:mm:ss")
                    End If
                End If
                MyCommand.Parameters.AddWithValue("@" & ParmName, FieldValue)
            Else
                MyCommand.Parameters.AddWithValue("@" & ParmName, FieldValue)
            End If

        End If

    End Function


    Public Sub GetSaveField_MoveStatus(cn As Object, sProjectName As String, ByRef sSQLFields As String, _
                                       ByRef sSQLValues As String, sMode As String)
        ' When the status of a desk move record is used, default a few values
        Dim sEmpID As String = _Employee.GetEmpIDFromUsername(Session(sProjectName & "_username"), cn)

        If sMode = "new" Then
            ' calling this function just for code consolidation
            ' and uniform behavior.  This function is not accessible via URL.
            sSQLFields = sSQLFields & "[status]" & ", "
            sSQLValues = sSQLValues & "'pending'" & ", "

            sSQLFields = sSQLFields & "[requestedby_id]" & ", "
            sSQLValues = sSQLValues & "'" & sEmpID & "'" & ", "

            sSQLFields = sSQLFields & "[requestdate]" & ", "
            sSQLValues = sSQLValues & "'" & Now().ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'" & ", "
        End If
    End Sub


    Public Sub GetSaveField_Picture(sProjectName As String,
                                    sRecID As String,
                                    sFieldValue As String,
                                    ByRef SQLx As String,
                                    sMode As String,
                                    sFormType As String,
                                    cn As Object)

        Dim sRoot As String
        Dim sPictureFolder As String = ""
        Dim filepath_old As String
        Dim myFile As String
        Dim sExtension As String = ""

        sRoot = _Misc.GetRoot_FromEngine(Request)

        If sFormType = "employee" Then
            sPictureFolder = ""
            sExtension = ".jpg"
        ElseIf sFormType = "asset" Then
            sPictureFolder = "asset"
            sExtension = ".png"
        ElseIf sFormType = "desk" Then
            sPictureFolder = "desk"
            sExtension = ".png"
        End If

        If sFieldValue = "" Then
            ' a blank field value means the picture was
            ' explicitly cleared by the user, and the picture should
            ' be removed.
            filepath_old = sRoot & sProjectName & "\images\" & sPictureFolder & "" & sRecID & sExtension
            If System.IO.File.Exists(filepath_old) AndAlso IsInImagesFolder(sRoot, sProjectName, filepath_old) Then
                System.IO.File.Delete(filepath_old)
            End If
            If sFormType = "employee" Then
                ' Only Employees use this feature.
                SQLx = SQLx & "[sys_adimagebytes]" & " = " & "'" & "0" & "', "
            End If

        Else
            ' the 'new' picture will be uploaded separately
            ' rename file using the {recid} and extension
            ' delete the original picture.
            myFile = sRoot & sProjectName & "\images\" & sPictureFolder & "" & sRecID & "-new-" & sExtension
            If System.IO.File.Exists(myFile) Then
                If sFormType = "employee" Then
                    ' record the size in bytes of the new picture
                    SQLx = SQLx & "[sys_adimagebytes]" & " = " & "'" & FileLen(sRoot & sProjectName & "\images\" & sPictureFolder & "" & sRecID & "-new-" & sExtension) & "', "
                End If
                filepath_old = sRoot & sProjectName & "\images\" & sPictureFolder & "" & sRecID & sExtension
                If System.IO.File.Exists(filepath_old) AndAlso IsInImagesFolder(sRoot, sProjectName, filepath_old) Then
                    System.IO.File.Delete(filepath_old)
                End If
                My.Computer.FileSystem.RenameFile(sRoot & sProjectName & "\images\" & sPictureFolder & "" & sRecID & "-new-" & sExtension, sPictureFolder & "" & sRecID & sExtension)
            End If
        End If

        ' regardless, clear "NoCache" value in session.  This way when 
        ' we display the avatar within this form, we won't get the dependencies of 
        ' another user's change *this* user's form in the meantime...
        _Employee.SetNoCacheValue(sRoot, sProjectName, Me.Page, cn)

    End Sub


    Public Function IncludeSaveField(sFieldName As String, sFieldValue As String, sFormType As String) As Boolean
        ' some fields, even if user-editable, should never be updated via this screen.
        Dim myBool As Boolean = True

        If LCase(sFieldName) = "picture" Then myBool = False
        If LCase(sFieldName) = "latitude" Then myBool = False
        If LCase(sFieldName) = "longitude" Then myBool = False

        If LCase(sFieldName) = "password" Then
            ' password is not mandatory on form to avoid confusion.
            ' sometimes pwd field on form initially shows as **** due
            ' to weird employee control configuration.  Don't
            ' let this update a password to *****
            If sFieldValue = "" Then myBool = False
            If sFieldValue = "*****" Then myBool = False  '-- failsafe
        End If

        If LCase(sFieldName) = "floorname" Then myBool = False

        If LCase(sFieldName) = "deskname" Then
            If sFormType <> "desk" Then
                myBool = False
            End If
        End If

        If LCase(sFieldName) = "security group" Then myBool = False

        ' this field is checked for an over API, the booking form does not have this field and should not
        ' try to save it.
        If LCase(sFieldName) = "recurrence_exceptions" Then myBool = False

        ' this field is checked for an over API, the booking form does not have this field and should not
        ' try to save it.
        If LCase(sFieldName) = "recurrence_parent_id" Then myBool = False

        Return myBool

    End Function

    Public Function GetPostedFieldValue(jsonObj As Object, sName As String) As String
        For i As Integer = 0 To jsonObj("fieldname").count - 1
            If LCase("" & jsonObj("fieldname")(i).value) = LCase(sName) Then
                Return "" & jsonObj("fieldvalue")(i).value
            End If
        Next
        Return Nothing
    End Function


End Class
