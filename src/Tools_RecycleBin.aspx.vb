''' <summary>
''' Serves the recycle bin page: it answers form-posted actions and also renders the table of
''' deleted items. Each request first checks the session and the View_Recycle_Bin permission, which
''' admins skip. It then opens one connection and runs the expiry purge with 30. The "action" field
''' selects restore, restore-all, purge or purge-all; each writes a short plain-text reply and ends
''' the response. With no matching action, the code fills the table body with at most 1000 rows; the
''' purge actions and Purge buttons are for admins only. The one connection is shared by every
''' helper call and is closed on each path before output.
''' </summary>
Public Class Tools_RecycleBin : Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		Dim cn As Object

		Dim rootdirectory As String = _Misc.GetRoot_FromEngine(Request)
		Dim projectname As String = Request.Form("projectname")

		If _Misc.SessionOK(rootdirectory, projectname, Page) = True Then

			' Appending "" turns a missing field into an empty string. An empty or unknown action
			' falls through to rendering the table.
			Dim action As String = LCase(Request.Form("action") & "")
			' Admin status comes only from the session's security group id matching "admin"
			' case-insensitively.
			Dim isAdmin As Boolean = (LCase("" & Session(projectname & "_securitygroupid")) = "admin")

			' --- Permission check ---
			If Not isAdmin AndAlso Session(projectname & "_Permissions").View_Recycle_Bin = False Then
				' Clear drops any buffered output so the denial text is the whole reply. No
				' connection is open yet on this path.
				Response.Clear()
				Response.Write("<p>Access Denied. User must have View_Recycle_Bin permission.</p>")
				Response.End()
				Exit Sub
			End If

			_Misc.opendb(cn, rootdirectory, projectname)

			' --- Auto-purge expired items on every page load ---
			_RecycleBin.PurgeExpiredItems(rootdirectory, projectname, cn, 30)

			' ============================================================
			'  ACTION: RESTORE single item
			' ============================================================
			If action = "restore" Then
				Dim recycleid As String = Request.Form("recycleid") & ""
				' An empty string from the helper means success; any other text is returned after
				' "ERROR: ".
				Dim result As String = _RecycleBin.RestoreFromRecycleBin(rootdirectory, projectname, recycleid, cn, Request, Session)
				cn.Close()
				Response.Clear()
				If result <> "" Then
					Response.Write("ERROR: " & result)
				Else
					Response.Write("OK")
				End If
				Response.End()
				Exit Sub

				' ============================================================
				'  ACTION: RESTORE ALL
				' ============================================================
			ElseIf action = "restoreall" Then
				Dim allItems As List(Of Dictionary(Of String, Object)) = _RecycleBin.GetRecycleBinItems(cn, 0)
				Dim restoredCount As Integer = 0
				Dim errorCount As Integer = 0
				' Each listed item is restored one at a time, and a failure is counted instead of
				' stopping the loop. For example, 8 successes and 2 failures reply "Restored 8
				' items. 2 items could not be restored."
				For Each ri As Dictionary(Of String, Object) In allItems
					Dim recid As String = "" & ri("recycle_id")
					Dim result As String = _RecycleBin.RestoreFromRecycleBin(rootdirectory, projectname, recid, cn, Request, Session)
					If result = "" Then
						restoredCount += 1
					Else
						errorCount += 1
					End If
				Next
				cn.Close()
				Response.Clear()
				If errorCount > 0 Then
					Response.Write("Restored " & restoredCount & " items. " & errorCount & " items could not be restored.")
				Else
					Response.Write("OK")
				End If
				Response.End()
				Exit Sub

				' ============================================================
				'  ACTION: PURGE single item
				' ============================================================
			ElseIf action = "purge" Then
				' The admin check is repeated on the server, whatever buttons were rendered.
				If Not isAdmin Then
					cn.Close()
					Response.Clear()
					Response.Write("ERROR: Only administrators can permanently delete items.")
					Response.End()
					Exit Sub
				End If
				Dim recycleid As String = Request.Form("recycleid") & ""
				_RecycleBin.PurgeFromRecycleBin(rootdirectory, projectname, recycleid, cn)
				cn.Close()
				Response.Clear()
				Response.Write("OK")
				Response.End()
				Exit Sub

				' ============================================================
				'  ACTION: EMPTY BIN (purge all)
				' ============================================================
			ElseIf action = "purgeall" Then
				If Not isAdmin Then
					cn.Close()
					Response.Clear()
					Response.Write("ERROR: Only administrators can empty the Recycle Bin.")
					Response.End()
					Exit Sub
				End If
				_RecycleBin.PurgeAllFromRecycleBin(rootdirectory, projectname, cn)
				' Only emptying the whole bin is recorded with RecordAction on this page.
				_Misc.RecordAction(projectname, cn, "Empty Recycle Bin", "Emptied the Recycle Bin", Request, Session)
				cn.Close()
				Response.Clear()
				Response.Write("OK")
				Response.End()
				Exit Sub

				' ============================================================
				'  ACTION: PAGE LOAD — Render the Recycle Bin table
				' ============================================================
			End If

			' The total is read separately because the list is capped at 1000. With 1500 items,
			' the table shows 1000 rows plus an info row reading "1000 most recent of 1500".
			Dim totalCount As Integer = _RecycleBin.GetRecycleBinCount(cn)
			Dim items As List(Of Dictionary(Of String, Object)) = _RecycleBin.GetRecycleBinItems(cn, 1000)
			cn.Close()

			' With nothing to list, the empty-state panel replaces the table and no rows are
			' built.
			If items.Count = 0 Then
				divRecycleBinEmpty.Style("display") = "block"
				divRecycleBinTable.Style("display") = "none"
				spanRestoreAll.Visible = False
				Exit Sub
			End If

			' Hide Empty Bin button for non-admins (Restore All still shows)
			If Not isAdmin Then
				spanEmptyBin.Visible = False
			End If

			' Build table rows
			Dim html As String = ""
			' Show info row if truncated
			If totalCount > items.Count Then
				html &= "<tr><td colspan='5' style='padding:10px;color:#888;font-style:italic;'>"
				html &= "Showing the " & items.Count & " most recent of " & totalCount & " items. "
				html &= "Restore All and Empty Recycle Bin include the items not shown."
				html &= "</td></tr>"
			End If
			For Each ri As Dictionary(Of String, Object) In items
				Dim entityType As String = "" & ri("entity_type")
				Dim entityName As String = "" & ri("entity_name")
				Dim deletedBy As String = "" & ri("deleted_by")
				Dim deletedDate As String = "" & ri("deleted_date")
				Dim recycleId As String = "" & ri("recycle_id")
				Dim displayDate As String = deletedDate
				Try
					' If the stored date fails to parse, the raw string is shown unchanged.
					displayDate = DateTime.Parse(deletedDate).ToString("MMM d, yyyy h:mm tt")
				Catch
				End Try

				Dim typeDisplay As String = entityType
				If entityType = "securitygroup" Then typeDisplay = "security group"
				' The raw entity type becomes a CSS class suffix such as rb-type-securitygroup,
				' while the label gets the spaced wording.
				Dim typeBadge As String = "<span class='rb-type-badge rb-type-" & entityType & "'>" & typeDisplay & "</span>"

				' Action buttons
				Dim actions As String = ""
				actions &= "<button class='btn btn-sm btn-outline-success' onclick=""RestoreRecycleBinItem('" & EscapeJs(recycleId) & "', '" & EscapeJs(entityName) & "')"" type='button'>Restore</button> "
				If isAdmin Then
					actions &= "<button class='btn btn-sm btn-outline-danger' onclick=""PurgeRecycleBinItem('" & EscapeJs(recycleId) & "', '" & EscapeJs(entityName) & "')"" type='button'>Purge</button>"
				End If

				html &= "<tr>"
				html &= "<td>" & typeBadge & "</td>"
				' Name and user are HTML-encoded because they are free text placed inside table
				' cells.
				html &= "<td>" & System.Web.HttpUtility.HtmlEncode(entityName) & "</td>"
				html &= "<td>" & System.Web.HttpUtility.HtmlEncode(deletedBy) & "</td>"
				html &= "<td>" & displayDate & "</td>"
				html &= "<td>" & actions & "</td>"
				html &= "</tr>"
			Next

			tbodyRecycleBin.InnerHtml = html

		End If

	End Sub

	''' <summary>
	''' Backslashes are escaped first so the escapes added for quotes are not doubled. The result is
	''' then attribute-encoded because it sits in a double-quoted onclick. For example, O'Brien
	''' becomes O\'Brien, which is then encoded for the attribute and decoded by the browser before
	''' the script runs. Nothing returns "".
	''' </summary>
	Private Function EscapeJs(ByVal s As String) As String
		If s Is Nothing Then Return ""
		Return System.Web.HttpUtility.HtmlAttributeEncode(s.Replace("\", "\\").Replace("'", "\'").Replace("""", "\"""))
	End Function

End Class
