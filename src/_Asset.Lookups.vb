' Turns stored record IDs into readable labels by querying the service request, booking, desk,
' floor, asset and employee tables through a connection the caller supplies. Each lookup creates a
' command on that connection, binds the ID as a parameter, reads at most the first row, then
' closes the reader and disposes the command. The connection stays open and belongs to the caller.
' The request and booking lookups call the desk, asset and employee lookups while their own reader
' is still open. Composite references take the form type_id and are split at the first underscore.
Imports System.Web.Http
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json

Partial Module _Asset

    ''' <summary>
    ''' Builds "type - name" from the request's requestrec value: for example, "Desk_12" gives "desk
    ''' - " followed by that desk's name. A blank ID returns Nothing. A missing row or an
    ''' unrecognised type returns "".
    ''' </summary>
    Public Function GetLabelFromRequestID(sRequestID As String, cn As Object) As String
        Dim cmd, rs
        Dim sSQL As String
        Dim sretval = ""

        If Trim(sRequestID) <> "" Then
            sSQL = "select * from [_ServiceRequests] where request_id = @id"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@id", sRequestID)

            rs = cmd.ExecuteReader
            If rs.Read = True Then
                ' Concatenating with "" turns a null column into an empty string.
                Dim sReq As String = "" & rs.item("requestrec")
                If sReq <> "" Then
                    ' Mid counts from 1 and IndexOf from 0, so adding 2 starts just past the first
                    ' underscore. For "desk_42", IndexOf is 4 and Mid starts at 6, giving "42".
                    ' The value must contain an underscore, because otherwise the next step passes
                    ' Mid a negative length.
                    Dim id As String = Mid(sReq, sReq.IndexOf("_") + 2)
                    ' The type is lowercased here, so the checks below and the returned prefix are
                    ' lowercase whatever case is stored.
                    Dim rectype As String = LCase(Mid(sReq, 1, sReq.IndexOf("_")))
                    If LCase(rectype) = "employee" Then
                        sretval = rectype & " - " & _Employee.GetEmpNameFromID(id, cn)
                    ElseIf LCase(rectype) = "desk" Then
                        sretval = rectype & " - " & GetDeskNameFromID(cn, id)
                    ElseIf LCase(rectype) = "asset" Then
                        sretval = rectype & " - " & GetAssetNameFromID(id, cn)
                    End If
                End If
            End If
            rs.Close()
            cmd.Dispose()

            Return sretval
        End If
    End Function


    ''' <summary>
    ''' Formats a booking as "employee, desk, start end" from its employee_id, desk_id and time
    ''' columns. A blank ID returns Nothing, and an unknown booking returns "".
    ''' </summary>
    Public Function GetBookingTitleFromID(cn As Object, sBookingID As String, request As HttpRequest) As String
        Dim cmd, rs
        Dim sSQL As String
        Dim sretval = ""

        If Trim(sBookingID) <> "" Then
            sSQL = "select * from [_Bookings] where booking_id = @bookingid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@bookingid", sBookingID)

            rs = cmd.ExecuteReader
            If rs.Read = True Then
                Dim sEmp As String = _Employee.GetEmpNameFromID("" & rs.Item("employee_id"), cn)
                Dim sDesk As String = GetDeskNameFromID(cn, "" & rs.item("desk_id"))
                ' Both variables are Date, so concatenating them renders the times with the
                ' current culture's default date format.
                Dim dtStart, dtEnd As Date
                dtStart = rs.item("starttime")
                dtEnd = rs.item("endtime")

                sretval = sEmp & ", " & sDesk & ", " & dtStart & " " & dtEnd
            End If
            rs.Close()
            cmd.Dispose()

            Return sretval
        End If
    End Function


    Public Function GetDeskNameFromID(cn As Object, sDeskID As String) As String
        Dim sSQL As String
        Dim cmd, rs
        Dim sretval As String = ""

        If Trim(sDeskID) <> "" Then
            sSQL = "SELECT [deskname] from [_Desks] where [desk_id] = @deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            rs = cmd.ExecuteReader
            If rs.Read = True Then
                sretval = "" & rs.Item("deskname")
            End If
            rs.Close()
            cmd.Dispose()
        End If

        Return sretval
    End Function

    ''' <summary>
    ''' Returns "floor - desk". The left join still yields a row when the desk has no matching
    ''' floor.
    ''' </summary>
    Public Function GetFloorAndDeskFromID(cn As Object, sDeskID As String) As String
        Dim sSQL As String
        Dim cmd, rs
        Dim sretval As String = ""

        If Trim(sDeskID) <> "" Then
            sSQL = "SELECT _Desks.deskname, _Floors.FloorName FROM   _Desks LEFT OUTER JOIN  _Floors ON _Desks.floor_id = _Floors.floor_id WHERE (_Desks.desk_id = @deskid)"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            rs = cmd.ExecuteReader
            If rs.Read = True Then
                sretval = rs.item("FloorName") & " - " & rs.Item("deskname")
            End If
            rs.Close()
            cmd.Dispose()
        End If

        Return sretval
    End Function


    Public Function GetFloorIDFromDeskID(cn As Object, sDeskID As String) As String
        Dim sSQL As String
        Dim cmd, rs
        Dim sretval As String = ""

        If Trim(sDeskID) <> "" Then
            sSQL = "SELECT [floor_id] from [_Desks] where [desk_id] = @deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            rs = cmd.ExecuteReader
            If rs.Read = True Then
                sretval = "" & rs.Item("floor_id")
            End If
            rs.Close()
            cmd.Dispose()
        End If

        Return sretval
    End Function

    ''' <summary>
    ''' Resolves a reference such as "asset_5" directly in SQL. Each query aliases its name column
    ''' as recname, so a single read path serves all three tables.
    ''' </summary>
    Public Function GetNameFromRequestFor(RequestFor As String, cn As Object) As String
        Dim sSQL As String = ""
        Dim cmd, rs
        Dim sRetVal As String = ""

        If Trim(RequestFor) <> "" Then
            ' Substring needs an underscore, because without one IndexOf returns -1. Only the
            ' first underscore splits the value, so "employee_a_b" gives the id "a_b".
            Dim recType As String = RequestFor.Substring(0, RequestFor.IndexOf("_"))
            Dim id As String = RequestFor.Substring(RequestFor.IndexOf("_") + 1)

            If LCase(recType) = "asset" Then
                sSQL = "select name as recname from [_Assets] where asset_id = @id"
            ElseIf LCase(recType) = "desk" Then
                sSQL = "select deskname as recname from [_Desks] where desk_id = @id"
            ElseIf LCase(recType) = "employee" Then
                ' The concatenation operator comes from _Misc.StrConcatOp for this connection and
                ' is spliced in to join first and last name with a space.
                Dim op As String = _Misc.StrConcatOp(cn)
                sSQL = "select firstname " & op & " ' ' " & op & " lastname as recname from [_Employees] where id = @id"
            End If

            ' An unrecognised type leaves sSQL empty, so no query runs and the function returns
            ' Nothing, as it does for a blank reference.
            If sSQL <> "" Then
                cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@id", id)
                rs = cmd.ExecuteReader
                If rs.Read = True Then
                    sRetVal = "" & rs.Item("recname")
                End If
                rs.Close()
                cmd.Dispose()

                Return sRetVal
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when _Bookings holds at least one row.
    ''' </summary>
    Public Function GetBookingFilterFlag(sRootPath As String, sProjectName As String, cn As Object) As Boolean
        Dim result As Boolean = False
        Dim sSQL As String = "Select * from [_Bookings]"
        Dim cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        Dim rs = cmd.ExecuteReader
        If rs.Read = True Then
            result = True
        End If
        rs.Close()
        cmd.Dispose()
        Return result
    End Function

End Module
