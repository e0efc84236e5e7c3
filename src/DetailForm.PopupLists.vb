' These page methods answer AJAX popup requests. The two list methods write a JSON object whose
' "data" array holds [id, name] pairs, and ApproveMove writes a plain result string. Each method
' opens its own database connection through _Misc.opendb, using the root and project name from the
' request. It runs queries through late-bound connection, command and reader objects, closes them,
' then clears the response, writes it and ends it. The desk list changes its query and filters by
' form type, while ApproveMove validates a move request before reassigning the desk, recording the
' approval, notifying the employee and clearing bookings on the new desk.
#Region "Imports"
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Drawing
Imports System.Drawing.Imaging
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Text.RegularExpressions
#End Region

Partial Public Class DetailForm
    Inherits System.Web.UI.Page

#Region "Ajax Functions"

#Region "Popup Requests"

#Region "dropdowns"

	''' <summary>
	''' Builds the desk picker for one floor. The query is set only when formtype is booking,
	''' employee or move, and formtype also decides which filters the read loop applies.
	''' </summary>
	Public Sub GetPopupDeskListJSON()

		Dim strSQL As String
		Dim returnstring As New StringBuilder
		Dim conn As Object
		Dim comm As Object
		Dim reader As Object
		Dim strRoot As String
		Dim strProjectName As String
		Dim strSearchString As String = ""
		Dim strdesk_id As String
		Dim strdeskname As String
		Dim liststring As String

		Dim bookingDeskUnAvailableList As New ArrayList
		Dim formType As String
		Dim intFloorID As String
		Dim blnShowDesk As Boolean
		
		Dim coworkerList As List(Of String) = New List(Of String)
		
		Dim starttime As DateTime
		Dim endtime As DateTime
		
		' get standard statements
		strRoot = _Misc.GetRoot_FromEngine(Request)
		strProjectName = Request.QueryString("projectname")
		formType = Request.QueryString("formtype")
		intFloorID = Request.QueryString("floorid")

		'start the connection
		_Misc.opendb(conn, strRoot, strProjectName)

		If formType = "booking" Then

			starttime = CDate(Request.QueryString("starttime"))
			endtime = CDate(Request.QueryString("endtime"))

			' The list passed in here is what the read loop checks with IndexOf to hide desks in
			' booking mode.
			GetBookingUnAvailableDesks(conn, endtime, starttime, bookingDeskUnAvailableList)

			strSearchString = "select desk_id, deskname, depts_can_book from [_Desks] where floor_id = @floorid"

		ElseIf formType = "employee" Then

			' get the list of desks that already have bookings
			comm = conn.CreateCommand
			' Every booking row's desk id is collected, with no time limit. In employee mode, a
			' desk with any booking is hidden even when no employee sits at it.
			comm.CommandText = "Select * from _Bookings"
			reader = comm.ExecuteReader
			Do While reader.Read

				' Prefixing "" turns a DBNull desk_id into an empty string, so the list holds
				' plain strings.
				coworkerList.Add("" & reader.item("desk_id"))

			Loop
			reader.Close()
			comm.Dispose()

			' The left join keeps desks that match no employee, or whose matched employee has a
			' null or empty Id. Only this query sorts by desk name.
			strSearchString = "SELECT _Desks.desk_id, _Desks.deskname, _Desks.depts_can_book FROM _Desks LEFT JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE (_Employees.Id IS NULL OR _Employees.Id = '') AND (_Desks.floor_id = @floorid) ORDER BY _Desks.deskname"

		ElseIf formType = "move" Then

			strSearchString = "select desk_id, deskname, depts_can_book from [_Desks] where floor_id = @floorid"
		End If

		' add parameters
		comm = conn.CreateCommand
		comm.CommandText = strSearchString
		' Booking and move modes share the same query text, and all three queries bind the floor
		' id as @floorid.
		comm.Parameters.AddWithValue("@floorid", intFloorID)

		' open the query and begin reading
		reader = comm.ExecuteReader
		returnstring.Append("{")
		returnstring.Append("""data"": [")

		While reader.Read

			strdesk_id = reader.Item("desk_id")

			blnShowDesk = True

			' hide desks that are already booked in the requested period
			If formType = "booking" And bookingDeskUnAvailableList.IndexOf(strdesk_id) > -1 Then
				blnShowDesk = False
			End If

			If formType = "employee" And coworkerList.IndexOf(strdesk_id) > -1 Then
				blnShowDesk = False
			End If

			' only show desk to which user has access
			If formType <> "employee" And formType <> "move" Then

				Dim depts_can_book As String = "" & reader.item("depts_can_book")

				' depts_can_book is a comma list, and "[all]" opens the desk to everyone.
				' Otherwise the session department for this project must equal one entry exactly.
				' For example, "HR,IT" passes "IT" but not "it", and "HR, IT" gives " IT", so "IT"
				' fails, because Split keeps spaces and the match is case-sensitive.
				If depts_can_book <> "[all]" And depts_can_book.Split(",").ToList.IndexOf(Page.Session(strProjectName & "_userdepartment")) = -1 Then
					blnShowDesk = False
				End If
			End If

			' if we have a match then add the row, else dont
			If blnShowDesk = True Then
				liststring = "["
				' JavaScriptStringEncode escapes quotes and backslashes, so desk ids and names
				' cannot break the hand-built JSON string.
				liststring += """" & HttpUtility.JavaScriptStringEncode(strdesk_id) & ""","
				liststring += """" & HttpUtility.JavaScriptStringEncode("" & reader.Item("deskname")) & """"
				liststring += "],"
				returnstring.Append(liststring)
			End If

		End While

		reader.Close()
		comm.Dispose()
		conn.Close()

		' Employee mode adds a last row with an empty id and the label -none-.
		If formType = "employee" Then
			liststring = "["
			liststring += """" & "" & ""","
			liststring += """" & "-none-" & """"
			liststring += "],"
			returnstring.Append(liststring)
		End If

		' Every row ends in a comma, and removing the last one keeps the array valid. With no
		' rows, the text ends in "[", nothing is removed, and the output is {"data": []}.
		If Microsoft.VisualBasic.Right(returnstring.ToString, 1) = "," Then
			returnstring.Length -= 1
		End If

		returnstring.Append("]")
		returnstring.Append("}")

		Response.Clear()
		Response.Write(returnstring.ToString)
		' Response.End stops page processing, so no page markup follows the JSON.
		Response.End()

	End Sub

	''' <summary>
	''' Lists every employee, desk or asset for a picker, without filtering. rectype is lowercased
	''' first, and any value other than employee or desk falls through to assets.
	''' </summary>
	Public Sub GetPopupRequestForListJSON()

		Dim strSQL As String
		Dim returnstring As New StringBuilder
		Dim conn As Object
		Dim comm As Object
		Dim reader As Object
		Dim strRoot As String
		Dim strProjectName As String
		Dim strSearchString As String = ""
		Dim strid As String
		Dim strname As String
		Dim liststring As String
		' get standard statements
		strRoot = _Misc.GetRoot_FromEngine(Request)
		strProjectName = Request.QueryString("projectname")
		Dim rectype As String = LCase(Request.QueryString("rectype"))

		' start the connection
		_Misc.opendb(conn, strRoot, strProjectName)

		If rectype = "employee" Then
			' The operator returned for this connection is placed between the name parts in SQL.
			' For example, firstname "Ann" and lastname "Lee" give the name "Ann Lee".
			Dim strnameconcat As String = _Misc.StrConcatOp(conn)
			strSearchString = "select id, firstname " & strnameconcat & " ' ' " & strnameconcat & " lastname as name from [_Employees]"
		ElseIf rectype = "desk" Then
			strSearchString = "select desk_id AS id, deskname as name from [_Desks]"
		Else
			strSearchString = "select asset_id as id, name from [_Assets]"
		End If

		' add parameters
		comm = conn.CreateCommand
		comm.CommandText = strSearchString

		' open the query and begin reading
		reader = comm.ExecuteReader
		returnstring.Append("{")
		returnstring.Append("""data"": [")

		While reader.Read

			strid = reader.Item("id")
			strname = "" & reader.item("name")

			liststring = "["
			liststring += """" & HttpUtility.JavaScriptStringEncode("" & strid) & ""","
			liststring += """" & HttpUtility.JavaScriptStringEncode(strname) & """"
			liststring += "],"
			returnstring.Append(liststring)

		End While

		reader.Close()
		comm.Dispose()
		conn.Close()

		' Unlike the desk list, the -none- row is added for every rectype, so the trailing-comma
		' trim below always removes exactly one comma.
		liststring = "["
		liststring += """" & "" & ""","
		liststring += """" & "-none-" & """"
		liststring += "],"

		returnstring.Append(liststring)

		If Microsoft.VisualBasic.Right(returnstring.ToString, 1) = "," Then
			returnstring.Length -= 1
		End If

		returnstring.Append("]")
		returnstring.Append("}")

		Response.Clear()
		Response.Write(returnstring.ToString)
		Response.End()

	End Sub

#End Region

#Region "Move Requests"
	''' <summary>
	''' Approves one posted move request. On success it writes an empty string, and on a failed
	''' check it writes "Error: ...". A blank moveid returns before opening the database and writes
	''' nothing.
	''' </summary>
	Public Sub ApproveMove()

		Dim conn As Object
		Dim comm As Object
		Dim reader As Object
		Dim strRoot As String
		Dim strProjectName As String
		Dim strResponse As String = ""
		Dim strSQL As String

		' get standard values
		strRoot = _Misc.GetRoot_FromEngine(Request)
		strProjectName = Request.Form("projectname")

		' get specific values
		Dim strMoveID As String = Request.Form("moveid")
		Dim strNewDeskID As String
		Dim strApprovedBy_EmpID As String = ""
		Dim strOldDeskID As String
		Dim strEmpID As String

		If Trim(strMoveID) = "" Then
			Exit Sub
		End If

		'start the connection
		_Misc.opendb(conn, strRoot, strProjectName)

		' load the move request
		strSQL = "Select * from [_Moves] where move_id = @moveid"
		comm = conn.CreateCommand
		comm.CommandText = strSQL
		comm.Parameters.AddWithValue("@moveid", strMoveID)
		reader = comm.ExecuteReader
		' An unknown move_id skips all checks and updates and writes an empty response, the same
		' as success.
		If reader.Read = True Then

			strEmpID = "" & reader.Item("employee_id")
			strNewDeskID = "" & reader.Item("desk_id")

			' make sure user can manage the request
			If Not CanManageMove(strProjectName, strEmpID, conn) Then
				strResponse = "Error: Access Denied"

			' if move is already complete then error
			ElseIf LCase(Trim("" & reader.Item("status"))) = "complete" Then
				strResponse = "Error: This move has already been completed."

			' check the new desk exists
			ElseIf _Asset.GetDeskNameFromID(conn, strNewDeskID) = "" Then
				strResponse = "Error: Desk not found"

			' check employee exists
			ElseIf Trim(strEmpID) = "" OrElse Not _RecycleBin.RecordExists(conn, "_Employees", "id", strEmpID) Then
				strResponse = "Error: Employee not found"
			End If

			' get old desk id
			strOldDeskID = GetEmpOldDesk_ID(conn, strEmpID)

			If strResponse = "" Then
				' process move
				AssignMoveDesk(strProjectName, conn, strEmpID, strNewDeskID, strOldDeskID)

				' The approver is the employee matched to this project's session username.
				strApprovedBy_EmpID = _Employee.GetEmpIDFromUsername(Session(strProjectName & "_username"), conn)

				' update the request
				strSQL = "update [_Moves] set "
				strSQL += "[approvedby_id] = @approvedby_id, "
				strSQL += "[olddesk_id] = @olddesk_id, "
				strSQL += "[status] = 'complete' "
				strSQL += "where [move_id] = @moveid"
				comm = conn.CreateCommand
				comm.CommandText = strSQL
				comm.Parameters.AddWithValue("@approvedby_id", strApprovedBy_EmpID)
				comm.Parameters.AddWithValue("@olddesk_id", strOldDeskID)
				comm.Parameters.AddWithValue("@moveid", strMoveID)
				comm.ExecuteNonQuery()
				comm.Dispose()

				Dim deskname As String = _Asset.GetDeskNameFromID(conn, strNewDeskID)

				' alert employee
				_Misc.CreateNotification(strProjectName, conn, Session, strEmpID, "move_approved", "Move Approved", "Your move request to " & deskname & " has been approved" & MoveDeciderSuffix(strProjectName, conn) & ".", "employee", strEmpID)

				' delete any bookings for the newly assigned desk
				strSQL = "delete from [_Bookings] where desk_id = @deskid"
				comm = conn.CreateCommand
				comm.CommandText = strSQL
				comm.Parameters.AddWithValue("@deskid", strNewDeskID)
				comm.ExecuteNonQuery()
				comm.Dispose()
			End If
		End If

		' The move reader stays open through all the updates above and is closed only here.
		reader.Close()
		comm.Dispose()
		conn.Close()

		Response.Clear()
		Response.Write(strResponse)
		Response.End()

	End Sub

#End Region


#End Region

#End Region
End Class
