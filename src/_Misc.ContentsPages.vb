Imports System.Web

Partial Module _Misc

    Public Sub RepairRecurrenceNullTimes(ByVal cn)

        'Fix recurrence bookings with null/empty times.
        '1. Try to copy times from a sibling recurrence row (same desk+employee, non-null times)
        '2. If no sibling has times either, set times to the row's own recurrence_start date as all-day

        Try

            'get all recurrence rows with null or empty times
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT booking_id, desk_id, employee_id, recurrence_start FROM _Bookings WHERE BookingType = 'recurrence' AND (starttime IS NULL OR endtime IS NULL OR starttime = '' OR endtime = '')"
            Dim rdr = cmd.ExecuteReader
            Dim rows As New List(Of String())
            While rdr.Read
                ' Concatenating with "" turns NULL columns into empty strings, so later checks
                ' only need to test for "".
                rows.Add(New String() {"" & rdr("booking_id"), "" & rdr("desk_id"), "" & rdr("employee_id"), "" & rdr("recurrence_start")})
            End While
            ' The reader is fully drained and closed before any per-row command runs, so no second
            ' command executes on cn while this reader is still open.
            rdr.Close()
            cmd.Dispose()

            ' Each row is updated on its own. An exception stops the remaining rows, but rows
            ' already updated stay changed.
            For Each row As String() In rows
                Dim sBookingId = row(0)
                Dim sDeskId = row(1)
                Dim sEmployeeId = row(2)
                Dim sRecurStart = row(3)

                'Try to find a sibling recurrence row with non-null times
                Dim sStart = ""
                Dim sEnd = ""
                Dim cmd2 = cn.CreateCommand
                ' This query skips rows whose times are null or empty, so the row being repaired
                ' never matches itself.
                cmd2.CommandText = "SELECT starttime, endtime FROM _Bookings WHERE BookingType = 'recurrence' AND desk_id = @desk AND employee_id = @emp AND starttime IS NOT NULL AND endtime IS NOT NULL AND starttime <> '' AND endtime <> ''"
                cmd2.Parameters.AddWithValue("@desk", sDeskId)
                cmd2.Parameters.AddWithValue("@emp", sEmployeeId)
                Dim rdr2 = cmd2.ExecuteReader
                ' Only the first sibling returned is used, and with no ORDER BY the database
                ' decides which one that is.
                If rdr2.Read Then
                    sStart = NormalizeDateTimeString("" & rdr2("starttime"))
                    sEnd = NormalizeDateTimeString("" & rdr2("endtime"))
                End If
                rdr2.Close()
                cmd2.Dispose()

                'If no sibling times found, use the recurrence_start date as all-day
                If sStart = "" Or sEnd = "" Then
                    Dim dRecur As Date
                    ' An empty or unparseable recurrence_start falls back to today. For example,
                    ' "2024-03-15" gives "2024-03-15 00:00:00" to "2024-03-15 23:59:00".
                    If Date.TryParseExact(NormalizeDateOnlyString(sRecurStart), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dRecur) = False Then
                        dRecur = Today
                    End If
                    sStart = dRecur.ToString("yyyy-MM-dd") & " 00:00:00"
                    sEnd = dRecur.ToString("yyyy-MM-dd") & " 23:59:00"
                End If

                'Update this row
                Dim cmd3 = cn.CreateCommand
                cmd3.CommandText = "UPDATE _Bookings SET starttime=@s, endtime=@e WHERE booking_id=@id"
                cmd3.Parameters.AddWithValue("@s", sStart)
                cmd3.Parameters.AddWithValue("@e", sEnd)
                cmd3.Parameters.AddWithValue("@id", sBookingId)
                cmd3.ExecuteNonQuery()
                cmd3.Dispose()

            Next

        Catch ex As Exception
            'Silently fail
        End Try

    End Sub

    Public Function NormalizeDateOnlyString(ByVal sDate As String) As String

        'normalises a date string to yyyy-MM-dd format
        If sDate = "" Then Return sDate

        'could already be correctly formatted
        Dim d As Date
        ' Strings already in yyyy-MM-dd form are returned unchanged.
        If Date.TryParseExact(sDate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) = True Then Return sDate

        'try to parse from other date format
        If Date.TryParse(sDate, d) = True Then Return d.ToString("yyyy-MM-dd")

        'if all else fails, return original string
        Return sDate

    End Function

