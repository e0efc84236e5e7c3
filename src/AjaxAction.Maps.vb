Imports System.Web

Partial Public Class AjaxAction
Inherits System.Web.UI.Page

	''' <summary>
	''' Deletes a floor or map in a fixed order. It reads the name while the row still exists, moves
	''' the row to the recycle bin, deletes it, detaches employees, assets and desks from it, and
	''' logs the action.
	''' </summary>
	Public Sub DeleteFloor()
		Dim db As Object
		Dim root As String = _Misc.GetRoot_FromEngine(Request)
		Dim ProjectName As String = Request.Form("projectname")

		' This check, the lock check and the blank-ID check all exit without writing a response,
		' so nothing is changed.
		If RequireManagePermission(ProjectName) = False Then Exit Sub

		Dim sql, responseText, FloorId As String
		Dim Reader As Object
		Dim cmd As Object

		Dim TypeOfDeletion As String = Request.Form("type") 'floor or map
		Dim FloorName As String = ""

		FloorId = Request.Form("floorid")

		'Make sure account isn't locked
		If _Misc.GetLockMsg(root, ProjectName) <> "" Then Exit Sub
		If Trim(FloorId) = "" Then Exit Sub

		'Get Floor Info
		_Misc.opendb(db, root, ProjectName)

		'Get the floor name for activity recording
		If TypeOfDeletion = "floor" Or TypeOfDeletion = "map" Then
			' Any type other than "floor" or "map" skips this lookup, so FloorName stays "" but
			' the floor is still deleted.
			sql = "Select * from [_floors] where [floor_id] = @floorid"
			cmd = db.CreateCommand
			cmd.Parameters.AddWithValue("@floorid", FloorId)
			cmd.CommandText = sql
			Reader = cmd.ExecuteReader
			' If several rows share the ID, the loop keeps the last row's name. If there is no
			' row, the name stays "".
			While Reader.Read
				FloorName = "" & Reader.Item("floorname")
				Dim MapUrl As String = "" & Reader.Item("floorurl")
			End While
			Reader.Close()
			cmd.Dispose()
		End If

		'Move floor to recycle bin
		_RecycleBin.MoveToRecycleBin(root, ProjectName, "floor", FloorId, db, Request, Session)

		'Delete floor from db
		sql = "DELETE FROM [_floors] WHERE [floor_id] = @floorid"
		' The delete runs only after MoveToRecycleBin has been called with the same ID on the same
		' connection.
		cmd = db.CreateCommand
		cmd.Parameters.AddWithValue("@floorid", FloorId)
		cmd.CommandText = sql
		cmd.ExecuteNonQuery()
		cmd.Dispose()

		'Update Employees table, removing FloorID
		sql = "UPDATE [_Employees] SET [floor_id] = '-1' WHERE [floor_id]=@floorid"
		' Employees that pointed at the deleted ID are set to '-1', so no row still references a
		' floor that is gone.
		cmd = db.CreateCommand
		cmd.Parameters.AddWithValue("@floorid", FloorId)
		cmd.CommandText = sql
		cmd.ExecuteNonQuery()
		cmd.Dispose()

		'Update Assets table, removing FloorID
		sql = "UPDATE [_Assets] SET [floor_id] = '-1' WHERE [floor_id]=@floorid"
		cmd = db.CreateCommand
		cmd.Parameters.AddWithValue("@floorid", FloorId)
		cmd.CommandText = sql
		cmd.ExecuteNonQuery()
		cmd.Dispose()

		'Update Desks table, removing FloorID
		sql = "UPDATE [_Desks] SET [floor_id] = '-1' WHERE [floor_id]=@floorid"
		cmd = db.CreateCommand
		cmd.Parameters.AddWithValue("@floorid", FloorId)
		cmd.CommandText = sql
		cmd.ExecuteNonQuery()
		cmd.Dispose()

		cmd.Dispose()

		' Only the exact type "floor" is logged as a floorplan. Every other type, including blank,
		' is logged as a map.
		If TypeOfDeletion = "floor" Then
			_Misc.RecordAction(ProjectName, db, "Delete Floorplan", "Deleted Floorplan: '" & FloorName & "'", Request, Session)
		Else
			_Misc.RecordAction(ProjectName, db, "Delete Map", "Deleted Map: '" & FloorName & "'", Request, Session)
		End If

		db.Close()

		Response.Clear()
		Response.Write("")
		Response.End()

	End Sub

	''' <summary>
	''' Writes the raw value of the "mapkey" property row. If that row is missing, the response is
	''' empty.
	''' </summary>
	Public Sub GetMapKey()
		'Set up variables
		Dim root As String = _Misc.GetRoot_FromEngine(Request)
		Dim ProjectName As String = Request.Form("projectname")
		Dim sql As String = ""
		Dim responseText As String = ""
		Dim Reader As Object
		Dim db As Object
		Dim cmd As Object

		'Open employee database
		_Misc.opendb(db, root, ProjectName)

		'First, get map key from properties table
		sql = "Select * from [_Properties] where [property]=@property"
		cmd = db.CreateCommand
		cmd.Parameters.AddWithValue("@property", "mapkey")
		cmd.CommandText = sql
		Reader = cmd.ExecuteReader
		' Only the first matching property row is used.
		If Reader.Read = True Then
			responseText = Reader.Item("value")
		End If
		Reader.Close()
		cmd.Dispose()

		'Close employee database
		db.Close()

		'Done	
		Response.Clear()
		Response.Write(responseText)
		Response.End()

	End Sub

	''' <summary>
	''' Writes "maptype,zoom,latitude,longitude,floorname". Each bad value falls back to a default.
	''' For example, MapType "Satellite", MapZoom "x" and MapLatLng "1,2,3" give
	''' "satellite,4,48.459845,-123.353611," followed by the name.
	''' </summary>
	Public Sub GetMapSettings()
		'Set up variables
		Dim root As String = _Misc.GetRoot_FromEngine(Request)
		Dim ProjectName As String = Request.Form("projectname")
		Dim sql As String
		Dim mapid As String
		Dim responseText As String
		Dim zoomlvl As String
		Dim maptype As String
		Dim maplatlng As String
		Dim latitude As String = ""
		Dim longitude As String = ""
		Dim Reader As Object
		Dim db As Object
		Dim cmd As Object
		Dim EmpRs As Object

		'Open employee database
		_Misc.opendb(db, root, ProjectName)

		'Get FloorID
		mapid = Request.Form("mapid")

		'Prepare the record set
		sql = "SELECT * FROM [_Floors] WHERE [floor_id] = @mapid"
		cmd = db.CreateCommand
		cmd.CommandText = sql
		cmd.Parameters.AddWithValue("@mapid", mapid)
		Reader = cmd.ExecuteReader

		If Reader.Read = True Then
			responseText = "" & Reader.Item("floorname")
			maptype = LCase("" & Reader.Item("MapType"))
			If maptype <> "roadmap" And maptype <> "satellite" And maptype <> "hybrid" And maptype <> "terrain" Then maptype = "roadmap"
			zoomlvl = "" & Reader.Item("MapZoom")
			If IsNumeric(zoomlvl) = False Then zoomlvl = "4"
			' The string is compared with numbers through implicit conversion. This runs only
			' after IsNumeric has passed, and it keeps 0 through 50 inclusive.
			If zoomlvl < 0 Or zoomlvl > 50 Then zoomlvl = "4"
			maplatlng = "" & Reader.Item("MapLatLng")
			If Trim(maplatlng) <> "" Then
				Dim words As String() = maplatlng.Split(New Char() {","c})
				' The value must split into exactly two parts. Otherwise both coordinates stay ""
				' and take the defaults below.
				If words.Count = 2 Then
					latitude = words(0)
					longitude = words(1)
				End If
			End If
			If IsNumeric(latitude) = False Then latitude = "48.459845"
			If IsNumeric(longitude) = False Then longitude = "-123.353611"
			' The floor name goes last, so any commas in it come after the four fixed fields.
			responseText = maptype & "," & zoomlvl & "," & latitude & "," & longitude & "," & responseText
		Else
			responseText = "Error: Map not found."
		End If

		'Close the DB
		Reader.Close()
		cmd.Dispose()
		db.close()

		'Send it	
		Response.Clear()
		Response.Write(responseText)
		Response.End()
	End Sub

	''' <summary>
	''' Collects markers into one shared list and serializes it as a single JSON array.
	''' </summary>
	Public Sub GetMapMarkers()
		Dim root As String = _Misc.GetRoot_FromEngine(Request)
		Dim ProjectName As String = Request.Form("projectname")
		Dim db As Object
		Dim mapid As String

		Dim serializer As New Script.Serialization.JavaScriptSerializer()
		Dim items As New List(Of Object)
		mapid = Request.Form("mapid")
		_Misc.opendb(db, root, ProjectName)

		' When the session check fails, the connection is closed and nothing is written;
		' Response.End is not called.
		If _Misc.SessionOK(root, ProjectName, Page) = True Then
			' The no-cache value is read once and passed to every marker helper.
			Dim sNoCache As String = _Employee.GetNoCacheValue(db)
			' The helpers append in this order, so employees come first and assets last in the
			' array.
			GetMapMarkers_Employees(items, mapid, db, sNoCache, ProjectName, root)
			GetMapMarkers_Bookings(items, mapid, db, sNoCache, ProjectName, root)
			GetMapMarkers_Desks(items, mapid, db, sNoCache, ProjectName, root)
			GetMapMarkers_Assets(items, mapid, db, sNoCache, ProjectName, root)

			db.close()
			Response.Clear()
			Response.ContentType = "application/jsonp"
			Response.Write(serializer.Serialize(items))
			Response.End()
		Else
			db.close()
		End If
	End Sub

	Public Sub DeleteMarker()
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim MarkerId As String
        Dim db As Object
        Dim ProjectName As String = Request.Form("projectname")
        Dim MarkerType As String
        Dim DeleteFromDb As Boolean

        If RequireManagePermission(ProjectName) = False Then Exit Sub

        MarkerType = Request.Form("markertype")
        ' The form text is converted implicitly to Boolean and passed unchanged to whichever
        ' delete helper runs.
        DeleteFromDb = Request.Form("deletefromdb")
        MarkerId = Request.Form("markerid")
        If Trim(MarkerId) = "" Then Exit Sub

        _Misc.opendb(db, root, ProjectName)

        ' A marker type that matches none of these deletes nothing but still returns an empty
        ' response.
        If LCase(MarkerType) = "employee" Or LCase(MarkerType) = "stafflist" Then
            _Employee.DeleteEmp(root, ProjectName, MarkerId, db, Page, DeleteFromDb)
        ElseIf LCase(MarkerType) = "desk" Then
            _Asset.DeleteDesk(root, ProjectName, MarkerId, db, Page, DeleteFromDb)
        ElseIf LCase(MarkerType) = "asset" Then
            _Asset.DeleteAsset(root, ProjectName, MarkerId, db, Page, DeleteFromDb)
        End If

        db.Close()

        Response.Clear()
        Response.Write("")
        Response.End()

    End Sub


End Class
