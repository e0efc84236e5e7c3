' Builds floor-plan data for a page: lists of desks to highlight for a layer, the stored SQL
' behind a named layer, and the HTML for desk booking panels on one floor. Each routine takes a
' connection as a late-bound Object and runs its own commands, closing each reader before the next
' query starts. The booking window comes from the posted starttime and endtime form fields,
' falling back to the whole current day. That window goes to GetBookedDesks and
' GetBookedRecurDesks, which append to parallel lists with one entry per booking.
' GetPanel_IDArray_AssignedDesks merges those bookings with desks assigned to employees, while
' GetPanels_Booking turns them into one panel per booked desk.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports ObbeLia.Cashe_Update
Imports System.Web.ModelBinding
Imports ObbeLia.Core
Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Appends to sIDList each desk on the floor that is either assigned to an employee or booked
    ''' in the window, with a matching sClassList entry for the layer. Both lists are only appended
    ''' to, so they stay parallel if they start the same length.
    ''' </summary>
    Sub GetPanel_IDArray_AssignedDesks(ByVal cn As Object, ByRef sIDList As List(Of String), ByRef sClassList As List(Of String), sFloorID As String, sLayerName As String)
#Enable Warning IDE1006 ' Naming Styles
        Dim sSQL As String
        Dim dr, sqlCmd3

        ' Collects desk IDs from every employee row on all floors; the floor limit comes later,
        ' when the floor's desks are matched against this list.
        Dim sAssignedDeskIDs As New ArrayList
        sSQL = "SELECT Desk_id FROM  _Employees" & _
          " WHERE (NOT (Desk_id IS NULL)) AND (NOT (Desk_id = ''))"
        sqlCmd3 = cn.CreateCommand
        sqlCmd3.CommandText = sSQL
        dr = sqlCmd3.ExecuteReader
        While dr.Read
            sAssignedDeskIDs.Add(dr.Item("desk_id"))
        End While
        ' The reader is closed before GetPanel_BookedDesks runs its own queries on the same
        ' connection.
        dr.Close()
        sqlCmd3.Dispose()

        ' Adds the desks booked in the window, so a desk counts if it is assigned or booked.
        GetPanel_BookedDesks(sAssignedDeskIDs, cn, sFloorID)

        sSQL = "SELECT desk_id FROM _Desks" &
               " where _desks.floor_id = @floorid"
        sqlCmd3 = cn.CreateCommand
        sqlCmd3.CommandText = sSQL
        sqlCmd3.Parameters.AddWithValue("@floorid", sFloorID)
        dr = sqlCmd3.ExecuteReader
        Dim sAssignedDeskID As String
        While dr.Read
            sAssignedDeskID = dr.Item("desk_id")
            ' A desk assigned or booked several times appears several times in the lookup list,
            ' but it is added once per _Desks row.
            If sAssignedDeskIDs.IndexOf(sAssignedDeskID) > -1 Then
                'add it the collection of desks that are assigned
                sIDList.Add(sAssignedDeskID)
                ' For example, a layer named "Quiet Zone" gives the class "Quiet_Zone".
                sClassList.Add(sLayerName.Replace(" ", "_"))
            End If
        End While
        dr.Close()
        sqlCmd3.Dispose()
    End Sub
    ''' <summary>
    ''' Extends the caller's list in place; the other lists filled here are discarded when the
    ''' method returns.
    ''' </summary>
    Sub GetPanel_BookedDesks(ByRef sAssignedDeskIDs As ArrayList, cn As Object, sFloorID As String)
        Dim sDeskID As New List(Of String)
        Dim sDeskName As New List(Of String)
        Dim sGroup As New List(Of String)
        Dim sName As New List(Of String)
        Dim sEmpPanelPic As New List(Of String)
        Dim sBookingType As New List(Of String)
        Dim start As Date
        Dim finish As Date
        ' If either field is missing or not a date, the window runs from midnight to 23:59 of the
        ' current day.
        If Not (IsDate(Request.Form("starttime"))) Or Not (IsDate(Request.Form("endtime"))) Then
            start = Date.Now.Date
            finish = Date.Now.Date.AddHours(23).AddMinutes(59)
        Else
            start = Request.Form("starttime")
            finish = Request.Form("endtime")
        End If
        ' One-off and recurring bookings append to the same lists. The list passed here as
        ' sDeskName is in the position that GetPanels_Booking passes as sDeskID and matches
        ' against desk_id, so those entries are the ones added below.
        GetBookedDesks(cn, sFloorID, start, finish, sDeskID, sDeskName, sGroup, sName, sEmpPanelPic, sBookingType, Nothing)
        GetBookedRecurDesks(cn, sFloorID, start, finish, sDeskID, sDeskName, sGroup, sName, sEmpPanelPic, sBookingType, Nothing)
        Dim i As Integer
        For i = 0 To sDeskName.Count - 1
            sAssignedDeskIDs.Add(sDeskName(i))
        Next
    End Sub
    Function GetLayerSQL(cn As Object, sLayerName As String, sLayerType As String) As String
        Dim sLayerQuery As String
        Dim sqlCmd, dr

        Dim sSQL As String = ""
        Dim sWhere As String = ""

        sLayerQuery = "select * from [_Layers] where lower([layertype]) = lower(@layertype) and lower([layername]) = lower(@layername)"
        sqlCmd = cn.CreateCommand
        sqlCmd.CommandText = sLayerQuery
        sqlCmd.Parameters.AddWithValue("@layername", sLayerName)
        sqlCmd.Parameters.AddWithValue("@layertype", sLayerType)
        dr = sqlCmd.ExecuteReader
        If dr.Read = True Then
            ' Concatenating with an empty string turns a null layersql into an empty string, which
            ' the next check treats as no layer.
            sSQL = "" & dr.Item("layersql")
        End If
        dr.Close()
        sqlCmd.Dispose()
        If sSQL <> "" Then
            ' These comparisons are exact while the lookup was case-insensitive, so a type such as
            ' "Desk" finds its row but reaches AddSqlFilter with an empty sWhere.
            If sLayerType = "asset" Then
                sWhere = " where _assets.floor_id = @floorid"
            ElseIf sLayerType = "desk" Then
                sWhere = " where _desks.floor_id = @floorid"
            ElseIf sLayerType = "employee" Then
                sWhere = " where _employees.floor_id = @floorid"
            End If
            sSQL = _Misc.AddSqlFilter(sSQL, sWhere)
        End If
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns HTML with one div per desk on the floor that has at least one booking in the window;
    ''' desks without bookings produce nothing. Panel colors come from the booking panel list, and
    ''' extra classes come from the employee columns named by GetPanelClassFields.
    ''' </summary>
    Function GetPanels_Booking(sProjectName As String, sRootPath As String, ByVal cn As Object, sFloorID As String, iFloorScale As Double, NoCache As String) As String
        Dim sb As New Text.StringBuilder
        Dim sId As String
        Dim sSql As String
        Dim sqlCmd, dr

        Dim sBookingID As New List(Of String)
        Dim sDeskID As New List(Of String)
        Dim sDeskName As String
        Dim sCommonName As String
        Dim sGroup As New List(Of String)
        Dim sName As New List(Of String)
        Dim sEmpPanelPic As New List(Of String)
        Dim sEmpTitle As New List(Of String)
        Dim sBookingType As New List(Of String)

        Dim sClass As String
        Dim sLeft As String
        Dim sStyle As String = ""
        Dim sPanelPic As String
        Dim iDeskCount As Integer
        Dim iIndex As Integer
        Dim sBookingName As String
        Dim sEmpID As String
        Dim sEmpName As String
        Dim sTitle As String
        Dim sBookingPanelPic As String = ""
        Dim sEmpPanelPic_i As String
        Dim asEmpClassPic As ArrayList
        Dim sEmpClassName As String
        Dim sFloor As String
        Dim asEmpID As New ArrayList
        Dim asEmp As New ArrayList
        Dim asEmpCredentials As New ArrayList
        Dim asBookingColors As New ArrayList
        Dim top As String
        Dim sPanelID As New List(Of String)
        Dim sClassName As New List(Of String)

        ' sPanelID and sClassName come back parallel. The dictionary below maps each panel ID to
        ' its first position, so a booking's color class is found without a linear search.
        GetPanel_IDList(sProjectName, cn, sFloorID, sPanelID, sClassName, "booking")
        Dim blnFound As Boolean
        Dim iPanelID As Integer
        Dim sBookingColor As String
        Dim asPanelColumns As ArrayList = _Asset.GetPanelClassFields("employee", cn)

        Dim dicClassCache As New Dictionary(Of String, String)
        Dim dicIndexCache As New Dictionary(Of String, Integer)
        For iIndex = 0 To sPanelID.Count - 1
            If Not dicIndexCache.ContainsKey(sPanelID(iIndex)) Then
                dicIndexCache.Add(sPanelID(iIndex), iIndex)
            End If
        Next
        Dim dtBookingStart, dtBookingEnd As Date
        If Not (IsDate(Request.Form("starttime"))) Or Not (IsDate(Request.Form("endtime"))) Then
            dtBookingStart = Date.Now.Date
            dtBookingEnd = Date.Now.Date.AddHours(23).AddMinutes(59)
        Else
            dtBookingStart = Request.Form("starttime")
            dtBookingEnd = Request.Form("endtime")
        End If
        ' Each booking adds one entry to every list, so one index describes one booking.
        ' sEmpPanelPic holds the value matched against _Employees.[id] below and also used as the
        ' photo file name.
        GetBookedDesks(cn, sFloorID, dtBookingStart, dtBookingEnd, sBookingID, sDeskID, sGroup, sName, sEmpTitle, sEmpPanelPic, sBookingType)
        GetBookedRecurDesks(cn, sFloorID, dtBookingStart, dtBookingEnd, sBookingID, sDeskID, sGroup, sName, sEmpTitle, sEmpPanelPic, sBookingType)

        GetEmpIDArray(cn, sFloorID, asEmpID, asEmp)

        ' If we have columns to load from _Employees, query them in batches
        If asPanelColumns.Count > 0 Then
            ' Empty values are dropped and duplicates removed. For example, 1,203 distinct IDs
            ' give batches starting at 0, 500 and 1000, holding 500, 500 and 203 parameters.
            Dim uniqueEmpIDs = sEmpPanelPic.Where(Function(e) e <> "").Distinct().ToList()
            Dim colSelect = String.Join(", ", asPanelColumns.Cast(Of String)().Select(Function(c) "[" & c & "]"))
            Const batchSize As Integer = 500
            For batchStart = 0 To uniqueEmpIDs.Count - 1 Step batchSize
                Dim batch = uniqueEmpIDs.Skip(batchStart).Take(batchSize).ToList()
                sqlCmd = cn.CreateCommand()
                sqlCmd.CommandText = "SELECT [id], " & colSelect & " FROM _Employees WHERE [id] IN (" & String.Join(",", Enumerable.Range(0, batch.Count).Select(Function(k) "@eid" & k)) & ")"
                For idx = 0 To batch.Count - 1
                    sqlCmd.Parameters.AddWithValue("@eid" & idx, batch(idx))
                Next
                dr = Nothing
                Try
                    dr = sqlCmd.ExecuteReader
                    While dr.Read
                        Dim empId As String = "" & dr.Item("id")
                        Dim empClassNames As String = ""
                        For Each sPanelColumn2 As String In asPanelColumns
                            Dim sEmpClassName2 As String = "" & dr.Item(sPanelColumn2)
                            If sEmpClassName2 <> "" Then
                                ' For example, column "Dept" with value "Human Resources" appends
                                ' " dept_human_resources". The leading space lets the result be
                                ' appended straight onto sClass.
                                empClassNames &= LCase(" " & Replace(sPanelColumn2, " ", "_") & "_" & Replace(sEmpClassName2, " ", "_"))
                            End If
                        Next
                        ' Only the first row per employee is cached. Employees whose listed
                        ' columns are all empty get no entry and so no extra classes.
                        If empClassNames <> "" AndAlso Not dicClassCache.ContainsKey(empId) Then
                            dicClassCache.Add(empId, Web.HttpUtility.HtmlAttributeEncode(empClassNames))
                        End If
                    End While
                Catch
                Finally
                    ' An error in a batch is swallowed, so the employees in the rest of that batch
                    ' get no classes; the reader and command are still released and the next batch
                    ' runs.
                    If dr IsNot Nothing Then dr.Close()
                    sqlCmd.Dispose()
                End Try
            Next
        End If

        sSql = "SELECT * FROM _Desks WHERE floor_id = @floorid"

        sqlCmd = cn.CreateCommand
        sqlCmd.CommandText = sSql
        sqlCmd.Parameters.AddWithValue("@floorid", sFloorID)
        dr = sqlCmd.ExecuteReader
        'we want each desk to be shown once.
        While dr.Read
            sDeskName = "" & dr.Item("deskname")
            sId = "" & dr.Item("desk_id")
            'get all the times that desk has been booked.
            iDeskCount = (From g As String In sDeskID Where g = sId).Count
            If iDeskCount > 0 Then
                ' With several bookings, only the first one's booking ID decides the panel color.
                iIndex = sDeskID.IndexOf(sId)

                If Not dicIndexCache.TryGetValue(sBookingID(iIndex), iPanelID) Then
                    iPanelID = -1
                End If
                If iPanelID = -1 Then
                    blnFound = False
                    sBookingColor = ""
                Else
                    blnFound = True
                    sBookingColor = sClassName(iPanelID)
                End If
                ' sClass is not assigned elsewhere in this method before the appends below, so its
                ' base value comes from this call, which also receives the current desk row and
                ' the floor scale.
                GetPanelStyles("bookingpanel", asBookingColors, sClass, sStyle, dr, blnFound, sBookingID(iIndex), sBookingColor, iFloorScale, True)
                sBookingName = ""
                ' Several bookings share one panel with the ID "multiple", a count such as "3
                ' Bookings", and a sentinel picture value that selects the inline SVG below. They
                ' get no employee classes or photo.
                If iDeskCount > 1 Then
                    sClass &= " deskbooked deskbookedmulti"
                    sEmpID = "multiple"
                    sBookingPanelPic = "MULTI_BOOKING_SVG"
                    sBookingName = CStr(iDeskCount) & " Bookings"
                Else
                    sClass &= " deskbooked"
                    sEmpID = sBookingID(iIndex)
                    sEmpPanelPic_i = sEmpPanelPic(iIndex)
                    sBookingName = sEmpTitle(iIndex)
                    ' Without a title, the name is the group and name joined by a space.
                    If sBookingName = "" Then
                        sBookingName = sGroup(iIndex) & " " & sName(iIndex)
                    End If
                    If sEmpPanelPic_i <> "" AndAlso dicClassCache.ContainsKey(sEmpPanelPic_i) Then sClass &= dicClassCache(sEmpPanelPic_i)
                    ' The photo is used only if a JPG named after the employee value exists under
                    ' the project's images folder; otherwise the shared default picture is shown.
                    If File.Exists(sRootPath & sProjectName & "\images\" & sEmpPanelPic_i & ".jpg") Then
                        sBookingPanelPic = "src=""images/" & sEmpPanelPic_i & ".jpg"""
                    Else
                        sBookingPanelPic = "src=""../_engine/images/defaultprofilepic.png"""
                    End If
                End If

                Dim sBookingType_i As String = ""
                ' With one booking, the type is read at its index, guarded because sBookingType
                ' may be shorter. With several, the panel is marked "recurrence" if any of the
                ' desk's bookings is recurring, and left empty otherwise.
                If iDeskCount = 1 Then
                    If iIndex < sBookingType.Count Then
                        sBookingType_i = sBookingType(iIndex)
                    End If
                Else
                    For recBi As Integer = 0 To sDeskID.Count - 1
                        If sDeskID(recBi) = sId AndAlso recBi < sBookingType.Count Then
                            If sBookingType(recBi) = "recurrence" Then
                                sBookingType_i = "recurrence"
                                Exit For
                            End If
                        End If
                    Next
                End If

                sb.Append("<div")
                sb.Append(" id='" & sEmpID & "'")
                sb.Append(" style='" & sStyle & "'")
                sb.Append(" deskid='" & sId & "'")
                sb.Append(" data-bookingtype='" & sBookingType_i & "'")
                sb.Append(" class=" & Chr(34) & sClass & Chr(34))
                ' The booking name and desk name are HTML-encoded, giving for example "Booking: 2
                ' Bookings @ D-101".
                sb.Append(" title='Booking: " & Web.HttpUtility.HtmlAttributeEncode(sBookingName) & " @ " & Web.HttpUtility.HtmlAttributeEncode(sDeskName) & "'")
                sb.Append(">")
                If sBookingPanelPic = "MULTI_BOOKING_SVG" Then
                    sb.Append("<svg xmlns=""http://www.w3.org/2000/svg"" " & sFloor & " viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""1.5"" stroke-linecap=""round"" stroke-linejoin=""round"" class=""multi-booking-icon""><rect x=""5"" y=""2"" width=""14"" height=""16"" rx=""2""/><rect x=""3"" y=""5"" width=""14"" height=""16"" rx=""2"" fill=""none""/><line x1=""7"" y1=""10"" x2=""13"" y2=""10""/><line x1=""7"" y1=""13"" x2=""11"" y2=""13""/></svg>")
                Else
                    sb.Append("<img " & sBookingPanelPic & " " & sFloor & " />")
                End If
                sb.Append("<span class=" & Chr(34) & "booking-text" & Chr(34) & "><span class=" & Chr(34) & "booking-desk-name" & Chr(34) & ">" & Web.HttpUtility.HtmlEncode(sDeskName) & "</span><span class=" & Chr(34) & "booking-emp-name" & Chr(34) & ">" & Web.HttpUtility.HtmlEncode(sBookingName) & "</span></span>")
                sb.Append("</div>")
            End If
        End While
        ' The desk reader stays open for the whole loop and is released only after the last desk.
        dr.Close()
        sqlCmd.Dispose()

        Return sb.ToString
    End Function

End Class
