' Builds the HTML for every desk panel on one floor plan and assigns employees to desks.
' GetPanels_Desk first gathers the panel theme fields, the hotdesk department lists,
' employee-to-desk pairs, service request ids and counts of future bookings. It then reads each
' desk row and emits a div whose attributes (id, empid, canbook, data-bookable, req,
' data-futurebookings) carry that state to the page. GetEmpIDArray fills two lists kept in step by
' index, which GetPanels_Desk searches by desk id. AssignDesk checks permission before opening a
' connection, updates the employee row and sends a notification.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Text.RegularExpressions
Imports System.Math
Partial Public Class AjaxAction
	Inherits System.Web.UI.Page

	''' <summary>
	''' Returns the panel template followed by one div per desk on the floor. cn must already be
	''' open and is left open. NoCache is appended unchanged to every image URL.
	''' </summary>
	Public Function GetPanels_Desk(ByVal sProjectName As String, ByVal sRootPath As String, ByVal cn As Object, ByVal sFloorID As String, ByVal iFloorScale As Double, ByVal NoCache As String) As String

		Dim sb As New StringBuilder, cmd As Object, rs As Object, sSQL As String, sDeskID As String = "", sDeskName As String, sTeamID As String
		Dim rs2 As Object, cmd2 As Object, sClass As String
		Dim sEmpIDArray As New ArrayList
		Dim sEmpDeskIDArray As New ArrayList
		Dim bCanBook As Boolean = True
		Dim sEmpID As String = ""
		Dim sExtraPhotoCSS As String = ""
		Dim nPos As Integer
		Dim sPanelFields As New ArrayList
		Dim sPanelFieldLocations As New ArrayList
		Dim sPanelFieldFormatting As New ArrayList
		Dim sPanelFieldValues As New ArrayList
		Dim bShowPanelLabels As Boolean = False
		Dim sPanelIDArray As New List(Of String)
		Dim sDeptsCanBookArray As New List(Of String)
		Dim sDeskPhoto As String = ""
		Dim sDeskInfo As String
		Dim bHasDeskPhoto As Boolean = False
		Dim sPhotoPath As String
		Dim sPanelStyle As String = ""
		Dim sRequestRecIDs As New List(Of String)
		Dim sTotalRequests As Integer
		Dim sDeptsCanBook As String
		Dim sDeskIcon As String = "desk.svg"
		Dim bHasHotdesking As Boolean

		' Settings values f to j pick an alternate icon. Any other value, including empty, keeps
		' desk.svg.
		Select Case LCase(Trim("" & Session(sProjectName & "_Settings").deskicon))
			Case "f"
				sDeskIcon = "desk-f.svg"
			Case "g"
				sDeskIcon = "desk-g.svg"
			Case "h"
				sDeskIcon = "desk-h.svg"
			Case "i"
				sDeskIcon = "desk-i.svg"
			Case "j"
				sDeskIcon = "desk-j.svg"
		End Select

		Call _Asset.GetPanelThemeFields("", "desk", sRootPath, sProjectName, sPanelFields, sPanelFieldValues, sPanelFieldFormatting, cn, Me.Page, sPanelFieldLocations, bShowPanelLabels)

		' When the theme includes a picture field, every panel gets an img tag, either a desk
		' photo or the icon.
		If sPanelFields.IndexOf("picture") > -1 Then bHasDeskPhoto = True

		sb.Append(_Asset.GetPanelTemplate("deskpanel", sPanelFields, cn, sDeskIcon, sPanelFieldLocations, bShowPanelLabels))

		Dim sDataPanelFields As ArrayList = _Asset.GetPanelClassFields("desk", cn)
		' The code reads sPanelIDArray and sDeptsCanBookArray as parallel lists. A desk id found
		' at index n in the first takes its team id from index n of the second.
		Call GetPanel_IDList(sProjectName, cn, sFloorID, sPanelIDArray, sDeptsCanBookArray, "desk")

		Call GetEmpIDArray(cn, sFloorID, sEmpIDArray, sEmpDeskIDArray)
		Call GetRequestRecIDs(cn, sRequestRecIDs)

		Dim bookingByDesk As New Dictionary(Of String, Integer)
		Try
			Dim bcmd = cn.CreateCommand
			' Counts bookings per desk that have not ended yet, comparing EndTime with the current
			' project time as "yyyy-MM-dd HH:mm:ss". If the query fails, the dictionary stays empty
			' and no panel gets data-futurebookings.
			bcmd.CommandText = "SELECT b.desk_id, COUNT(*) AS cnt FROM _Bookings b INNER JOIN _Desks d ON b.desk_id = d.desk_id WHERE d.floor_id = @fid AND b.EndTime >= @now GROUP BY b.desk_id"
			bcmd.Parameters.AddWithValue("@fid", sFloorID)
			bcmd.Parameters.AddWithValue("@now", TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, _Misc.GetProjectTimeZone(sProjectName, Session)).ToString("yyyy-MM-dd HH:mm:ss"))
			Dim brs = bcmd.ExecuteReader
			Do While brs.Read
				' The key is turned into a string so it matches sDeskID, which is read the same
				' way from _Desks.
				bookingByDesk("" & brs("desk_id")) = CInt(brs("cnt"))
			Loop
			brs.Close()
			bcmd.Dispose()
		Catch
		End Try

		sSQL = "SELECT * FROM _Desks WHERE floor_id = @floorid"
		cmd = cn.CreateCommand
		cmd.CommandText = sSQL
		cmd.Parameters.AddWithValue("@floorid", sFloorID)
		rs = cmd.ExecuteReader
		Do While rs.Read

			' Values and formatting are overwritten for each row, so nothing carries over between
			' desks. Each non-picture field name must also be a column of _Desks for rs.Item to
			' find it.
			For i = 0 To sPanelFields.Count - 1
				If LCase(sPanelFields(i)) <> "picture" Then
					sPanelFieldValues(i) = DecodeStoredPanelValue("" & rs.Item(sPanelFields(i)))
					sPanelFieldFormatting(i) = "canedit"
				End If
			Next

			sDeskName = "" & rs.Item("deskname")
			sDeskID = "" & rs.Item("desk_id")
			sDeptsCanBook = "" & rs.item("depts_can_book")
			nPos = sPanelIDArray.IndexOf(sDeskID)
			If nPos = -1 Then
				bHasHotdesking = False
				sTeamID = ""
			Else
				bHasHotdesking = True
				sTeamID = sDeptsCanBookArray(nPos)
			End If

			' sClass is assigned nowhere else before this point in the loop, so the class string
			' built below starts from what this call leaves in it.
			Call GetPanelStyles("deskpanel", sDataPanelFields, sClass, sPanelStyle, rs, bHasHotdesking, sDeskID, sTeamID, iFloorScale, bHasDeskPhoto)
			If bHasDeskPhoto = True Then
				' The file name is taken from the desk id. For example, desk 42 looks for
				' images/desk42.png under the project folder and falls back to the engine icon
				' when that file is absent.
				sPhotoPath = "desk" & rs.item("desk_id") & ".png"
				If IO.File.Exists(sRootPath & sProjectName & "\images\" & sPhotoPath) Then
					sDeskPhoto = "src=" & Chr(34) & "images/" & sPhotoPath & NoCache & Chr(34)
				Else
					sDeskPhoto = "src=" & Chr(34) & "../_engine/images/" & sDeskIcon & NoCache & Chr(34)
				End If
			End If

			sEmpID = ""
			' IndexOf returns the first match, so if two employees share a desk, only the first
			' one read is shown.
			nPos = sEmpDeskIDArray.IndexOf(sDeskID)
			If nPos > -1 Then
				sClass = sClass & " deskassigned"
				sEmpID = sEmpIDArray(nPos)
			End If
			sDeskInfo = ""
			' An occupied desk always shows the icon instead of its photo and always gets canbook
			' false, whatever the user's permissions.
			If sEmpID <> "" Then
				If bHasDeskPhoto = True Then sDeskPhoto = "src=" & Chr(34) & "../_engine/images/" & sDeskIcon & NoCache & Chr(34)
				For i = 0 To sPanelFields.Count - 1
					If LCase(sPanelFields(i)) <> "picture" Then
						Dim labelHtml As String = ""

						' The bounds check lets sPanelFieldLocations be shorter than sPanelFields.
						' A field with no matching entry simply gets no label.
						If i < sPanelFieldLocations.Count AndAlso sPanelFieldLocations(i) Then
							labelHtml = "<span class=" & Chr(34) & "ThemeFieldLabel" & Chr(34) & ">" & HttpUtility.HtmlEncode(sPanelFields(i)) & ":</span> "
						End If

						sDeskInfo = sDeskInfo & "<span f='" & HttpUtility.HtmlAttributeEncode(sPanelFields(i)) & "' class='" & HttpUtility.HtmlAttributeEncode(sPanelFieldFormatting(i)) & "'>" & labelHtml & HttpUtility.HtmlEncode(sPanelFieldValues(i)) & "</span>" & If(bShowPanelLabels = True, "<br>", " ")
					End If
				Next
				bCanBook = False
			Else
				' is current user allowed to book an employee in? (true if they have the permission)
				bCanBook = Session(sProjectName & "_Permissions").Can_Book

				' if we made it here, the currently logged in user is able to book employees in. Now we just need to know
				' 1.) if the employee that will be booked in can be booked in this desk, and 2.) is this particular desk a hotdesk for the particular department
				If bCanBook = True Then

					' "[all]" admits every department and an empty value admits none. Any other
					' value is an exact comma-separated match against the user's department. For
					' example, "Sales,HR" admits "HR", but "Sales, HR" does not, because the split
					' keeps the leading space.
					If sDeptsCanBook = "[all]" Then
						bCanBook = True
					ElseIf sDeptsCanBook = "" Then
						bCanBook = False
					ElseIf sDeptsCanBook <> "" Then
						bCanBook = False
						If sDeptsCanBook.Split(","c).ToList.IndexOf(Me.Page.Session(sProjectName & "_userdepartment")) > -1 Then bCanBook = True
					End If

				End If

				For assignPanelCount = 0 To sPanelFields.Count - 1
					If LCase(sPanelFields(assignPanelCount)) <> "picture" Then
						Dim labelHtml As String = ""

						If assignPanelCount < sPanelFieldLocations.Count AndAlso sPanelFieldLocations(assignPanelCount) Then
							labelHtml = "<span class=" & Chr(34) & "ThemeFieldLabel" & Chr(34) & ">" & HttpUtility.HtmlEncode(sPanelFields(assignPanelCount)) & ":</span> "
						End If

						sDeskInfo = sDeskInfo & "<span f='" & HttpUtility.HtmlAttributeEncode(sPanelFields(assignPanelCount)) & "' class='" & HttpUtility.HtmlAttributeEncode(sPanelFieldFormatting(assignPanelCount)) & "'>" & labelHtml & HttpUtility.HtmlEncode(sPanelFieldValues(assignPanelCount)) & "</span>" & If(bShowPanelLabels = True, "<br>", " ")
					End If
				Next
			End If

			'  how many requests for this desk are there?
			'  create a div with the request string
			' Counts the request entries for this desk ("desk_" and its id). A non-zero count
			' appears as req only for users who may manage service requests.
			sTotalRequests = sRequestRecIDs.Where(Function(str)
													Return String.Equals(str, "desk_" & sDeskID, StringComparison.OrdinalIgnoreCase)
												End Function).Count()

			sb.Append("<div")
			sb.Append(" id ='" & HttpUtility.HtmlAttributeEncode(sDeskID) & "'")
			' only show the request badge if there are requests AND if the currently logged in user has permission to manage requests
			If sTotalRequests > 0 And Session(sProjectName & "_Permissions").Manage_Service_Requests = True Then
				sb.Append(" req='" & sTotalRequests & "'")
			End If

			sb.Append(" name ='" & HttpUtility.HtmlAttributeEncode(sDeskName) & "'")
			sb.Append(" style='" & HttpUtility.HtmlAttributeEncode(sPanelStyle) & "'")
			If sEmpID <> "" Then sb.Append(" empid='" & HttpUtility.HtmlAttributeEncode(sEmpID) & "'")
			sb.Append(" canbook='" & bCanBook.ToString.ToLower & "'")

			' Unlike canbook, this ignores the user's permission and department. It is true for
			' any unoccupied desk with a non-empty depts_can_book value.
			Dim isBookable As Boolean = (sDeptsCanBook <> "" AndAlso sEmpID = "")
			sb.Append(" data-bookable='" & isBookable.ToString.ToLower & "'")

			Dim iBookingCount As Integer = 0
			If bookingByDesk.ContainsKey(sDeskID) Then iBookingCount = bookingByDesk(sDeskID)
			' Desks with no unfinished bookings, or a failed count query, omit the attribute
			' rather than writing zero.
			If iBookingCount > 0 Then
				sb.Append(" data-futurebookings='" & iBookingCount & "'")
			End If

			sb.Append(" class=" & Chr(34) & HttpUtility.HtmlAttributeEncode(sClass) & Chr(34))
			sb.Append(" title='" & HttpUtility.HtmlAttributeEncode(sDeskName) & "'")
			' The attribute is written only when the column holds text, so the page can tell a
			' custom click target from the default one.
			If "" & rs.Item("CustomClickURL") <> "" Then sb.Append(" customclickurl=""" & HttpUtility.HtmlAttributeEncode("" & rs.Item("CustomClickURL")) & """")
			sb.Append(">")
			If bHasDeskPhoto = True Then sb.Append("<img " & sDeskPhoto & " " & sExtraPhotoCSS & " />")
			sb.Append(sDeskInfo)
			sb.Append("</div>")


		Loop
		rs.Close()
		cmd.Dispose()

		' If the floor has no desk rows, the result is only the panel template.
		GetPanels_Desk = sb.ToString


	End Function

	''' <summary>
	''' Appends one entry to each list per employee on the floor, so index i in both lists describes
	''' the same employee. Employees whose desk_id is null add an empty desk id.
	''' </summary>
	Sub GetEmpIDArray(ByVal cn As Object, ByVal sFloorID As String, ByRef sEmpIDArray As ArrayList, ByRef sEmpDeskIDArray As ArrayList)
		Dim sSQL As String, cmd As Object, rs As Object
		sSQL = "SELECT id, desk_id FROM _Employees WHERE floor_id = @floorid"
		cmd = cn.CreateCommand
		cmd.CommandText = sSQL
		cmd.Parameters.AddWithValue("@floorid", sFloorID)
		rs = cmd.ExecuteReader
		Do While rs.Read
			sEmpIDArray.Add("" & rs.Item("id"))
			sEmpDeskIDArray.Add("" & rs.Item("desk_id"))
		Loop
		rs.Close()
		cmd.Dispose()
	End Sub

	''' <summary>
	''' Reads the project, desk and employee from the posted form. The permission check runs before
	''' the database is opened, so a refused request never opens a connection. The connection is
	''' opened before the Try, and the Finally closes it even when the update or notification
	''' throws.
	''' </summary>
	Sub AssignDesk()

		Dim cn As Object
		Dim cmd As Object
		Dim sSQL As String
		Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
		Dim sProjectName As String = Request.Form("projectname")

		If RequireManagePermission(sProjectName) = False Then
			Exit Sub
		End If

		Dim sDeskID As String = Request.Form("deskid")
		Dim sEmpID As String = Request.Form("empid")
		Call _Misc.opendb(cn, sRoot, sProjectName)
		Try

		sSQL = "UPDATE [_employees] SET [desk_id] = @deskid WHERE [id] = @empid"
		cmd = cn.CreateCommand
		cmd.CommandText = sSQL
		cmd.Parameters.AddWithValue("@deskid", sDeskID)
		cmd.Parameters.AddWithValue("@empid", sEmpID)
		cmd.ExecuteNonQuery()
		cmd.Dispose()

		' The desk name is looked up after the update on the same connection. With a desk named
		' D12, the notification reads "You have been assigned to D12".
		Dim sDeskName As String = _Asset.GetDeskNameFromID(cn, sDeskID)
		_Misc.CreateNotification(sProjectName, cn, Session, sEmpID, "desk_changed", "Desk Assignment Changed", "You have been assigned to " & sDeskName, "employee", sEmpID)
		Finally
			cn.Close()
		End Try
	End Sub

End Class
