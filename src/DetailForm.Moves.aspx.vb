' Handles the desk-move workflow for the detail page. AssignMoveDesk seats an employee at a desk:
' it copies the desk's floor, position, size and picture alignment onto the employee row, first
' clearing any employee already at that desk, and logs each change through _Misc.RecordAction.
' GetEmpOldDesk_ID reads an employee's current desk id. DenyMove takes a move id from the posted
' form, checks permission and status, marks the move denied with the approver's id, notifies the
' employee and sends any error text as the whole response. Every query uses named parameters on a
' connection passed in or opened by _Misc.opendb.
Imports ObbeLia.Savvy
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.DirectoryServices

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    Sub AssignMoveDesk(ByVal sProjectName As String, ByVal cn As Object, ByVal sEmpID As String, ByVal sDeskID As String, ByVal sOldDeskID As String)

        ' If no desk row matches, the floor stays empty and every geometry value stays 0, and the
        ' employee is still assigned with those defaults.
        Dim sFloorID As String = ""

        Dim sSQL As String
        Dim cm
        Dim dr

        Dim iTop As Integer = 0
        Dim iLeft As Integer = 0
        ' Width and height start at 0, and only a positive numeric value replaces them, so a
        ' stored width of -5 or "abc" leaves 0.
        Dim iWidth As Integer
        Dim iHeight As Integer
        Dim sDeskPicAlign As String = ""
        Dim sNewEmpID As String = ""

        sSQL = "Select * from [_Desks] where desk_id = @deskid"

        cm = cn.CreateCommand
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@deskid", sDeskID)
        dr = cm.ExecuteReader
        If dr.Read = True Then
            ' Prefixing "" turns a DBNull column into an empty string, so the assignment to String
            ' does not fail.
            sFloorID = "" & dr.Item("floor_id")
            sDeskPicAlign = "" & dr.Item("picalign")
            ' The IsNumeric test keeps a null or non-numeric top or left at 0 instead of letting
            ' CInt throw.
            If IsNumeric(dr.Item("top")) = True Then iTop = CInt(dr.Item("top"))
            If IsNumeric(dr.Item("left")) = True Then iLeft = CInt(dr.Item("left"))
            If IsNumeric(dr.Item("width")) = True Then
                If CInt(dr.Item("width")) > 0 Then
                    iWidth = CInt(dr.Item("width"))
                End If
            End If
            If IsNumeric(dr.Item("height")) = True Then
                If CInt(dr.Item("height")) > 0 Then
                    iHeight = CInt(dr.Item("height"))
                End If
            End If
        End If
        dr.Close()
        cm.Dispose()

        ' Only the first row read is used as the current occupant of the target desk.
        sSQL = "Select * from [_Employees] where desk_id = @deskid"
        cm = cn.CreateCommand
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@deskid", sDeskID)
        dr = cm.ExecuteReader
        If dr.Read = True Then
            sNewEmpID = "" & dr.Item("id")
        End If
        dr.Close()
        cm.Dispose()

        If sNewEmpID <> "" Then 'remove PERSON from desk if already occupied
            ' This log entry is written before the occupant is cleared, and it records an empty
            ' destination desk.
            Call _Misc.RecordAction(sProjectName, cn, "Employee Desk Change", "'" & _Employee.GetEmpNameFromID(sNewEmpID, cn) & "' moved from '" & _Asset.GetDeskNameFromID(cn, sDeskID) & "' to ''", Request, Session)

            ' The update matches on desk_id, so it clears desk, floor and geometry for every
            ' employee row at this desk, not only the row read above.
            sSQL = "update [_employees] set "
            sSQL &= "[desk_id] = '', "
            sSQL &= "[top] = 0, "
            sSQL &= "[left] = 0, "
            sSQL &= "[width] = 0, "
            sSQL &= "[height] = 0, "
            sSQL &= "[floor_id] = '' "
            sSQL &= "where [desk_id] = @deskid"
            cm = cn.CreateCommand
            cm.CommandText = sSQL
            cm.Parameters.AddWithValue("@deskid", sDeskID)
            cm.ExecuteNonQuery()
            cm.Dispose()
        End If

        ' Both log entries resolve desk names from sOldDeskID, which can be empty when the
        ' employee had no previous desk.
        Call _Misc.RecordAction(sProjectName, cn, "Employee Desk Change", "'" & _Employee.GetEmpNameFromID(sEmpID, cn) & "' moved from '" & _Asset.GetDeskNameFromID(cn, sOldDeskID) & "' to '" & _Asset.GetDeskNameFromID(cn, sDeskID) & "'", Request, Session)
        Call _Misc.RecordAction(sProjectName, cn, "Approve Move", "Approved '" & _Employee.GetEmpNameFromID(sEmpID, cn) & "' move from '" & _Asset.GetDeskNameFromID(cn, sOldDeskID) & "' to '" & _Asset.GetDeskNameFromID(cn, sDeskID) & "'", Request, Session)

        ' The moving employee takes the desk's floor, position, size and alignment, so the
        ' employee is drawn where the desk is.
        sSQL = "update [_employees] set "
        sSQL &= "[desk_id] = @deskid, "
        sSQL &= "[floor_id] = @floorid, "
        sSQL &= "[top] = @top, "
        sSQL &= "[left] = @left, "
        sSQL &= "[width] = @width, "
        sSQL &= "[height] = @height, "
        sSQL &= "[picalign] = @picalign "
        sSQL &= "where [id] = @empid"
        cm = cn.CreateCommand
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@empid", sEmpID)
        cm.Parameters.AddWithValue("@deskid", sDeskID)
        cm.Parameters.AddWithValue("@floorid", sFloorID)
        cm.Parameters.AddWithValue("@top", iTop)
        cm.Parameters.AddWithValue("@left", iLeft)
        cm.Parameters.AddWithValue("@width", iWidth)
        cm.Parameters.AddWithValue("@height", iHeight)
        cm.Parameters.AddWithValue("@picalign", sDeskPicAlign)
        cm.ExecuteNonQuery()
        cm.Dispose()

    End Sub

    ''' <summary>
    ''' Returns desk_id as text, or an empty string for a DBNull column. For a blank id, or when no
    ''' row is found, nothing is assigned, so the String result is Nothing.
    ''' </summary>
    Function GetEmpOldDesk_ID(ByVal cn As Object, ByVal sEmpID As String) As String

        If Trim(sEmpID) = "" Then
        Else

            Dim sSQL = "select desk_id from [_Employees] where [id] = @empid"
            Dim cm = cn.CreateCommand
            cm.CommandText = sSQL
            cm.Parameters.AddWithValue("@empid", sEmpID)
            Dim dr = cm.ExecuteReader
            If dr.Read = True Then
                GetEmpOldDesk_ID = "" & dr.Item("desk_id")
            End If
            dr.Close()
            cm.Dispose()

        End If

    End Function

    ''' <summary>
    ''' Writes either an error message or an empty body as the response.
    ''' </summary>
    Sub DenyMove()

        Dim sProjectName As String
        Dim sSQL As String
        Dim cn
        Dim cm
        Dim dr
        Dim sEmpID As String
        Dim sDeskID As String
        Dim sDeskName As String
        Dim sMoveID As String
        Dim sErrMsg As String = ""

        Dim sApprovedBy_ID As String = ""

        Dim sRootFolder As String = _Misc.GetRoot_FromEngine(Request)

        sProjectName = Request.Form("projectname")
        sMoveID = Request.Form("moveid")

        ' A blank move id returns before the database is opened, so nothing is written to the
        ' response.
        If Trim(sMoveID) = "" Then
            Exit Sub
        End If

        Call _Misc.opendb(cn, sRootFolder, sProjectName)

        sSQL = "Select * from [_Moves] where move_id = @moveid"
        cm = cn.CreateCommand
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@moveid", sMoveID)
        dr = cm.ExecuteReader
        ' If no move row is found, sEmpID is never assigned and the denial branch is skipped.
        If dr.Read = True Then
            sEmpID = "" & dr.Item("employee_id")
            sDeskID = "" & dr.Item("desk_id")

            'ensure can do
            If Not CanManageMove(sProjectName, sEmpID, cn) Then
                sErrMsg = "Error: Access Denied"
            ElseIf LCase(Trim("" & dr.Item("status"))) = "complete" Then
                sErrMsg = "Error: This move has already been completed."
            End If
        End If


        If sErrMsg = "" Then
            If Not sEmpID = "" Then

                Call _Misc.RecordAction(sProjectName, cn, "Deny Move", "Denied " & "'" & _Employee.GetEmpNameFromID(sEmpID, cn) & "' move to '" & _Asset.GetDeskNameFromID(cn, sDeskID) & "'", Request, Session)

                ' The approver is found from the session username stored under the project name
                ' plus "_username", for example "Main_username".
                sApprovedBy_ID = _Employee.GetEmpIDFromUsername(Session(sProjectName & "_username"), cn)
                sSQL = "update [_Moves] set "
                sSQL &= "[approvedby_id] = @approvedby_id, "
                sSQL &= "[status] = 'denied' "
                sSQL &= "where [move_id] = @moveid"
                cm = cn.CreateCommand
                cm.CommandText = sSQL
                cm.Parameters.AddWithValue("@approvedby_id", sApprovedBy_ID)
                cm.Parameters.AddWithValue("@moveid", sMoveID)
                cm.ExecuteNonQuery()
                cm.Dispose()

                sDeskName = _Asset.GetDeskNameFromID(cn, sDeskID)
                ' The employee receives "Your move request to <desk name> has been denied",
                ' followed by the suffix MoveDeciderSuffix returns.
                _Misc.CreateNotification(sProjectName, cn, Session, sEmpID, "move_denied", "Move Denied", "Your move request to " & sDeskName & " has been denied" & MoveDeciderSuffix(sProjectName, cn) & ".", "employee", sEmpID)

            End If
        End If

        dr.Close()
        cm.Dispose()
        cn.Close()

        ' Clearing the response and then ending it means only the error text, or nothing, reaches
        ' the client.
        Response.Clear()
        Response.Write(sErrMsg)
        Response.End()

    End Sub


End Class
