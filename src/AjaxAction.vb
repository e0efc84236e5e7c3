' Handles map-editing requests: it saves marker positions posted as JSON into the employee, asset
' and desk tables, looks up the database type of a panel field, and logs which way a panel moved.
' SaveMapMarkers checks the manage permission and the project lock, opens its own connection and
' runs one INSERT or UPDATE per marker. It replies with an empty body on success, or with "Error:
' " and the message. The other two methods take an open connection from the caller and use it
' late-bound, so the same code runs against SQLite or a server that has INFORMATION_SCHEMA.
Imports System.Data.Common
Imports System.DirectoryServices
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports Newtonsoft.Json

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns NVarChar unless a matching column is found and its type can be mapped.
    ''' </summary>
    Function GetPanelFieldDBType(sFieldName As String, sPanelType As String, cn As Object) As SqlDbType
        Dim sCmdText As String
        Dim oCmd, oRdr As Object
        Dim sItemType As String

        GetPanelFieldDBType = SqlDbType.NVarChar

        ' Any panel type other than the employee or asset spellings falls through to the desks
        ' table, so "room" would query _desks.
        If LCase(sPanelType) = "employee" Or LCase(sPanelType) = "employeepanel" Then
            sItemType = "_employees"
        Else
            If LCase(sPanelType) = "asset" Or LCase(sPanelType) = "assetpanel" Then
                sItemType = "_assets"
            Else
                sItemType = "_desks"
            End If
        End If
        If TypeOf cn Is SQLite.SQLiteConnection Then
            oCmd = cn.CreateCommand
            oCmd.CommandText = "PRAGMA table_info([" & sItemType & "])"

            oRdr = oCmd.ExecuteReader()
            While oRdr.Read
                If LCase(oRdr.item("name")) = LCase(sFieldName) Then
                    ' Prefixing "" turns a DBNull declared type into an empty string, so LCase
                    ' gets a string and the column keeps the NVarChar default.
                    Select Case LCase("" & oRdr.item("type"))
                        Case "real", "numeric"
                            GetPanelFieldDBType = SqlDbType.Float
                    End Select
                End If
            End While
            oRdr.Close()
            oCmd.Dispose()

        Else

            ' The table and column names are bound as parameters, so the lookup matches on the
            ' values sItemType and sFieldName hold.
            sCmdText = "SELECT DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS " &
                            "WHERE TABLE_NAME = @tblname AND COLUMN_NAME = @fldname"
            oCmd = cn.CreateCommand
            oCmd.CommandText = sCmdText
            oCmd.Parameters.AddWithValue("@tblname", sItemType)
            oCmd.Parameters.AddWithValue("@fldname", sFieldName)
            oRdr = oCmd.ExecuteReader()
            If oRdr.Read() = True Then
                Dim sSqlType As String
                sSqlType = LCase("" & oRdr.item("Data_Type"))
                Try
                    ' Parse ignores case, so "int" maps to SqlDbType.Int and "datetime" to
                    ' DateTime. "numeric" has no SqlDbType member and is caught below as Decimal.
                    ' Any other name without a member falls back to NVarChar.
                    GetPanelFieldDBType = [Enum].Parse(GetType(SqlDbType), sSqlType, True)
                Catch
                    If sSqlType = "numeric" Then
                        GetPanelFieldDBType = SqlDbType.Decimal
                    Else
                        GetPanelFieldDBType = SqlDbType.NVarChar
                    End If
                End Try
            End If
            oRdr.Close()
            oCmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' The posted JSON holds parallel arrays (recid, markertype, lat, lng, status, firstname,
    ''' lastname, empdeskid), and index i across them describes one marker. The loop count comes
    ''' from the recid array.
    ''' </summary>
    Sub SaveMapMarkers()
        Dim cn, cmd
        Dim sCmdText As String

        Dim sRoot, sProjectName As String
        Dim sMapid As String = ""
        Dim sRecId As String
        Dim sFloorid, y, x As String
        Dim i
        Dim RawJSONData As String
        Dim oJSData As Dictionary(Of String, Object)

        sRoot = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        If Not RequireManagePermission(sProjectName) Then Exit Sub
        sMapid = Request.Form("mapid")
        ' Reading the form unvalidated skips ASP.NET request validation, which would otherwise
        ' throw on markup-like characters inside the JSON.
        RawJSONData = Request.Unvalidated.Form("jsonMarkers")

        ' A non-empty lock message skips every write, and no response body is written.
        If GetLockMsg(sRoot, sProjectName) = "" Then

            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            oJSData = serializer.Deserialize(Of Dictionary(Of String, Object))(RawJSONData)

            opendb(cn, sRoot, sProjectName)

            Try

                For i = 0 To (oJSData.Item("recid").count - 1)

                    sRecId = oJSData.Item("recid")(i)

                    Dim sMarkerType As String

                    sMarkerType = oJSData.Item("markertype")(i)

                    y = oJSData.Item("lat")(i)
                    x = oJSData.Item("lng")(i)

                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
                        y = y.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                        x = x.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    End If

                    ' A deleted marker keeps its row; it is detached from every map by setting
                    ' floor_id to "-1". Because its status is not "new", it goes through the
                    ' UPDATE branch.
                    If oJSData.Item("status")(i) = "deleted" Then
                        sFloorid = "-1"
                    Else
                        sFloorid = sMapid
                    End If


                    cmd = cn.CreateCommand

                    If sMarkerType = "employee" Then
                        cmd.Parameters.AddWithValue("@firstname", oJSData.Item("firstname")(i))
                        cmd.Parameters.AddWithValue("@lastname", oJSData.Item("lastname")(i))
                        If oJSData.Item("status")(i) = "new" Then
                            sCmdText = "INSERT INTO [_Employees] ([id],[firstname],[lastname],[latitude],[longitude],[floor_id],[desk_id]) " &
                                "SELECT @id, @firstname, @lastname, @lat, @lng, @floorid, @deskid"
                        Else
                            sCmdText = "UPDATE [_Employees] SET [firstname] = @firstname, [lastname] = @lastname, [latitude] = @lat, [longitude] = @lng, [floor_id] = @floorid, [desk_id] = @deskid WHERE [id]=@id"
                        End If
                    Else
                        If sMarkerType = "asset" Then
                            ' Asset and desk names are both read from the "firstname" array.
                            cmd.Parameters.AddWithValue("@assetname", oJSData.Item("firstname")(i))
                            If oJSData.Item("status")(i) = "new" Then
                                sCmdText = "INSERT INTO [_Assets] ([asset_id],[name],[latitude],[longitude],[floor_id]) " &
                                "SELECT @id, @assetname, @lat, @lng, @floorid"
                            Else
                                sCmdText = "UPDATE [_Assets] SET [name] = @assetname, [latitude] = @lat, [longitude] = @lng, [floor_id] = @floorid WHERE [asset_id]=@id"
                            End If

                        Else
                            If sMarkerType = "desk" Then
                                cmd.Parameters.AddWithValue("@deskname", oJSData.Item("firstname")(i) & "")
                                If oJSData.Item("status")(i) = "new" Then
                                    ' New desks start with depts_can_book set to '[all]'.
                                    sCmdText = "INSERT INTO [_Desks] ([desk_id],[deskname],[latitude],[longitude],[floor_id],[depts_can_book]) " &
                                        "SELECT @id, @deskname, @lat, @lng, @floorid, '[all]'"
                                Else
                                    sCmdText = "UPDATE [_Desks] SET [deskname] = @deskname, [latitude] = @lat, [longitude] = @lng, [floor_id] = @floorid WHERE [desk_id]=@id"
                                End If
                            End If
                        End If
                    End If

                    ' These four parameters are shared by every statement; only employee
                    ' statements also use @deskid.
                    cmd.Parameters.AddWithValue("@id", sRecId)
                    cmd.Parameters.AddWithValue("@lat", Convert.ToDouble(y))
                    cmd.Parameters.AddWithValue("@lng", Convert.ToDouble(x))
                    cmd.Parameters.AddWithValue("@floorid", sFloorid)

                    If sMarkerType = "employee" Then
                        cmd.Parameters.AddWithValue("@deskid", oJSData.Item("empdeskid")(i))
                    End If

                    cmd.CommandText = sCmdText
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()

                Next

                ' There is no transaction. If one marker throws, the markers before it stay
                ' written and the ones after it are skipped.
                cn.Close()

            Catch ex As Exception
                ' Closing is wrapped in its own Try, so a failure while closing cannot replace the
                ' original error message sent to the client.
                Try
                    If cn IsNot Nothing Then
                        cn.Close()
                    End If
                Catch

                End Try
                Response.Clear()
                Response.Write("Error: " & ex.Message)
                Response.End()
                Exit Sub
            End Try

            Response.Clear()
            Response.Write("")
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Compares the new x/y with the stored left/top and logs the direction words; y grows
    ''' downward. Example: stored left 100, top 200 and new x=120, y=150 give " up right", which is
    ''' logged as "'Name' Moved  up right on " plus the floor name.
    ''' </summary>
    Sub RecordMovePanelAction(sProjectName As String, sID As String, x As Double, y As Double, sFloorid As String, sPanelType As String, sNameForLog As String, cn As Object)
        Dim sCmdText As String = ""
        Dim xOld As Double = 0
        Dim yOld As Double = 0
        Dim sActionType As String = ""
        Dim sLogMsg As String = ""

        Dim oCmd, oRdr

        ' Unlike GetPanelFieldDBType, this test is case-sensitive, and any other type does
        ' nothing.
        If sPanelType = "employee" Then
            sCmdText = "select [left],[top] from [_Employees] where id = @id"
            sActionType = "Employee Moved"
        Else
            If sPanelType = "asset" Then
                sCmdText = "select [left],[top] from [_Assets] where asset_id = @id"
                sActionType = "Asset Moved"
            Else
                If sPanelType = "desk" Then
                    sCmdText = "select [left],[top] from [_Desks] where desk_id = @id"
                    sActionType = "Desk Moved"
                End If
            End If
        End If
        If sCmdText <> "" Then

            oCmd = cn.CreateCommand
            oCmd.CommandText = sCmdText
            oCmd.Parameters.AddWithValue("@id", sID)
            oRdr = oCmd.ExecuteReader()
            If oRdr.Read() = True Then
                ' A NULL left or top keeps the stored value at 0, so any positive coordinate on
                ' that axis counts as a move right or down.
                If IsDBNull(oRdr.Item("left")) = False Then
                    xOld = oRdr.Item("left")
                End If
                If IsDBNull(oRdr.Item("top")) = False Then
                    yOld = oRdr.Item("top")
                End If
            End If
            oRdr.Close()
            oCmd.Dispose()

            If y < yOld Then
                sLogMsg = sLogMsg & " up"
            End If
            If y > yOld Then
                sLogMsg = sLogMsg & " down"
            End If
            If x < xOld Then
                sLogMsg = sLogMsg & " left"
            End If
            If x > xOld Then
                sLogMsg = sLogMsg & " right"
            End If

            ' If the position is unchanged, no direction words are added and nothing is logged.
            If sLogMsg <> "" Then
                sLogMsg = "'" & sNameForLog & "'" & " Moved " & sLogMsg
                sLogMsg = sLogMsg & " on " & GetFloorNameFromID(sFloorid, cn)
                RecordAction(sProjectName, cn, sActionType, sLogMsg, Request, Session)
            End If
        End If
    End Sub

End Class
