Imports System.Web.Script.Serialization

''' <summary>
''' Helpers that read, annotate and prune the navigation tree JSON, in which each node is a
''' dictionary with a "key" and an optional "children" list.
''' </summary>
Module _Contents
    '============================================================
    ' JSON TREE STRUCTURE
    '============================================================
    Public Function GetContentsJSON_AddAttributes(sJson As String, cn As Object) As String
        ' This function adds additional attributes to the tree structure:
        ' 1. Updates _type to match the type in contents
        ' 2. Updates the Node name to the name in the contents
        Dim Filter As String
        Dim cmd, dr As Object
        Dim a As Integer
        ' Slot 0 of both arrays is never filled and rows start at index 1, so aID and aName stay
        ' parallel and one index reads both.
        Dim aID(0) As String
        Dim aName(0) As String
        Dim serializer As New JavaScriptSerializer
        Dim d As Dictionary(Of String, Object)

        ' Get the JSON
        d = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)

        ' If there are no children or contents, exit
        If Not d.TryGetValue("children", "") Then Return Serializer.Serialize(d)

        ' Get the FLOORS
        Filter = "Select floor_id, floorname, floorurl from [_Floors]"
        cmd = cn.CreateCommand
        cmd.CommandText = Filter
        dr = cmd.ExecuteReader()
        Do While dr.Read() = True
            ' Grows both arrays by one per row; after three rows UBound is 3, so the next row goes
            ' to index 4.
            a = UBound(aID) + 1
            ReDim Preserve aName(a)
            ReDim Preserve aID(a)
            If LCase(dr.Item("floorurl")) = "map" Then
                ' These ids must match the tree node keys, which are lowercased before lookup, so
                ' both sides are compared in lower case.
                aID(a) = "map_" & LCase(dr.Item("floor_id"))
            Else
                aID(a) = "floor_" & LCase(dr.Item("floor_id"))
            End If
            ' Concatenating with "" turns a DBNull name into an empty string.
            aName(a) = "" & dr.Item("floorname")
        Loop
        dr.Close()
        cmd.Dispose()

        ' Get the REPORTS
        Filter = "Select id, name, type from [_Reports]"
        cmd = cn.CreateCommand
        cmd.CommandText = Filter
        dr = cmd.ExecuteReader()
        Do While dr.Read() = True
            a = UBound(aID) + 1
            ReDim Preserve aName(a)
            ReDim Preserve aID(a)
            If LCase(dr.Item("type")) = "list" Then
                aID(a) = "list_" & LCase(dr.Item("id"))
            Else
                aID(a) = "report_" & LCase(dr.Item("id"))
            End If
            aName(a) = "" & dr.Item("name")
        Loop
        dr.Close()
        cmd.Dispose()

        ' Change the node Title to the CONTENT Name
        GetContentsJSON_AddAttributes_Children(d("children"), aID, aName)

        ' Return the updated JSON
        Return Serializer.Serialize(d)
    End Function
    ''' <summary>
    ''' Walks the tree recursively. A node gets a new title only when its key matches a floor or
    ''' report id; other titles are kept. Nodes with children get folder=True and leaves lose the
    ''' flag.
    ''' </summary>
    Public Sub GetContentsJSON_AddAttributes_Children(ByRef NodeChildren As Object, aID() As String, aName() As String)
        Dim sKey As String
        Dim Pos As Integer
        For cx = 0 To NodeChildren.count - 1
            ' Remove "EXPANDED" attribute
            If NodeChildren(cx).TryGetValue("expanded", "") = True Then _
                NodeChildren(cx).remove("expanded")

            ' Find the Name
            sKey = LCase(NodeChildren(cx)("key"))
            ' Array.IndexOf is an exact, case-sensitive match, which is why sKey is lowercased
            ' first.
            Pos = Array.IndexOf(aID, sKey)
            If Pos <> -1 Then
                NodeChildren(cx)("title") = aName(Pos)
            End If

            ' If it has children, then set type to FOLDER
            If NodeChildren(cx).TryGetValue("children", "") = True Then
                NodeChildren(cx)("folder") = True
                GetContentsJSON_AddAttributes_Children(NodeChildren(cx)("children"), aID, aName)
            Else
                NodeChildren(cx).remove("folder")
            End If

        Next
    End Sub


    ''' <summary>
    ''' The root must have a "children" entry, or d("children") throws KeyNotFoundException.
    ''' </summary>
    Public Function GetContentsJSON_RemoveAttributes(sJson As String) As String
        Dim serializer As New JavaScriptSerializer
        Dim d As Dictionary(Of String, Object)

        ' Get the JSON
        d = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)

        ' Remove the tree attributes from the nodes
        GetContentsJSON_RemoveAttributes_Children(d("children"))

        ' Return the updated JSON
        Return Serializer.Serialize(d)
    End Function
    Public Sub GetContentsJSON_RemoveAttributes_Children(ByRef NodeChildren)
        For cx = 0 To NodeChildren.count - 1
            ' Remove "EXPANDED" attribute
            If NodeChildren(cx).TryGetValue("expanded", "") = True Then _
                NodeChildren(cx).remove("expanded")

            ' Remove "FOLDER" attribute
            If NodeChildren(cx).TryGetValue("folder", "") = True Then _
                NodeChildren(cx).remove("folder")

            ' Process any sub-children
            If NodeChildren(cx).TryGetValue("children", "") = True Then
                GetContentsJSON_RemoveAttributes_Children(NodeChildren(cx)("children"))
            End If
        Next
    End Sub


    ''' <summary>
    ''' A group with no row falls back to the 'public' row. A found group with empty Hidden Pages
    ''' does not fall back and hides nothing.
    ''' </summary>
    Public Function GetContentsJSON_NoHidden(sJson As String, sGroupid As String, cn As Object) As String
        ' This function removes the pages that are hidden
        ' for the security group from the tree.
        Dim d As Dictionary(Of String, Object)
        Dim sHiddenPages As String
        Dim cmd, dr As Object
        Dim prm As Object
        Dim Filter As String
        Dim HiddenArray() As String
        Dim serializer As New JavaScriptSerializer

        d = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)

        ' Get the hidden pages for this security group
        sHiddenPages = ""
        '**************************************************
        ' Look for the SecurityGroup
        '**************************************************
        Filter = "Select * from [_SecurityGroups] where [SecurityGroup_id] = @groupid"
        cmd = cn.CreateCommand
        cmd.CommandText = Filter
        prm = cmd.CreateParameter
        prm.ParameterName = "@groupid"
        prm.Value = "" & sGroupid
        cmd.Parameters.Add(prm)
        dr = cmd.ExecuteReader()
        If dr.Read() = True Then
            sHiddenPages = "" & dr.Item("Hidden Pages")
        Else
            ' The first reader is closed before the second command runs on the same connection.
            dr.Close()
            cmd.Dispose()

            '**************************************************
            ' Then try the PUBLIC
            '**************************************************
            Filter = "Select * from [_SecurityGroups] where [SecurityGroup_id] = 'public'"
            cmd = cn.CreateCommand
            cmd.CommandText = Filter
            dr = cmd.ExecuteReader()
            If dr.Read() = True Then
                sHiddenPages = "" & dr.Item("Hidden Pages")
            End If
        End If
        dr.Close()
        cmd.Dispose()

        ' Entries are not trimmed. For example, "floor_2,list_5" gives {"floor_2","list_5"}, but
        ' "floor_2, list_5" would never match list_5.
        HiddenArray = sHiddenPages.Split(","c)
        ' Go through all of the FOLDERS and the CONTENTS
        ' and remove all of the hidden pages
        If d.TryGetValue("children", "") Then
            GetContentsJSON_NoHidden_Children(d("children"), HiddenArray)
        End If

        ' Return the updated JSON
        Return Serializer.Serialize(d)
    End Function

    Public Sub GetContentsJSON_NoHidden_Children(ByRef NodeChildren As Object, sPageIDArray() As String)
        Dim found As Boolean

        ' Walks backwards so that removing an item does not shift the items not yet visited.
        For cx = NodeChildren.count - 1 To 0 Step -1
            found = False
            '// First, check this item
            If Array.IndexOf(sPageIDArray, NodeChildren(cx)("key")) <> -1 Then
                ' Removing the node also drops its whole subtree. AndAlso below keeps
                ' NodeChildren(cx) from being read again after removal.
                NodeChildren.remove(NodeChildren(cx))
                found = True
            End If

            '// Then, check the children (if the parent is found, the children
            '// are never checked as they were removed when the parent was removed.

            If Not found _
              AndAlso NodeChildren(cx).TryGetValue("children", "") = True Then
                GetContentsJSON_NoHidden_Children(NodeChildren(cx)("children"), sPageIDArray)
            End If
        Next
    End Sub


    Public Function GetContentsJSON_SelectHidden(sJson As String, sGroupid As String, sHiddenpages As String, cn As Object) As String
        ' This function marks the hidden pages as selected in the tree.
        Dim d As Dictionary(Of String, Object)
        Dim HiddenArray() As String
        Dim serializer As New JavaScriptSerializer

        ' Get hidden pages
        d = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)
        HiddenArray = sHiddenpages.Split(","c)

        ' Go through all of the FOLDERS and the CONTENTS
        ' and select all of the hidden pages
        If d.TryGetValue("children", "") Then
            GetContentsJSON_SelectHidden_Children(d("children"), HiddenArray)
        End If

        ' Return the updated JSON
        Return Serializer.Serialize(d)
    End Function

    Public Sub GetContentsJSON_SelectHidden_Children(ByRef NodeChildren As Object, sPageIDArray() As String)
        For cx = NodeChildren.count - 1 To 0 Step -1
            '// First, check this item
            If Array.IndexOf(sPageIDArray, NodeChildren(cx)("key")) <> -1 Then
                ' Only sets the flag; a node that is already selected stays selected even if it is
                ' not in the list.
                NodeChildren(cx)("selected") = True
            End If

            '// Then, check the children
            If NodeChildren(cx).TryGetValue("children", "") = True Then
                GetContentsJSON_SelectHidden_Children(NodeChildren(cx)("children"), sPageIDArray)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks run in order and the last failing one sets the message. For example, a name of only
    ''' spaces reports the leading space. A valid name returns "".
    ''' </summary>
    Public Function ValidPageName(sPageName As String) As String
        ' This function determines if the page name is a valid page name
        Dim sMsg As String

        sMsg = ""
        If Trim(sPageName) = "" Then sMsg = "Please enter a page name."
        If Left(sPageName, 1) = " " Then sMsg = "The page name cannot begin with a space."
        If Len(sPageName) > 100 Then sMsg = "The page name cannot be longer than 100 characters"
        Return sMsg
    End Function

    Public Function GetContentsJSON(cn) As String
        Dim sJson As String, Filter As String
        Dim dr, cmd As Object
        Dim serializer As New JavaScriptSerializer

        ' Get the JSON
        sJson = ""

        ' The whole tree is stored as JSON in the single row named 'contents'.
        Filter = "Select * from [_Contents] where name='contents'"
        cmd = cn.CreateCommand
        cmd.CommandText = Filter
        dr = cmd.ExecuteReader()
        If dr.Read() = True Then
            sJson = dr.Item("value")
        End If
        ' Can't nest these two if this function runs from two client, you will get locked files
        dr.Close()
        cmd.Dispose()

        Return sJson
    End Function

    Public Function GetStartFloorID(cn As Object, sHashPageID As String, sGroupID As String) As String
        ' This function returns the first available floor id which the user can see
        ' They can see the hashpageid if it is given and available, otherwise
        ' the first page that is not hidden

        Dim sJson As String
        Dim sFloorID As String
        Dim serializer As New JavaScriptSerializer
        Dim d As Dictionary(Of String, Object)

        ' Initialize
        sJson = ""
        sFloorID = ""

        ' Get contentsJSON
        sJson = GetContentsJSON(cn)
        ' An empty result means no contents row exists, so there is no start floor.
        If sJson = "" Then Return sFloorID

        ' Then remove the disallowed items.
        sJson = GetContentsJSON_NoHidden(sJson, sGroupID, cn)

        ' Find the first floorid
        If sHashPageID = "" Or sJson.IndexOf("key"":""floor_" & sHashPageID & """") = -1 Then
            ' Reached when no hash id is given, or when the serialized tree, which has no spaces
            ' around the colons, has no "key":"floor_<id>" entry. A map_ id in the hash never
            ' matches that test.
            d = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)
            ' If there are no children or contents, no item can be shown
            If d.TryGetValue("children", "") Then
                GetStartFloorID_children(d("children"), sFloorID)
            End If
            ' Strips the prefix. For example, "floor_12" gives "12" and "map_3" gives "3".
            If LCase(Left(sFloorID, 6)) = "floor_" Then
                sFloorID = Mid(sFloorID, 7)
            ElseIf LCase(Left(sFloorID, 4)) = "map_" Then
                sFloorID = Mid(sFloorID, 5)
            End If
        Else
            'Otherwise use the floorid in the hash
            sFloorID = sHashPageID
        End If

        Return sFloorID
    End Function

    ''' <summary>
    ''' Depth-first, in tree order: the first floor_ or map_ key wins. Exit Sub leaves only the
    ''' current level, so the empty-string checks keep the parent levels from overwriting the first
    ''' key found.
    ''' </summary>
    Public Sub GetStartFloorID_children(ByRef NodeChildren As Object, ByRef sStartFloorID As String)
        For cx = 0 To NodeChildren.count - 1
            ' Check the node
            If LCase(Left(NodeChildren(cx)("key"), 6)) = "floor_" And sStartFloorID = "" Then
                sStartFloorID = NodeChildren(cx)("key")
                Exit Sub
            End If

            If LCase(Left(NodeChildren(cx)("key"), 4)) = "map_" And sStartFloorID = "" Then
                sStartFloorID = NodeChildren(cx)("key")
                Exit Sub
            End If

            ' Process any sub-children
            If NodeChildren(cx).TryGetValue("children", "") = True Then
                GetStartFloorID_children(NodeChildren(cx)("children"), sStartFloorID)
            End If
        Next
    End Sub
End Module