#Region "Contents Update"

    'Central function for checking contents page for new pages and adding them
    Public Sub EnsureContentsPages(ByVal cn)

        Try

            'Load the contents JSON from the database and update it to the latest version
            Dim sJSON = GetContentsJSON(cn)
            ' With no stored contents there is nothing to update.
            If String.IsNullOrEmpty(sJSON) Then Exit Sub

            Dim ser As New Script.Serialization.JavaScriptSerializer()
            ' Raises the serializer's default length limit so a large contents tree can still be
            ' read and written.
            ser.MaxJsonLength = Integer.MaxValue
            Dim dict As Dictionary(Of String, Object) = ser.Deserialize(Of Dictionary(Of String, Object))(sJSON)

            ' The tree must have a top-level "children" list for any of the lookups below to work.
            If dict Is Nothing OrElse Not dict.ContainsKey("children") Then Exit Sub

            Dim bChanged = False

            'track recyclebin and admin reports node keys so visibility can be enforced
            Dim oHiddenKeys As New List(Of String)

            'add tool_recyclebin
            '-------------------
            Dim sRecyclebinKey = "tool_recyclebin"

            'if tool_settings exists anywhere in the tree, make recyclebin a sibling (same parent)
            Dim sSettingsParent = ContentsFindParentOfKey(dict("children"), "tool_settings")
            ' ContentsFindParentOfKey only reports nodes nested inside a top-level node. A
            ' tool_settings sitting directly at root level returns "" and takes the fallback
            ' branch.
            If sSettingsParent <> "" Then

                'Check whether recyclebin already exists anywhere
                Dim sRecyclebinParent = ContentsFindParentOfKey(dict("children"), sRecyclebinKey)
                If sRecyclebinParent = "" Then
                    '=========
                    'ADD to settings' parent folder
                    '=========

                    Dim newPage As New Dictionary(Of String, Object)
                    newPage("icon") = "../_engine/images/pageicon_tools.png"
                    newPage("key") = sRecyclebinKey
                    newPage("title") = "Recycle Bin"
                    ContentsAddPage_FindFolder(dict("children"), sSettingsParent, newPage)
                    bChanged = True
                    oHiddenKeys.Add(sRecyclebinKey)

                ElseIf sRecyclebinParent <> sSettingsParent Then
                    '=========
                    'MOVE so it's a sibling of tool_settings
                    '=========

                    ContentsMoveNode(dict("children"), sRecyclebinKey, sSettingsParent)
                    bChanged = True

                End If

            Else

                'fallback: if tool_settings doesn't exist, ensure recyclebin exists in root
                If sJSON.IndexOf("""key"":""" & sRecyclebinKey & """") = -1 AndAlso sJSON.IndexOf("key"":""" & sRecyclebinKey & """") = -1 Then
                    sJSON = ContentsAddPage(sJSON, sRecyclebinKey, "Recycle Bin", "../_engine/images/pageicon_tools.png", "folder_tools")
                    ' ContentsAddPage works on the JSON text, so dict is rebuilt from it.
                    ' Otherwise the later steps and the save would use the tree without the new
                    ' page.
                    dict = ser.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    bChanged = True
                    oHiddenKeys.Add(sRecyclebinKey)
                End If

            End If

            'add tool_spaceanalytics
            '-----------------------
            'tool_spaceanalytics is a sibling of tool_adminreports, both inside folder_tools
            Dim sReportsKey = "tool_spaceanalytics"

            'add if not exists
            If ContentsFindParentOfKey(dict("children"), sReportsKey) = "" Then

                'add the page after _adminreports
                Dim newPage As New Dictionary(Of String, Object)
                newPage("icon") = "../_engine/images/pageicon_report.png"
                newPage("key") = sReportsKey
                newPage("title") = "Space Analytics"
                'add it directly into folder_tools, after tool_adminreports
                ContentsInsertAfter(dict("children"), "folder_tools", sReportsKey, newPage, "tool_adminreports")
                bChanged = True
                oHiddenKeys.Add(sReportsKey)

            Else

                'already present: make sure it sits in folder_tools directly after tool_adminreports
                ContentsEnsureAfter(dict("children"), "folder_tools", sReportsKey, "tool_adminreports")
                ' This is set whenever the page already exists, so the contents row is rewritten
                ' on every call once tool_spaceanalytics is present.
                bChanged = True

            End If

            'Save only if something was added or moved
            If bChanged = True Then
                ' Serialising dict replaces the whole stored tree, not just the nodes that
                ' changed.
                sJSON = ser.Serialize(dict)
                Dim sSQL = "UPDATE [_contents] SET [value] = @json WHERE [name] = 'contents'"
                Dim cmdSave = cn.CreateCommand
                cmdSave.CommandText = sSQL
                cmdSave.Parameters.AddWithValue("@json", sJSON)
                cmdSave.ExecuteNonQuery()
                cmdSave.Dispose()
            End If

            'enforce hidden status for new non-admin pages (recyclebin + admin reports)
            If oHiddenKeys.Count > 0 Then HidePagesForNonAdminGroups(cn, oHiddenKeys)

        Catch ex As Exception
            'Silently fail - this is not critical
        End Try

    End Sub

    ''' <summary>
    ''' Node keys are lowercased before comparing but sChildKey is not, so callers must pass
    ''' lowercase keys. The first match in depth-first order wins.
    ''' </summary>
    Private Function ContentsFindParentOfKey(ByVal children As Object, ByVal sChildKey As String) As String
        'Returns the lowercase key of the parent node that has sChildKey somewhere in its children
        Dim oChildren As ArrayList = TryCast(children, ArrayList)
        If oChildren Is Nothing Then Return ""

        For Each oChild As Object In oChildren
            Dim oChildDict As Dictionary(Of String, Object) = TryCast(oChild, Dictionary(Of String, Object))
            If oChildDict Is Nothing OrElse oChildDict.ContainsKey("children") = False Then Continue For

            Dim oGrandChildren As ArrayList = TryCast(oChildDict("children"), ArrayList)
            If oGrandChildren Is Nothing Then Continue For

            For Each oGChild As Object In oGrandChildren
                Dim oGChildDict As Dictionary(Of String, Object) = TryCast(oGChild, Dictionary(Of String, Object))
                If oGChildDict Is Nothing Then Continue For
                If oGChildDict.ContainsKey("key") = True AndAlso LCase("" & oGChildDict("key")) = sChildKey Then
                    Return LCase("" & oChildDict("key"))
                End If
            Next

            'recurse into deeper levels
            Dim sResult = ContentsFindParentOfKey(oGrandChildren, sChildKey)
            If sResult <> "" Then Return sResult
        Next

        Return ""
    End Function

    Private Sub ContentsMoveNode(ByVal children As Object, ByVal sNodeKey As String, ByVal sTargetFolderKey As String)
        'Move an existing node (matched by key) to a new folder
        Dim oNode As Dictionary(Of String, Object) = ContentsRemoveNode(children, sNodeKey)
        If oNode Is Nothing Then Exit Sub
        ContentsAddPage_FindFolder(children, sTargetFolderKey, oNode)
    End Sub

    Private Function ContentsFindNode(ByVal children As Object, ByVal sNodeKey As String) As Dictionary(Of String, Object)
        Dim oChildren As ArrayList = TryCast(children, ArrayList)
        If oChildren Is Nothing Then Return Nothing

        For Each oChild As Object In oChildren
            Dim oDict As Dictionary(Of String, Object) = TryCast(oChild, Dictionary(Of String, Object))
            If oDict Is Nothing Then Continue For

            If oDict.ContainsKey("key") = True AndAlso LCase("" & oDict("key")) = sNodeKey Then
                Return oDict
            End If

            If oDict.ContainsKey("children") = True Then
                Dim oFound As Dictionary(Of String, Object) = ContentsFindNode(oDict("children"), sNodeKey)
                If oFound IsNot Nothing Then Return oFound
            End If
        Next

        Return Nothing
    End Function

    Private Function ContentsRemoveNode(ByVal children As Object, ByVal sNodeKey As String) As Dictionary(Of String, Object)
        'Find and remove a node by key, returns the removed dict or Nothing if not found
        Dim oChildren As ArrayList = TryCast(children, ArrayList)
        If oChildren Is Nothing Then Return Nothing

        ' Removes a single occurrence, searching each list from its end. Any other nodes with the
        ' same key stay in the tree.
        For i As Integer = oChildren.Count - 1 To 0 Step -1
            Dim oItem As Dictionary(Of String, Object) = TryCast(oChildren(i), Dictionary(Of String, Object))
            If oItem Is Nothing Then Continue For

            If oItem.ContainsKey("key") = True AndAlso LCase("" & oItem("key")) = sNodeKey Then
                oChildren.RemoveAt(i)
                Return oItem
            End If

            If oItem.ContainsKey("children") = True Then
                Dim oFound As Dictionary(Of String, Object) = ContentsRemoveNode(oItem("children"), sNodeKey)
                If oFound IsNot Nothing Then Return oFound
            End If
        Next

        Return Nothing
    End Function

    Private Sub ContentsInsertAfter(ByVal children As Object, ByVal sFolderKey As String, ByVal sNewKey As String, ByVal newPage As Dictionary(Of String, Object), ByVal sAfterKey As String)
        'Insert newPage directly after the node with sAfterKey inside the folder with sFolderKey
        Dim oChildren As ArrayList = TryCast(children, ArrayList)
        If oChildren Is Nothing Then Exit Sub

        For Each oChild As Object In oChildren
            Dim oDict As Dictionary(Of String, Object) = TryCast(oChild, Dictionary(Of String, Object))
            If oDict Is Nothing Then Continue For

            If oDict.ContainsKey("key") = True AndAlso LCase("" & oDict("key")) = sFolderKey Then

                If oDict.ContainsKey("children") = False Then
                    ' A folder with no children list gets an empty one, so the insert below always
                    ' has a list to work on.
                    oDict("children") = New ArrayList()
                End If
                Dim oFolderChildren As ArrayList = TryCast(oDict("children"), ArrayList)
                If oFolderChildren Is Nothing Then Exit Sub

                'find position of the sAfterKey node
                Dim idx As Integer = oFolderChildren.Count 'default: append at end
                For i As Integer = 0 To oFolderChildren.Count - 1
                    Dim oExisting As Dictionary(Of String, Object) = TryCast(oFolderChildren(i), Dictionary(Of String, Object))
                    If oExisting IsNot Nothing AndAlso oExisting.ContainsKey("key") = True AndAlso LCase("" & oExisting("key")) = sAfterKey Then
                        ' The new page goes directly after the matched node, at i + 1.
                        idx = i + 1
                        Exit For
                    End If
                Next
                oFolderChildren.Insert(idx, newPage)
                Exit Sub

            ElseIf oDict.ContainsKey("children") = True Then
                ContentsInsertAfter(oDict("children"), sFolderKey, sNewKey, newPage, sAfterKey)
            End If
        Next
    End Sub

    Private Sub ContentsEnsureAfter(ByVal children As Object, ByVal sFolderKey As String, ByVal sNodeKey As String, ByVal sAfterKey As String)
        'Remove the node from its current location and re-insert it directly after sAfterKey in folder sFolderKey
        If ContentsFindNode(children, sFolderKey) Is Nothing Then Exit Sub
        Dim oNode As Dictionary(Of String, Object) = ContentsRemoveNode(children, sNodeKey)
        If oNode Is Nothing Then Exit Sub
        ContentsInsertAfter(children, sFolderKey, sNodeKey, oNode, sAfterKey)
    End Sub

#End Region

End Module
