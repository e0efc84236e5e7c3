Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports Newtonsoft.Json       'JsonConvert, Formatting
Imports Newtonsoft.Json.Linq  'JObject, JToken
Imports System.Net.Mime.MediaTypeNames


Partial Public Class DetailForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns the move field names a posted form may carry. The set always holds employee_id and
    ''' desk_id. It also gets every non-empty field name defined for formtype 'move', unless that
    ''' name is in the blocked set. Names read from the table are lowercased, and the set compares
    ''' case-sensitively, so lookups against it should use lowercase names.
    ''' </summary>
    Function GetMoveFieldNames(cn As Object) As HashSet(Of String)
        'default fieldnames
        Dim allowedFieldNames As New HashSet(Of String)({"employee_id", "desk_id"})
        'reversed names
        Dim disallowedFieldNames As New HashSet(Of String)({"employee", "desk", "old desk",
                                                            "status", "requestdate", "requested by", "approved by",
                                                            "move_id", "olddesk_id", "requestedby_id", "approvedby_id"})

        'additional field name
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "SELECT [fieldname] FROM [_FieldProperties] WHERE [formtype] = 'move'"
        Dim rd As Object = cmd.ExecuteReader

        Do While rd.Read = True
            ' Concatenating with "" turns a null fieldname into an empty string, which the check
            ' below skips. A repeated name is ignored because HashSet.Add does nothing for an
            ' existing entry.
            Dim fieldname As String = LCase("" & rd.Item("fieldname"))
            If fieldname <> "" AndAlso disallowedFieldNames.Contains(fieldname) = False Then
                allowedFieldNames.Add(fieldname)
            End If
        Loop

        rd.Close()
        cmd.Dispose()
        Return allowedFieldNames
    End Function
    ''' <summary>
    ''' Case-insensitive linear search that returns the first matching index. For example, names
    ''' ["Desk_ID","status"] with sName "desk_id" give 0, and an absent name gives -1.
    ''' </summary>
    Function FindPostedField(jNames As JArray, sName As String) As Integer
        For i As Integer = 0 To jNames.Count - 1
            If LCase("" & jNames(i).ToString) = LCase(sName) Then
                Return i
            End If
        Next
        Return -1 'field not found
    End Function
    ''' <summary>
    ''' The fieldname, fieldvalue and fieldtype arrays are parallel by index, so entry k is removed
    ''' from all three to keep them aligned. k must exist in the name array. The value and type
    ''' arrays are range-checked because they may be shorter.
    ''' </summary>
    Sub RemovePostedField(JsonObj As Object, k As Integer)
        'This will delete the field name 
        Dim jNames As JArray = JsonObj("fieldname")
        Dim jValues As JArray = JsonObj("fieldvalue")
        Dim jTypes As JArray = JsonObj("fieldtype")
        jNames.RemoveAt(k)
        If k < jValues.Count Then jValues.RemoveAt(k)
        If k < jTypes.Count Then jTypes.RemoveAt(k)
    End Sub
    ''' <summary>
    ''' True only when the given employee is either the move's employee or the one who requested it.
    ''' A blank id returns False before any query, so it can never match an empty employee_id or
    ''' requestedby_id column. An unknown move id also gives False.
    ''' </summary>
    Function IsOwnMove(cn As Object, sMoveID As String, sEmpID As String) As Boolean
        If Trim(sEmpID) = "" Then
            IsOwnMove = False
            Exit Function
        End If
        'check employee has rights and allow for change
        Dim gotrights As Boolean = False
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "SELECT employee_id, requestedby_id FROM [_Moves] WHERE move_id = @mid"
        cmd.Parameters.AddWithValue("@mid", sMoveID)
        Dim c_rd As Object = cmd.ExecuteReader
        If c_rd.Read = True Then
            gotrights = ("" & c_rd.Item("employee_id") = sEmpID OrElse "" & c_rd.Item("requestedby_id") = sEmpID)
        End If
        c_rd.Close()
        cmd.Dispose()
        IsOwnMove = gotrights
    End Function
    ''' <summary>
    ''' A non-empty lock message, or an empty ids value, ends the request without writing any
    ''' response body.
    ''' </summary>
    Sub DeleteRequests()

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sRequestIDs As String = Request.Form("ids")

        Dim sMsg As String = _Misc.GetLockMsg(sRoot, sProjectName)
        If sMsg <> "" Then Exit Sub

        If Trim(sRequestIDs) = "" Then Exit Sub

        Dim aList() As String = Split(sRequestIDs, ",")

        Dim objCon As Object
        _Misc.opendb(objCon, sRoot, sProjectName)

        Try
        ' The loop stops one short of the last split element, so the ids are expected to end with
        ' a comma. For example, "5,7," splits into 5, 7 and an empty element, and only 5 and 7 are
        ' processed.
        For i As Integer = 0 To UBound(aList) - 1
            If Trim(aList(i)) <> "" Then
                ' The action is logged before the recycle-bin copy and the delete, so the label
                ' lookup still finds the request row.
                _Misc.RecordAction(sProjectName, objCon, "Delete Service Request", "Deleted Service Request: '" & _Asset.GetLabelFromRequestID(aList(i), objCon) & "'", Me.Page.Request, Me.Page.Session)

                ' A failure to copy the row to the recycle bin is ignored, and the row is deleted
                ' anyway.
                Try
                    _RecycleBin.MoveToRecycleBin(sRoot, sProjectName, "request", aList(i), objCon, Request, Session)
                Catch
                    'do nothing
                End Try

                Dim sSQL As String = "Delete from [_ServiceRequests] where request_id = @rid"
                Dim cmd As Object = objCon.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@rid", aList(i))
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End If
        Next

        Finally
            ' The connection is closed even when a delete throws. In that case the exception
            ' propagates and no response is written.
            objCon.Close()
        End Try

        Response.Clear()
        Response.Write("")
        Response.End()

    End Sub
    ''' <summary>
    ''' Returns "firstname lastname" for the employee, or "" for a blank id or no matching row.
    ''' COALESCE keeps one null name from nulling the whole expression. Trim removes the leftover
    ''' space, so "Ann" with no last name gives "Ann".
    ''' </summary>
    Function GetMoveEmployeeName(sProjectName As String, cn As Object, sEmpID As String) As String
        GetMoveEmployeeName = ""

        If Trim(sEmpID) = "" Then
            Exit Function
        End If

        Dim ConcatOp = _Misc.StrConcatOp(cn)
        Dim sSQL As String = "SELECT COALESCE([firstname],'') " & ConcatOp & " ' ' " & ConcatOp & " COALESCE([lastname],'') as employee from [_Employees] where [id] = @empid"

        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@empid", sEmpID)
        Dim thisrd As Object = cmd.ExecuteReader
        If thisrd.Read = True Then
            GetMoveEmployeeName = Trim("" & thisrd.Item("employee"))
        End If
        thisrd.Close()
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Writes links for the service requests whose key is formtype_recid and whose status matches
    ''' exactly. Each link opens that request's detail form in live mode. With no matches, the reply
    ''' is just "&lt;br/&gt;", because concatenating onto the unset sReply treats it as empty.
    ''' </summary>
    Sub GetDetailRequestList()
        Dim sReply As String
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sFormType As String = Request.Form("formtype")
        Dim iRecID As String = Request.Form("recid")
        Dim sStatus As String = Request.Form("status")
        Dim objCon As Object
        _Misc.opendb(objCon, sRoot, sProjectName)
        Dim cmd As Object = Nothing
        Dim myrd As Object = Nothing
        Try

        Dim sSQL As String = "SELECT * from [_ServiceRequests] WHERE requestrec = @requestrec and status = @status"

        cmd = objCon.CreateCommand
        cmd.Parameters.AddWithValue("@status", sStatus)
        cmd.Parameters.AddWithValue("@requestrec", sFormType & "_" & iRecID)
        cmd.CommandText = sSQL

        myrd = cmd.ExecuteReader
        Do While myrd.Read = True
            ' The id is JavaScript-encoded here and the whole handler is HTML-encoded when
            ' written. This way the value survives both the attribute layer and the script string.
            Dim sJS As String = "ShowDetailForm('" & System.Web.HttpUtility.JavaScriptStringEncode("" & myrd.Item("request_id")) & "','live','request',false,'','')"
            Dim sLabel As String = "" & myrd.Item("description")
            ' An empty description still gets visible text, so the link stays clickable.
            If sLabel = "" Then
                sLabel = "(No description)"
            End If
            sReply = sReply & "<a href=""javascript:void(0)"" onclick=""" & Server.HtmlEncode(sJS) & """ >" & Server.HtmlEncode(sLabel) & "</a><br/>"
        Loop
        Finally
            If myrd IsNot Nothing Then myrd.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            objCon.Close()
        End Try
        sReply = sReply & "<br/>"

        Response.Clear()
        Response.Write(sReply)
        Response.End()


    End Sub
    ' =======================
    ' GetBookingSummary
    ' =======================
    ' Purpose: Returns a JSON with booking information:
    '          employee_id, employee_name, title, deskname, timerange, recurrence, recurring
    ' Response Format: JSON {}
    ' =======================
    Sub GetBookingSummary()
        'get OriginId from request
        Dim sRoot As String = _Misc.GetRoot_FromProject(Request)
        Dim sProjectName As String = Request.Form("projectname")
        ' A missing bookingid becomes "", which matches no booking and so yields "{}".
        Dim sBookingID As String = If(Request.Form("bookingid"), "")

        'prepare output
        Dim result As String = "{}"

        'do it
        Dim objCon As Object = Nothing
        ' Any exception replaces the result with "{}", the same reply as for a booking that is not
        ' found.
        Try
            'open database
            _Misc.opendb(objCon, sRoot, sProjectName)

            Dim cmd As Object = objCon.CreateCommand()
            cmd.CommandText = "SELECT _Bookings.Title, _Bookings.StartTime, _Bookings.EndTime, " +
                              "_Bookings.recurrence_type, _Bookings.BookingType, _Bookings.employee_id, " +
                              "_Bookings.employee_name, " +
                              "_Employees.firstname, _Employees.lastname, _Desks.deskname " +
                              "FROM _Bookings " +
                              "LEFT OUTER JOIN _Employees ON _Bookings.employee_id = _Employees.Id " +
                              "LEFT OUTER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id " +
                              "WHERE _Bookings.booking_id = @id"
            cmd.Parameters.AddWithValue("@id", sBookingID)
            Dim r As Object = cmd.ExecuteReader()

            If r.Read() Then
                'basic elements first
                'employee name
                Dim sEmployeeName As String = ("" & r.Item("firstname") & " " & ("" & r.Item("lastname"))).Trim()
                ' Both joins are LEFT OUTER. With no matching employee row, firstname and lastname
                ' are null and the name trims to "", so the name stored on the booking is used
                ' instead.
                If sEmployeeName = "" Then
                    'save employee name: firstname and lastname seems to be empty,
                    'but employee_name, apparently only for "stored" employees, is available
                    sEmployeeName = "" & r.Item("employee_name")
                End If
                'time range
                Dim sTimeRange As String = ""
                Try
                    Dim startTime As DateTime, endTime As DateTime
                    ' Both times must parse, or the range stays empty. "h:mm tt" gives, for
                    ' example, "9:05 AM – 5:30 PM". The AM/PM designator follows the current
                    ' culture.
                    If DateTime.TryParse("" & r.Item("StartTime"), startTime) AndAlso DateTime.TryParse("" & r.Item("EndTime"), endTime) Then
                        sTimeRange = startTime.ToString("h:mm tt") & " – " & endTime.ToString("h:mm tt")
                    End If
                Catch
                End Try

                'recurrence type
                Dim sRecurrence As String = "" & r.Item("recurrence_type")
                ' Only the first letter is raised, so "biweekly" becomes "Biweekly". An empty type
                ' stays empty.
                If sRecurrence <> "" Then
                    sRecurrence = UCase(Left(sRecurrence, 1)) & Mid(sRecurrence, 2)
                End If

                'build flat dictionary
                Dim dict As Dictionary(Of String, String) = New Dictionary(Of String, String)
                ' ----- employee_id ----- 
                dict("employee_id") = "" & r.Item("employee_id")
                ' ----- employee_name -----
                dict("employee_name") = sEmployeeName
                ' ----- title ----- 
                dict("title") = "" & r.Item("Title")
                ' ----- deskname ----- 
                dict("deskname") = "" & r.Item("deskname")
                ' ----- timerange ----- 
                dict("timerange") = sTimeRange
                ' ----- recurrence ----- 
                dict("recurrence") = sRecurrence
                ' ----- recurring (true|false) -----
                dict("recurring") = If(LCase("" & r.Item("BookingType")) = "recurrence", "true", "false")

                'build json text
                result = JsonConvert.SerializeObject(dict)
            End If

            'cleanup cmd and reader
            r.Close()
            cmd.Dispose()
            'close database     
            objCon.Close()

        Catch ex As Exception
            'cleanup: close database
            If objCon IsNot Nothing Then
                ' A failure while closing is ignored, so the error path still returns "{}".
                Try
                    objCon.Close()
                Catch
                End Try
            End If
            'set return value to error value
            result = "{}"
        End Try

        ' A body is always written: the JSON summary, or "{}" when there is no row or an error
        ' occurs.
        Response.Clear()
        Response.Write(result)
        Response.End()
    End Sub


End Class
