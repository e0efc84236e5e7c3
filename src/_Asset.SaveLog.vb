' Removes bookings whose employee no longer exists, and turns a saved detail form into an
' audit-log entry with optional notifications. DeleteOrphanedBookings runs two DELETE statements
' on the connection it is given, picking the SQL dialect by whether that connection is a SQLite
' connection. RecordSaveDetailAction reads the parallel fieldname/fieldtype/fieldvalue arrays of
' the JSON payload and builds a readable record label for the form type. It then calls
' RecordAction with an Add or Edit action chosen by sMode. New bookings and new requests also
' create notifications. Both methods expect cn to be an open connection, since ExecuteNonQuery and
' the lookup helpers run against it.
Imports System.Web
Imports System.Data.OleDb

Partial Module _Asset

    ''' <summary>
    ''' Orphaned bookings are removed in two passes: bookings starting now or later, then
    ''' recurrence-type bookings of any date, so orphaned one-off bookings that are already in the
    ''' past stay in the table.
    ''' </summary>
    Public Sub DeleteOrphanedBookings(ByVal cn As Object)
        Dim sSQL As String

        ' SQLite gets datetime('now'), which yields UTC text, so StartTime is compared as text
        ' there; every other connection type gets T-SQL with GETDATE and explicit casts.
        If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
            sSQL = "DELETE FROM [_Bookings] " &
                       "WHERE [employee_id] NOT IN (" &
                       "SELECT [id] FROM [_Employees]) AND StartTime >= datetime('now')"
        Else
            sSQL = "DELETE FROM [_Bookings] " &
                       "WHERE [employee_id] NOT IN (" &
                       "SELECT [id] FROM [_Employees]) AND CAST([StartTime] AS datetime) >= CAST(GETDATE() AS datetime)"
        End If


        ' cn is typed as Object, so CreateCommand and ExecuteNonQuery are late-bound and work on
        ' any connection object that exposes them.
        Dim cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()
        cmd = Nothing

        ' This second delete has no date condition.
        sSQL = "DELETE FROM [_Bookings] " &
                       "WHERE [employee_id] NOT IN (" &
                       "SELECT [id] FROM [_Employees]) AND [bookingtype] = 'recurrence'"

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()
        cmd = Nothing

    End Sub

    ''' <summary>
    ''' sMode "new" logs an Add action and any other value logs an Edit. sNotifRecID is passed
    ''' unchanged to CreateNotification as the record the notification refers to.
    ''' </summary>
    Public Sub RecordSaveDetailAction(ByVal jsonObj As Object, ByVal cn As Object, ByVal sMode As String, ByVal sProjectName As String, ByVal sFormType As String, ByVal page As UI.Page, Optional ByVal sNotifRecID As String = "")

        Dim sFieldName As String
        Dim sRecName As String = ""
        Dim sRecBookTitle As String = ""
        Dim sRecBookEmpName As String = ""
        Dim dRecBookStartTime As DateTime
        Dim sRecBookDeskName As String = ""
        Dim sRecBookingType As String = ""
        Dim sRecBookingRecurId As String = ""
        Dim sFirstName As String
        Dim sLastName As String

        ' The fieldname, fieldtype and fieldvalue arrays are read with the same index i, so they
        ' must be the same length and aligned entry for entry.
        For i As Object = 0 To jsonObj("fieldname").count - 1
            sFieldName = jsonObj("fieldname")(i).value
            Dim sFieldType As String = jsonObj("fieldtype")(i).value
            If LCase(sFormType) = "employee" And LCase(sFieldName) = "firstname" Then
                sFirstName = jsonObj("fieldvalue")(i).value
            End If
            If LCase(sFormType) = "employee" And LCase(sFieldName) = "lastname" Then
                sLastName = jsonObj("fieldvalue")(i).value
            End If
            If LCase(sFormType) = "desk" And LCase(sFieldName) = "deskname" Then
                sRecName = jsonObj("fieldvalue")(i).value
            End If
            If LCase(sFormType) = "asset" And LCase(sFieldName) = "name" Then
                sRecName = jsonObj("fieldvalue")(i).value
            End If
            ' A move is labelled with the name of the employee being moved, looked up from the
            ' submitted id.
            If LCase(sFormType) = "move" And LCase(sFieldName) = "employee_id" Then
                sRecName = GetEmpNameFromID(jsonObj("fieldvalue")(i).value, cn)
            End If
            If LCase(sFormType) = "booking" Then
                If LCase(sFieldName) = "title" Then
                    sRecName = jsonObj("fieldvalue")(i).value
                End If
                If LCase(sFieldName) = "employee_id" Then
                    sRecBookEmpName = GetEmpNameFromID(jsonObj("fieldvalue")(i).value, cn)
                End If
                If LCase(sFieldName) = "desk_id" Then
                    sRecBookDeskName = GetDeskNameFromID(cn, jsonObj("fieldvalue")(i).value)
                End If
                ' If the value is not a date, dRecBookStartTime keeps the default DateTime value,
                ' and that default is what the label formats later.
                If LCase(sFieldName) = "starttime" And IsDate(jsonObj("fieldvalue")(i).value) Then
                    dRecBookStartTime = CDate(jsonObj("fieldvalue")(i).value)
                End If
                If LCase(sFieldName) = "bookingtype" Then
                    sRecBookingType = jsonObj("fieldvalue")(i).value
                End If
                If LCase(sFieldName) = "recurrence" Then
                    sRecBookingRecurId = jsonObj("fieldvalue")(i).value
                End If
            End If
            ' requestrec is expected as "<type>_<id>". For example, "desk_12" has IndexOf("_") =
            ' 4, so Mid(…, 1, 4) gives "desk" and the 1-based Mid(…, 6) gives "12", producing
            ' "desk - " plus the desk's name. A type other than employee, desk or asset leaves the
            ' label empty.
            If LCase(sFormType) = "request" And LCase(sFieldName) = "requestrec" Then
                sRecName = ""
                Dim sRecId As String = jsonObj("fieldvalue")(i).value
                If sRecId <> "" Then
                    Dim sRecIdItem As String = Mid(sRecId, sRecId.IndexOf("_") + 2)
                    Dim sRecType As String = LCase(Mid(sRecId, 1, sRecId.IndexOf("_")))
                    If LCase(sRecType) = "employee" Then
                        sRecName = sRecType & " - " & GetEmpNameFromID(sRecIdItem, cn)
                    ElseIf LCase(sRecType) = "desk" Then
                        sRecName = sRecType & " - " & GetDeskNameFromID(cn, sRecIdItem)
                    ElseIf LCase(sRecType) = "asset" Then
                        sRecName = sRecType & " - " & GetAssetNameFromID(sRecIdItem, cn)
                    End If

                End If
            End If
        Next

        ' A booking label is title, employee and desk, followed by the recurrence id for recurring
        ' bookings, or otherwise by the start date in the project's date pattern and the
        ' lowercased start time.
        If LCase(sFormType) = "booking" Then
            If sRecBookingType = "recurrence" Then
                sRecName = sRecName & " " & sRecBookEmpName & ", " & sRecBookDeskName & ", " & sRecBookingRecurId
            Else
                ' The date and time formats come from project settings, which is why the page's
                ' Session and Request are needed here.
                Dim sDatePattern As String = GetProjectDatePattern(sProjectName, page.Session, page.Request)
                sRecName = sRecName & " " & sRecBookEmpName & ", " & sRecBookDeskName & ", " & dRecBookStartTime.ToString(sDatePattern) & " " & LCase(dRecBookStartTime.ToString(GetProjectTimeFmt(sProjectName, page.Session)))
            End If
        End If

        ' Only the exact string "new" counts as a create.
        If sMode = "new" Then
            If sFormType = "employee" Then
                ' Employee entries use the first and last name fields. A missing field is Nothing,
                ' which & concatenates as an empty string.
                RecordAction(sProjectName, cn, "Add Employee", "Added Employee: '" & sFirstName & " " & sLastName & "'", page.Request, page.Session)
            ElseIf sFormType = "desk" Then
                RecordAction(sProjectName, cn, "Add Desk", "Added Desk: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "booking" Then
                RecordAction(sProjectName, cn, "Add Booking", "Added Booking: '" & sRecName & "'", page.Request, page.Session)
                ' SendBookingNotification gets the raw JSON. The separate in-app notification
                ' below goes to the booked employee.
                SendBookingNotification(sProjectName, cn, page, jsonObj)
                ' Send notification to employee about new booking
                Dim sEmpId As String = GetJsonFieldValue(jsonObj, "employee_id")
                ' The desk name is looked up again from desk_id in the JSON rather than reused
                ' from the label.
                If sEmpId <> "" Then
                    Dim sDeskName As String = GetDeskNameFromID(cn, GetJsonFieldValue(jsonObj, "desk_id"))
                    CreateNotification(sProjectName, cn, page.Session, sEmpId, "booking_created", "Booking Created", "A booking has been created for you at " & sDeskName, "booking", sNotifRecID)
                End If
            ElseIf sFormType = "request" Then
                RecordAction(sProjectName, cn, "Add Service Request", "Added Service Request: '" & sRecName & "'", page.Request, page.Session)
                ' Send notification to assignee
                Dim sAssignedTo As String = GetJsonFieldValue(jsonObj, "assignedto")
                ' No notification is created when the request has no assignee. The message repeats
                ' the "type - name" label built above.
                If sAssignedTo <> "" Then
                    CreateNotification(sProjectName, cn, page.Session, sAssignedTo, "request_assigned", "Service Request Assigned", "A service request has been assigned to you: " & sRecName, "request", sNotifRecID)
                End If
            ElseIf sFormType = "asset" Then
                RecordAction(sProjectName, cn, "Add Asset", "Added Asset: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "move" Then
                RecordAction(sProjectName, cn, "Request Move", "Requested Move: '" & sRecName & "'", page.Request, page.Session)
            End If
        Else
            ' Edits only write the log entry, and no notifications are sent for any form type.
            If sFormType = "employee" Then
                RecordAction(sProjectName, cn, "Edit Employee", "Edited Employee: '" & sFirstName & " " & sLastName & "'", page.Request, page.Session)
            ElseIf sFormType = "desk" Then
                RecordAction(sProjectName, cn, "Edit Desk", "Edited Desk: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "booking" Then
                RecordAction(sProjectName, cn, "Edit Booking", "Edited Booking: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "request" Then
                RecordAction(sProjectName, cn, "Edit Service Request", "Edited Service Request: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "asset" Then
                RecordAction(sProjectName, cn, "Edit Asset", "Edited Asset: '" & sRecName & "'", page.Request, page.Session)
            ElseIf sFormType = "move" Then
                RecordAction(sProjectName, cn, "Edit Move", "Edited Move: '" & sRecName & "'", page.Request, page.Session)
            End If
        End If

    End Sub


End Module
