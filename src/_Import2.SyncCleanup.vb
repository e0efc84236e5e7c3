Imports System.Web
Imports System.Data.SqlServerCe
Imports System.Data.SQLite
Imports System.DirectoryServices
Imports System.Net.Http
Imports System.Net.Http.Formatting


Partial Module _Import2

    Public Sub CleanUpSyncDeletedEmployeeBookings(cn As Object, sTable As String, sIDField As String, sSyncUpdateID As String)
        Try
            ' Compared as text against endtime; this fixed-width 24-hour format sorts in time
            ' order.
            Dim sNow = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
            Dim sSyncPrefix = sSyncUpdateID & "_"

            ' Collect the pref IDs that were protected under the sync prefix
            Dim protectedPrefs As New List(Of String)

            Dim cmd = cn.CreateCommand
            cmd.commandtext = "SELECT [" & sIDField & "] FROM [" & sTable & "] WHERE [" & sIDField & "] LIKE @pattern ESCAPE '\'"
            ' In LIKE an underscore is a single-character wildcard, so it is escaped with
            ' backslash to match a literal underscore after the sync id.
            cmd.Parameters.AddWithValue("@pattern", sSyncUpdateID & "\_%")
            Dim rst = cmd.ExecuteReader()
            Do While rst.read()
                Dim fullID As String = "" & rst(0)
                ' LIKE may match case-insensitively, so the exact prefix is checked again before
                ' it is stripped.
                If fullID.StartsWith(sSyncPrefix) Then
                    protectedPrefs.Add(fullID.Substring(sSyncPrefix.Length))
                End If
            Loop
            rst.Close()
            cmd.Dispose()

            ' For protected pref IDs whose records no longer exist,
            ' detach the past bookings and delete the remaining ones
            For Each prefID In protectedPrefs
                If _RecycleBin.RecordExists(cn, sTable, sIDField, prefID) = False Then
                    ' Get name for employee_name snapshot
                    Dim sEmpName As String = ""
                    cmd = cn.CreateCommand
                    cmd.commandtext = "SELECT [firstname], [lastname] FROM [" & sTable & "] WHERE [" & sIDField & "] = @prefid"
                    ' The unprefixed record is gone, so the name is read from the prefixed copy.
                    cmd.Parameters.AddWithValue("@prefid", sSyncPrefix & prefID)
                    rst = cmd.ExecuteReader()
                    If rst.read() Then
                        sEmpName = ("" & rst("firstname") & " " & rst("lastname")).Trim()
                    End If
                    rst.Close()
                    cmd.Dispose()

                    ' Past non-recurrence bookings keep the employee's name but lose the employee link
                    cmd = cn.CreateCommand
                    ' Runs before the DELETE below so past bookings already have an empty
                    ' employee_id and survive it; swapping the two would delete them too.
                    cmd.commandtext = "UPDATE [_Bookings] SET [employee_name] = @empname, [employee_id] = '' WHERE [employee_id] = @empid AND [endtime] < @now AND ([bookingtype] IS NULL OR [bookingtype] = '' OR [bookingtype] <> 'recurrence')"
                    cmd.Parameters.AddWithValue("@empname", sEmpName)
                    cmd.Parameters.AddWithValue("@empid", prefID)
                    cmd.Parameters.AddWithValue("@now", sNow)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                    cmd = cn.CreateCommand
                    ' Removes what the UPDATE left: future bookings and recurrence bookings of the
                    ' missing employee.
                    cmd.commandtext = "DELETE FROM [_Bookings] WHERE [employee_id] = @empid"
                    cmd.Parameters.AddWithValue("@empid", prefID)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If
            Next

        Catch ex As Exception
            'Failed to clean up sync-deleted employee bookings
        End Try
    End Sub

    Public Sub ClearDisplacedDeskOccupants(cn As Object, displaced As List(Of Dictionary(Of String, String)))
        If displaced Is Nothing Then Return
        For Each dis In displaced
            Dim cmd = cn.CreateCommand
            ' Matching desk_id too leaves an employee untouched if they have since moved to
            ' another desk.
            cmd.commandtext = "UPDATE [_Employees] SET [desk_id] = '', [floor_id] = '', [top] = 0, [left] = 0, [width] = -1, [height] = -1, [latitude] = 0, [longitude] = 0, [picalign] = '' WHERE [id] = @id AND [desk_id] = @deskid"
            cmd.Parameters.AddWithValue("@id", dis("id"))
            cmd.Parameters.AddWithValue("@deskid", dis("desk_id"))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Next
    End Sub


    Public Function GetImportEmp_id(sUserName As String, sEmpList_ID As List(Of String), sEmpList_UserName As List(Of String)) As String
        'Get the employee id to associate a line import or a ShiftID import with
        Dim iPos = -1
        Dim sEmp_id = "" 'no match by default - will create a new ID for sName
        ' The name is lowercased, so sEmpList_UserName must hold lowercase names at the same index
        ' as sEmpList_ID. The first duplicate wins, and no match returns "".
        iPos = sEmpList_UserName.IndexOf(LCase(sUserName))
        If iPos > -1 Then
            'match - so associate with Employee_ID
            sEmp_id = sEmpList_ID(iPos)
        End If
        Return sEmp_id
    End Function


    Public Function GetImportMapArray(cn As Object, sImportType As String, ByRef MapProjectFields As List(Of String), ByRef MapImportFields As List(Of String), sImportMapJson As String) As String
        'A bit like a map for importing fields and their value
        Dim sError As String
        Dim s As String
        Try
            If sImportMapJson = "" Then
                'read the json from the database
                s = "Select * from [_properties] where [property] = @importtype"
                Dim cmd = cn.CreateCommand
                cmd.commandtext = s
                cmd.Parameters.AddWithValue("@importtype", sImportType)
                Dim rst = cmd.ExecuteReader()
                If rst.read() = True Then
                    sImportMapJson = "" & rst.Item("value")
                End If
                rst.Close()
                cmd.Dispose()
            End If

            '( does deserialise to an object )
            Dim dataObject As Object = Newtonsoft.Json.JsonConvert.DeserializeObject("[" & sImportMapJson & "]")
            For Each data As Object In dataObject
                'loop properties into fields
                For Each prty In data.Properties
                    MapProjectFields.Add(prty.Name.ToString)
                    MapImportFields.Add(prty.Value.ToString)
                Next
            Next

        Catch ex As Exception
            sError = "Error: " & ex.Message
        End Try

        ' Nothing on success. Fields added before a failure stay in the lists.
        Return sError

    End Function


End Module
