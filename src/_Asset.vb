' Removes desks and assets from the database, or only takes them off their floor, and decides
' which form field names count as system or hidden system fields for each form type. A permanent
' delete first passes the record to the recycle bin and logs the action, and only then runs the
' parameterized delete statements. All database work goes through a late-bound connection object,
' which must supply CreateCommand and commands whose Parameters support AddWithValue. The field
' checks lowercase the field name before comparing, but compare the form type exactly as given.
Imports System.Web.UI
Partial Module _Asset
    ''' <summary>
    ''' Either deletes the desk for good or only resets its floor placement, depending on
    ''' bDeleteFromDB. The log message builds the desk name from its ID before any delete runs, so
    ''' the name is found while the desk row still exists.
    ''' </summary>
    Public Sub DeleteDesk(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sDeskID As String, ByVal cn As Object, ByVal page As Page, ByVal bDeleteFromDB As Boolean)
        Dim sSQL As String
        Dim cmd

        If bDeleteFromDB Then
            Call _RecycleBin.MoveToRecycleBin(sRootPath, sProjectName, "desk", sDeskID, cn, page.Request, page.Session)
            Call _Misc.RecordAction(sProjectName, cn, "Delete Desk", "Deleted Desk: '" & GetDeskNameFromID(cn, sDeskID) & "'", page.Request, page.Session)

            sSQL = "Delete from [_Desks] where desk_id = @deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            ' Employees assigned to the deleted desk are unassigned by setting desk_id to an empty
            ' string, so the employee rows themselves remain.
            sSQL = "UPDATE [_employees] SET [desk_id] = '' WHERE [desk_id]=@deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'delete bookings
            sSQL = "Delete from [_Bookings] where desk_id = @deskid"
            ' Bookings on the desk are removed next, and the Return that follows skips the
            ' placement reset below.
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            Return
        End If

        ' A non-permanent removal keeps the desk row, its employee links and its bookings. Setting
        ' floor_id to '-1', top and left to -1, and width and height to 0 takes the desk off every
        ' floor.
        sSQL = "UPDATE [_Desks] SET [floor_id] = '-1', [top] = -1, [left] = -1, [width] = 0, [height] = 0 WHERE [desk_id]=@deskid"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        cmd.ExecuteNonQuery()
        cmd = Nothing
    End Sub
    ''' <summary>
    ''' Compares the name of each reader column with sFieldName, ignoring case. The loop does not
    ''' stop at the first match, so the result is True if any column matches. For example, "Name"
    ''' matches a column "NAME". A reader with zero columns gives False.
    ''' </summary>
    Public Function FieldExists_byReader(ByVal MyReader As Object, ByVal sFieldName As String) As Boolean
        Dim bResult As Boolean
        bResult = False
        For i As Integer = 0 To MyReader.FieldCount - 1
            If UCase(sFieldName) = UCase(MyReader.GetName(i)) Then
                bResult = True
            End If
        Next
        Return bResult
    End Function
    ''' <summary>
    ''' Three names, floorname, picture and custom html, are system fields for any form type. The
    ''' other names count only when sFormType matches one of the lowercase literals exactly. For
    ''' example, ("FirstName", "employee") becomes "firstname" and returns True, while ("FirstName",
    ''' "Employee") returns False.
    ''' </summary>
    Function IsSystemField(ByVal sName As String, ByVal sFormType As String) As Boolean
        'NOTE: this is not used for questions, all questions are user fields.
        Dim bIsSystemField As Boolean
        bIsSystemField = False
        sName = LCase(sName)

        If sName = "floorname" Then
            bIsSystemField = True
        End If

        If sName = "picture" Then
            bIsSystemField = True
        End If

        If sName = "custom html" Then
            bIsSystemField = True
        End If

        If sFormType = "employee" Then
            If sName = "firstname" Then bIsSystemField = True
            If sName = "lastname" Then bIsSystemField = True
            If sName = "username" Then bIsSystemField = True
            If sName = "password" Then bIsSystemField = True
            If sName = "security group" Then bIsSystemField = True
            If sName = "deskname" Then bIsSystemField = True
            If sName = "address" Then bIsSystemField = True
            If sName = "city" Then bIsSystemField = True
            If sName = "state" Then bIsSystemField = True
            If sName = "zip" Then bIsSystemField = True
            If sName = "country" Then bIsSystemField = True
            If sName = "customclickurl" Then bIsSystemField = True
            If sName = "enable my ical" Then bIsSystemField = True
            If sName = "category" Then bIsSystemField = True
            If sName = "latitude" Then bIsSystemField = True
            If sName = "longitude" Then bIsSystemField = True
            If sName = "department" Then bIsSystemField = True
            If sName = "sys_supervisor_id" Then bIsSystemField = True
        End If

        If sFormType = "asset" Then
            If sName = "assigned to" Then bIsSystemField = True
            If sName = "name" Then bIsSystemField = True
            If sName = "category" Then bIsSystemField = True
            If sName = "customclickurl" Then bIsSystemField = True
            If sName = "latitude" Then bIsSystemField = True
            If sName = "longitude" Then bIsSystemField = True
        End If

        If sFormType = "desk" Then
            If sName = "assigned to" Then bIsSystemField = True
            If sName = "category" Then bIsSystemField = True
            If sName = "seats" Then bIsSystemField = True
            If sName = "customclickurl" Then bIsSystemField = True
            If sName = "deskname" Then bIsSystemField = True
            If sName = "longitude" Then bIsSystemField = True
            If sName = "latitude" Then bIsSystemField = True
        End If

        If sFormType = "booking" Then
            If sName = "title" Then bIsSystemField = True
            If sName = "category" Then bIsSystemField = True
            If sName = "description" Then bIsSystemField = True
            If sName = "booking for" Then bIsSystemField = True
            If sName = "desk" Then bIsSystemField = True
            If sName = "date" Then bIsSystemField = True
        End If

        ' In VB, assigning to the function name sets the value that is returned.
        IsSystemField = bIsSystemField
    End Function
    ''' <summary>
    ''' Placement and coordinate columns are hidden for every form type, including unrecognised
    ''' ones. The ElseIf chain then adds the ID columns for at most one form type. For example,
    ''' ("Desk_ID", "desk") returns True, while ("desk_id", "asset") returns False.
    ''' </summary>
    Function IsHiddenSystemField(ByVal sField As String, ByVal sFormType As String) As Boolean
        Dim bIsHiddenField As Boolean
        bIsHiddenField = False
        sField = LCase(sField)

        ' latitude and longitude are hidden here for every form, even though IsSystemField also
        ' lists them for the employee, asset and desk forms.
        If sField = "floor_id" Or sField = "latitude" Or sField = "longitude" Or sField = "top" Or sField = "left" Or sField = "width" Or sField = "height" Then
            bIsHiddenField = True
        End If

        If sFormType = "employee" Then
            If sField = "id" Or sField = "desk_id" Or sField = "picalign" Or sField = "sys_adimagebytes" Or sField = "sys_azureid" Or sField = "sys_presence" Or sField = "securitygroup_id" Then
                bIsHiddenField = True
            End If
        ElseIf sFormType = "asset" Then
            If sField = "asset_id" Or sField = "employee_id" Or sField = "picalign" Then
                bIsHiddenField = True
            End If
        ElseIf sFormType = "desk" Then
            If sField = "desk_id" Or sField = "picalign" Then
                bIsHiddenField = True
            End If
        ElseIf sFormType = "booking" Then
            ' The booking columns hidden here include the ID, time and recurrence columns as well
            ' as the desk and employee name columns.
            If sField = "starttime" Or
                sField = "endtime" Or
                sField = "createdby" Or
                sField = "booking_id" Or
                sField = "employee_id" Or
                sField = "desk_id" Or
                sField = "bookingtype" Or
                sField = "recurrence" Or
                sField = "recurrence_type" Or
                sField = "recurrence_start" Or
                sField = "recurrence_end" Or
                sField = "recurrence_exceptions" Or
                sField = "recurrence_parent_id" Or
                sField = "desk_name" Or
                sField = "employee_name" Then
                bIsHiddenField = True
            End If
        ElseIf sFormType = "move" Then
            If sField = "move_id" Or
                sField = "desk_id" Or
                sField = "olddesk_id" Or
                sField = "employee_id" Or
                sField = "requestedby_id" Or
                sField = "approvedby_id" Then
                bIsHiddenField = True
            End If
        ElseIf sFormType = "request" Then
            If sField = "request_id" Or
                sField = "createdby" Or
                sField = "employee_id" Or
                sField = "requestrec" Or
                sField = "rec_type" Then
                bIsHiddenField = True
            End If
        End If

        IsHiddenSystemField = bIsHiddenField
    End Function
    ''' <summary>
    ''' Works like DeleteDesk for assets, but a permanent delete removes only the asset row and
    ''' touches no other table. It returns sError, which stays empty on every path here.
    ''' </summary>
    Function DeleteAsset(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sAssetID As String, ByVal cn As Object, ByVal page As Page, ByVal bDeleteFromDB As Boolean) As String
        Dim sError As String = ""

        If bDeleteFromDB Then
            Call _RecycleBin.MoveToRecycleBin(sRootPath, sProjectName, "asset", sAssetID, cn, page.Request, page.Session)
            ' The asset name is looked up before the DELETE runs, so the log can record the name
            ' instead of only the ID.
            Call _Misc.RecordAction(sProjectName, cn, "Delete Asset", "Deleted Asset: '" & GetAssetNameFromID(sAssetID, cn) & "'", page.Request, page.Session)

            Dim sSQL = "DELETE FROM [_Assets] WHERE asset_id = @assetid"
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@assetid", sAssetID)
            cmd.ExecuteNonQuery()
            cmd = Nothing
        Else
            ' The same placement reset as for desks: the asset row stays, with floor_id '-1',
            ' position -1 and size 0.
            Dim sSQL = "UPDATE [_Assets] SET [floor_id] = '-1', [top] = -1, [left] = -1, [width] = 0, [height] = 0 WHERE [asset_id] = @assetid"
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@assetid", sAssetID)
            cmd.ExecuteNonQuery()
            cmd = Nothing
        End If
        Return sError
    End Function

    ''' <summary>
    ''' An ID that is empty or only whitespace returns Nothing without a query being run. An ID that
    ''' matches no row returns an empty string.
    ''' </summary>
    Function GetAssetNameFromID(ByVal sAssetID As String, ByVal cn As Object) As String
        Dim sName As String = ""
        If Trim(sAssetID) = "" Then Return Nothing

        Dim sSQL = "select * from [_Assets] where asset_id = @assetid"
        Dim cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@assetid", sAssetID)
        Dim r = cmd.ExecuteReader
        If r.Read = True Then
            ' Only the first matching row is read. Concatenating with "" turns a null name into an
            ' empty string instead of failing.
            sName = "" & r.Item("name")
        End If
        ' The reader is closed before the command is disposed, so the connection is free for the
        ' caller's next command.
        r.Close()
        cmd.Dispose()
        Return sName
    End Function
End Module
