' Loads desk and employee lookup lists from a late-bound database connection, then uses them
' during an import to resolve names to ids and to find employees whose desk an import takes over.
' The populate routines must run before the lookup routines, because those routines only search
' the lists they fill. Names and ids are stored lowercased, and each lookup lowercases its input,
' so matching ignores case. The AddtoImportJson routines append `"key":"value",` fragments to a
' caller-owned builder, and the caller supplies the surrounding braces.
Imports System.Data.SqlServerCe
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Module _Import2


    ''' <summary>
    ''' Appends to the caller's lists without clearing them. DeskList_Name and DeskList_Info are
    ''' parallel: index i in both describes the same desk row, which the other lookups rely on.
    ''' </summary>
    Public Sub PopulateImportDeskLists(ByRef DeskList_Name As List(Of String), ByRef DeskList_Info As List(Of Dictionary(Of String, String)), ByRef DesksAssignedList As List(Of String), ByVal cn As Object)
        '  Get a list of all the desks
        Dim sql As String = "Select * from [_Desks]"
        Dim cmd_Desk As Object = cn.CreateCommand
        cmd_Desk.CommandText = sql
        Dim dr As Object = cmd_Desk.ExecuteReader
        While dr.Read
            Dim DeskInfo As New Dictionary(Of String, String)

            ' Null geometry becomes "0" and null coordinates become "", so every dictionary always
            ' holds all nine keys.
            Dim left As String = "0"
            Dim top As String = "0"
            Dim width As String = "0"
            Dim height As String = "0"
            Dim lat As String = ""
            Dim lon As String = ""
            If Not IsDBNull(dr.Item("left")) Then left = dr.Item("left")
            If Not IsDBNull(dr.Item("top")) Then top = dr.Item("top")
            If Not IsDBNull(dr.Item("width")) Then width = dr.Item("width")
            If Not IsDBNull(dr.Item("height")) Then height = dr.Item("height")
            If Not IsDBNull(dr.Item("latitude")) Then lat = dr.Item("latitude")
            If Not IsDBNull(dr.Item("longitude")) Then lon = dr.Item("longitude")

            ' Concatenating with "" turns DBNull into an empty string before lowercasing, so
            ' missing ids never throw.
            DeskInfo.Add("deskid", LCase("" & dr.Item("desk_id")))
            DeskInfo.Add("floorid", LCase("" & dr.Item("floor_id")))
            DeskInfo.Add("left", left)
            DeskInfo.Add("top", top)
            DeskInfo.Add("width", width)
            DeskInfo.Add("height", height)
            DeskInfo.Add("lat", lat)
            DeskInfo.Add("lon", lon)
            DeskInfo.Add("picalign", "" & dr.Item("picalign"))

            ' Duplicate desk names are kept, so IndexOf-based lookups return the first one, and
            ' FindImportDesk reports how many share the name.
            DeskList_Name.Add(LCase("" & dr.Item("deskname")))
            DeskList_Info.Add(DeskInfo)

        End While
        dr.Close()
        cmd_Desk.Dispose()

        '  Get a list of what desks are assigned
        sql = "SELECT Desk_id FROM _Employees WHERE (NOT (Desk_id IS NULL)) AND (NOT (Desk_id = ''))"
        ' Adds one entry per employee with a non-empty desk, so a desk shared by two employees
        ' appears twice.
        cmd_Desk = cn.CreateCommand
        cmd_Desk.CommandText = sql
        dr = cmd_Desk.ExecuteReader
        While dr.Read
            DesksAssignedList.Add(LCase("" & dr.Item("desk_id")))
        End While
        dr.Close()
        cmd_Desk.Dispose()

    End Sub


    ''' <summary>
    ''' Fills two parallel lists, where position i holds one employee's lowercased id and username.
    ''' </summary>
    Public Sub PopulateImportEmpArrays(ByRef sEmpList_ID As List(Of String), ByRef sEmpList_UserName As List(Of String), ByVal cn As Object)
        '  Get a list of all the employees
        Dim sql As String = "Select id, username from [_Employees]"
        Dim cmd_Desk As Object = cn.CreateCommand
        cmd_Desk.CommandText = sql
        Dim dr As Object = cmd_Desk.ExecuteReader
        While dr.Read
            sEmpList_ID.Add(LCase("" & dr.Item("id")))
            sEmpList_UserName.Add(LCase("" & dr.Item("username")))
        End While
        dr.Close()
        cmd_Desk.Dispose()
    End Sub


    ''' <summary>
    ''' Returns the id at the same position as the matching name, or "" when none matches. For
    ''' example, names ["ground","first"] with ids ["10","11"] and input "First" give index 1 and
    ''' return "11". The name list must already be lowercase, because only the input is lowercased.
    ''' </summary>
    Public Function GetImportFloor_id(ByVal sFloorName As String, ByVal sFloorList_ID As List(Of String), ByVal sFloorList_Name As List(Of String)) As String
        Dim intFloorX As String = -1
        Dim strFloorName As String = ""
        intFloorX = sFloorList_Name.IndexOf(LCase(sFloorName))
        If intFloorX > -1 Then strFloorName = sFloorList_ID(intFloorX)
        Return strFloorName
    End Function


    ''' <summary>
    ''' Writes an empty id when the group name is not found, so the fragment is always appended.
    ''' </summary>
    Public Sub AddtoImportJson_SecurityGroup(ByRef json As Object, ByVal sGroupName As String, ByVal GroupList_Name As List(Of String), ByVal GroupList_ID As List(Of String), ByVal cn As Object)
        Dim intGroupX As String = -1
        Dim strSecurityGroupId As String = ""
        intGroupX = GroupList_Name.IndexOf(LCase(sGroupName))
        If intGroupX > -1 Then strSecurityGroupId = GroupList_ID(intGroupX)

        json.Append("""securitygroup_id"":""" & strSecurityGroupId & """,")
    End Sub

    ''' <summary>
    ''' When the desk name is unknown, the fragment still carries every key, using floor "-1", size
    ''' "-1", position "0", coordinates "0" and alignment "left". Every value is written as a JSON
    ''' string.
    ''' </summary>
    Public Sub AddtoImportJson_Desk(ByRef json As Object, ByVal sDesk As String, ByVal DeskList_Name As List(Of String), ByVal DeskList_Info As List(Of Dictionary(Of String, String)), ByVal DesksAssignedList As List(Of String), ByVal cn As Object)
        Dim intX As String = -1
        Dim DeskId As String = ""
        Dim FloorId As String = "-1"
        Dim Left As String = "0"
        Dim Top As String = "0"
        Dim Width As String = "-1"
        Dim Height As String = "-1"
        Dim lat As String = "0"
        Dim lon As String = "0"
        Dim picalign As String = "left"

        intX = DeskList_Name.IndexOf(LCase(sDesk))
        If intX > -1 Then
            DeskId = DeskList_Info(intX).Item("deskid")
            FloorId = DeskList_Info(intX).Item("floorid")
            Left = DeskList_Info(intX).Item("left")
            Top = DeskList_Info(intX).Item("top")
            Width = DeskList_Info(intX).Item("width")
            Height = DeskList_Info(intX).Item("height")
            lat = DeskList_Info(intX).Item("lat")
            lon = DeskList_Info(intX).Item("lon")
            picalign = DeskList_Info(intX).Item("picalign")
        End If

        json.Append("""desk_id"":""" & DeskId & """,")
        json.Append("""floor_id"":""" & FloorId & """,")
        json.Append("""left"":""" & Left & """,")
        json.Append("""top"":""" & Top & """,")
        json.Append("""width"":""" & Width & """,")
        json.Append("""height"":""" & Height & """,")
        json.Append("""latitude"":""" & lat & """,")
        json.Append("""longitude"":""" & lon & """,")
        json.Append("""picalign"":""" & picalign & """,")

    End Sub

    ''' <summary>
    ''' Returns the index of the first exact match and sets iMatches to the total count, or returns
    ''' -1 with a count of 0. For example, ["a1","b2","a1"] with "A1" gives iMatches 2 and returns
    ''' 0. A Nothing input is treated as "".
    ''' </summary>
    Public Function FindImportDesk(ByVal sDesk As String, ByVal DeskList_Name As List(Of String), ByRef iMatches As Integer) As Integer
        Dim deskLog As String = LCase(If(sDesk, ""))
        iMatches = 0
        Dim firstIndex As Integer = -1

        For i As Integer = 0 To DeskList_Name.Count - 1
            If DeskList_Name(i) = deskLog Then
                iMatches += 1
                If firstIndex = -1 Then
                    firstIndex = i
                End If
            End If
        Next

        Return firstIndex
    End Function

    ''' <summary>
    ''' During import, identify employees in the database who currently sit at a desk_id
    ''' that the imported JSON assigns, who are not themselves named by any imported row,
    ''' and whose username is neither imported at that desk nor among the supplied keys.
    ''' Returns a list of Dictionary(Of String,String) with keys:
    '''   id, username, name, desk_id
    ''' </summary>
    Public Function GetDisplacedDeskOccupants(ByVal cn As Object, ByVal JsonObj As Object, Optional ByVal ImportKeys As List(Of String) = Nothing) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))

        '  Pass 1: build two maps from JsonObj:
        '    - dupCounts:      desk_id -> set of usernames appearing at that desk_id
        '    - importedUids:   HashSet of ids named by a row somewhere in this import
        Dim dupCounts As New Dictionary(Of String, HashSet(Of String))
        Dim importedUids As New HashSet(Of String)
        For Each r As Object In JsonObj
            ' Rows without a desk_id, or with an empty one, add nothing to either set.
            If r("desk_id") Is Nothing Then Continue For
            Dim desk As String = LCase(If(r("desk_id").ToString(), ""))
            If desk = "" Then Continue For
            If Not dupCounts.ContainsKey(desk) Then dupCounts(desk) = New HashSet(Of String)
            If Not r("username") Is Nothing Then
                dupCounts(desk).Add(LCase(If(r("username").ToString(), "")))
            End If
            If Not r("id") Is Nothing Then
                ' Ids are stored in their original case and compared against database ids in that
                ' same case.
                importedUids.Add(If(r("id").ToString(), ""))
            End If
        Next

        '  If the import assigns no desk, nobody can be displaced.
        If dupCounts.Count = 0 Then Return result

        '  Keys already handled by this import.
        Dim reassignedIds As New HashSet(Of String)
        ' These keys are compared with lowercased usernames, so only lowercase entries can exclude
        ' anyone.
        If Not ImportKeys Is Nothing Then
            For Each ReassignId As String In ImportKeys
                reassignedIds.Add(ReassignId)
            Next
        End If

        '  Pass 2: find employees in the database who currently occupy one of those desk_ids
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM [_Employees] WHERE (NOT ([desk_id] IS NULL)) AND (NOT ([desk_id] = ''))"
        'loop thru the data
        Dim dr As Object = cmd.ExecuteReader
        ' Column names are collected first so that username, firstname and lastname are read only
        ' when the table actually has them.
        Dim ValidColA As New List(Of String)
        For i As Integer = 0 To dr.FieldCount - 1
            ValidColA.Add(LCase(dr.GetName(i)))
        Next
        While dr.Read
            Dim desk As String = LCase("" & dr("desk_id"))
            ' For example, an import row {desk_id:"D5", username:"amy", id:"7"} produces the set
            ' d5→{amy}. A database employee with id 9, username "bob" and desk "d5" is reported.
            ' If that employee were "amy" with id 12, they would be skipped, because amy is
            ' imported at that desk.
            If dupCounts.ContainsKey(desk) Then
                Dim id As String = "" & dr("id")
                Dim uname As String = ""
                ' A null username stays "", which counts as displaced whenever the desk matches
                ' and the id is not imported.
                If ValidColA.Contains("username") Then If Not IsDBNull(dr("username")) Then uname = "" & dr("username")
                Dim unameLC As String = LCase(uname)

                '  Only occupants that are not referenced in the import
                If Not importedUids.Contains(id) Then

                    '  Occupant without a username, or whose username is not kept at this desk
                    If unameLC = "" OrElse (Not dupCounts(desk).Contains(unameLC) AndAlso Not reassignedIds.Contains(unameLC)) Then
                        ' Builds the name from whichever of firstname and lastname exist. Trimming
                        ' removes the separator when only one part is present.
                        Dim nm As String = ""
                        If ValidColA.Contains("firstname") Then nm = "" & dr("firstname")
                        If ValidColA.Contains("lastname") Then nm = (nm & " " & dr("lastname")).Trim()
                        Dim e As New Dictionary(Of String, String)
                        e("id") = id
                        e("username") = uname
                        e("name") = nm
                        ' Returns desk_id in its stored case, unlike the lowercased value used for
                        ' matching.
                        e("desk_id") = "" & dr("desk_id")
                        result.Add(e)
                    End If
                End If

            End If
        End While
        ' Releases the reader and command only after every row has been read. A query that throws
        ' skips this cleanup.
        dr.Close()
        cmd.Dispose()
        Return result
    End Function

End Module
