''' <summary>
''' Every member takes an already open connection as a late-bound Object and leaves it open. Only
''' SetNoCacheValue (when no cnExisting is given) and ResolveSupervisorsForProject open and close a
''' connection of their own.
''' </summary>
Module _Employee

    ' Value stored in _Employees.[sys_supervisor_key] that tells the supervisor resolver to leave this row's
    ' supervisor link exactly as it is and not try to resolve it again.
    Public Const SUPERVISOR_KEEP As String = "~keep"

    ''' <summary>
    ''' Appends to the caller's SQL fragments: sSQLFields and sSQLValues for an INSERT when sMode is
    ''' "new", SQLx for an UPDATE otherwise. Every piece ends in ", ", so the caller has to finish
    ''' or trim the list. With a desk, nothing is appended unless the desk differs from the stored
    ''' one.
    ''' </summary>
    Public Sub GetSaveField_DeskID(ByVal sProjectName As String, ByVal jsonObj As Object, ByVal sRecID As String, ByVal cn As Object, ByVal sFieldValue As String, ByRef sSQLFields As String, ByRef sSQLValues As String, ByRef SQLx As String, ByVal sMode As String)
        'This sub checks if the deskname has been changed. If it has, the left x, top y, width, height, latitude,
        'longitude and picture alignment of the desk are retrieved from the _Desks table and saved with the employee.

        'If there is no desk, the latitude and longitude of the employee are saved.

        Dim iNewX As Integer = -1
        Dim iNewY As Integer = -1
        Dim iNewWidth As Integer = 0
        Dim iNewHeight As Integer = 0
        Dim iNewLat As Double = 0
        Dim iNewLon As Double = 0
        Dim sNewPicAlign As String = ""

        Dim sNewLat As String = ""
        Dim sNewLon As String = ""


        If sFieldValue = "" Then
            'New or edit employee, no desk. Save current lat/long fields
            GetLatLng(sRecID, cn, sProjectName, jsonObj, sNewLat, sNewLon)

            If sMode = "new" Then
                'Add latitude and longitude if not blank. 
                If sNewLat <> "" Then
                    sSQLFields = sSQLFields & "[latitude], "
                End If

                If sNewLon <> "" Then
                    sSQLFields = sSQLFields & "[longitude], "
                End If

                sSQLValues = sSQLValues & "'" & Replace(sNewLat, "'", "''") & "', "
                sSQLValues = sSQLValues & "'" & Replace(sNewLon, "'", "''") & "', "
            Else
                'add latitude and longitude fields if not blank
                If sNewLat <> "" Then
                    ' In edit mode a blank coordinate is left out, so the stored column keeps its
                    ' current value.
                    SQLx = SQLx & "[latitude]='" & Replace(sNewLat, "'", "''") & "', "
                End If

                If sNewLon <> "" Then
                    SQLx = SQLx & "[longitude]='" & Replace(sNewLon, "'", "''") & "', "
                End If
            End If

        Else
            ' The -1/-1/0/0/0/0/"" defaults above are saved as they are when the desk row is
            ' missing or a column is null, because CheckDeskChange only overwrites them from
            ' non-null _desks columns. -1/-1/0/0 is the same unmapped position DeleteEmp writes.
            If CheckDeskChange(sRecID, cn, iNewX, iNewY, iNewWidth, iNewHeight, iNewLat, iNewLon, sNewPicAlign, sFieldValue) Then
                'save desk coordinates so employee will be stored there.

                'The desk ID has changed. Get the iNewX, iNewY, and iNewWidth iNewHeight for the desk from the _desks table

                If sMode = "new" Then
                    sSQLFields = sSQLFields & "[left], "
                    sSQLFields = sSQLFields & "[top], "
                    sSQLFields = sSQLFields & "[width], "
                    sSQLFields = sSQLFields & "[height], "
                    sSQLFields = sSQLFields & "[latitude], "
                    sSQLFields = sSQLFields & "[longitude], "
                    sSQLFields = sSQLFields & "[picalign], "

                    sSQLValues = sSQLValues & iNewX & ", "
                    sSQLValues = sSQLValues & iNewY & ", "
                    sSQLValues = sSQLValues & iNewWidth & ", "
                    sSQLValues = sSQLValues & iNewHeight & ", "
                    sSQLValues = sSQLValues & iNewLat & ", "
                    sSQLValues = sSQLValues & iNewLon & ", "
                    sSQLValues = sSQLValues & "'" & Replace(sNewPicAlign, "'", "''") & "', "
                Else
                    SQLx = SQLx & "[left]=" & iNewX & ", "
                    SQLx = SQLx & "[top]=" & iNewY & ", "
                    SQLx = SQLx & "[width]=" & iNewWidth & ", "
                    SQLx = SQLx & "[height]=" & iNewHeight & ", "
                    SQLx = SQLx & "[latitude]=" & iNewLat & ", "
                    SQLx = SQLx & "[longitude]=" & iNewLon & ", "

                    SQLx = SQLx & "[picalign]='" & Replace(sNewPicAlign, "'", "''") & "', "
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the coordinates to save for an employee with no desk. If the stored address and
    ''' floor are unchanged, sLat and sLon come back exactly as submitted, blank included. Otherwise
    ''' blanks become "0", and map floors may be geocoded.
    ''' </summary>
    Public Sub GetLatLng(ByVal sRecid As String, ByVal cn As Object, ByVal sProjectName As String, ByVal jsonObj As Object, ByRef sLat As String, ByRef sLon As String)
        Dim sAddress As String = ""
        Dim sCity As String = ""
        Dim sState As String = ""
        Dim sZip As String = ""
        Dim sCountry As String = ""
        Dim sLatlng As String = ""
        Dim sGeocodeAddress As String = ""
        Dim GeoCode As String()
        Dim sFloorID As String = ""
        Dim bAddressChanged As Boolean = False
        Dim sMapKey As String = ""


        ' Field names match case-insensitively, and a later duplicate overwrites an earlier one. A
        ' field missing from the form stays "", so it counts as changed if the stored value is not
        ' empty. Without LATITUDE or LONGITUDE fields, sLat and sLon keep whatever the caller
        ' passed in.
        For f = 0 To jsonObj("fieldname").count - 1
            If UCase(jsonObj("fieldname")(f).value) = "ADDRESS" Then
                sAddress = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "CITY" Then
                sCity = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "STATE" Then
                sState = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "ZIP" Then
                sZip = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "COUNTRY" Then
                sCountry = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "LATITUDE" Then
                sLat = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "LONGITUDE" Then
                sLon = jsonObj("fieldvalue")(f).value
            End If

            If UCase(jsonObj("fieldname")(f).value) = "FLOOR_ID" Then
                sFloorID = jsonObj("fieldvalue")(f).value
            End If
        Next

        'Get the address fields before saving to get changed field values. These values are what the user wants the address to be
        Dim sSQL As String = "SELECT * from [_Employees] WHERE id = @recid"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@recid", sRecid)

        Dim rsTemp As Object = cmd.ExecuteReader
        ' Comparison ignores case, and a null column compares as "". No stored row (a new
        ' employee) always counts as a change.
        If rsTemp.Read = True Then

            'Look for any difference in the address. If found, set bAddressChanged = True
            If LCase("" & rsTemp.Item("address")) <> LCase(sAddress) Then
                bAddressChanged = True
            End If

            If LCase("" & rsTemp.Item("city")) <> LCase(sCity) Then
                bAddressChanged = True
            End If

            If LCase("" & rsTemp.Item("state")) <> LCase(sState) Then
                bAddressChanged = True
            End If

            If LCase("" & rsTemp.Item("zip")) <> LCase(sZip) Then
                bAddressChanged = True
            End If

            If LCase("" & rsTemp.Item("country")) <> LCase(sCountry) Then
                bAddressChanged = True
            End If

            If LCase("" & rsTemp.Item("floor_id")) <> LCase(sFloorID) Then
                bAddressChanged = True
            End If

        Else
            bAddressChanged = True
        End If

        rsTemp.Close()
        cmd.Dispose()

        'If the user set a lat/lng, don't overwrite
        If bAddressChanged Then

            ' Example: address "1 Main St", city "Springfield" and the rest blank gives "1 Main
            ' St, Springfield, , , ". An all-blank address leaves sGeocodeAddress empty, and no
            ' lookup is made.
            If Trim(sAddress & sCity & sState & sZip & sCountry) <> "" Then
                sGeocodeAddress = sAddress & ", " & sCity & ", " & sState & ", " & sZip & ", " & sCountry
            End If

            If sLat = "" Then
                sLat = "0"
            End If

            If sLon = "" Then
                sLon = "0"
            End If

            ' Picture floors are never geocoded; their coordinates stay as submitted, or "0".
            If Left(sFloorID, 1) = "m" Then
                'Floor ID starts with "m", which means it is a map (not picture). Local maps have an ID like
                '"m12345678", global maps have an id like "map12345678"

                If sGeocodeAddress <> "" And sLat = "0" And sLon = "0" Then

                    ' Geocoding runs only when both coordinates are "0". Any other submitted pair
                    ' is kept, while an explicit 0,0 is replaced by the lookup.
                    sMapKey = _Misc.GetMapKey(cn)
                    sLatlng = GenerateLatLng(sGeocodeAddress, sMapKey)

                End If

                If sLatlng <> "" Then
                    GeoCode = sLatlng.Split(",")
                    sLat = GeoCode(0)
                    sLon = GeoCode(1)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True when the stored desk_id differs from sDeskID, ignoring case, or when no
    ''' employee row exists. Only then does it fill the ByRef outputs from _desks.
    ''' </summary>
    Function CheckDeskChange(ByVal sRecid As String, ByVal cn As Object, ByRef iNewX As Integer, ByRef iNewY As Integer, ByRef iNewWidth As Integer, ByRef iNewHeight As Integer, ByRef iNewLat As Double, ByRef iNewLon As Double, ByRef sNewPicAlign As String, ByVal sDeskID As String) As Boolean
        Dim bDeskChanged As Boolean
        Dim sSQL As String
        Dim cmd As Object
        Dim rdata As Object
        Dim bChangeFound As Boolean = False

        'Returns true, iNewX, iNewY, iNewWidth, iNewHeight if the employees desk value has been changed in any way
        sSQL = "SELECT * from [_Employees] WHERE id = @recid"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@recid", sRecid)

        rdata = cmd.ExecuteReader
        If rdata.Read = True Then

            ' A null desk_id compares as "", so assigning any desk to such a row counts as a
            ' change.
            If UCase("" & rdata.Item("desk_id")) <> UCase(sDeskID) Then
                bChangeFound = True
                bDeskChanged = True
            End If

        Else
            'No record exists, so this record has changed
            bDeskChanged = True
            bChangeFound = True
        End If

        rdata.Close()
        cmd.Dispose()

        If bChangeFound Then
            sSQL = "SELECT * from [_desks] WHERE [desk_id] = @deskid"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", "" & sDeskID)

            rdata = cmd.ExecuteReader
            ' When the desk row is missing, or a column is null, the matching ByRef output keeps
            ' the caller's value, yet True is still returned.
            If rdata.Read = True Then

                If IsDBNull(rdata.Item("left")) = False Then
                    iNewX = rdata.Item("left")
                End If

                If IsDBNull(rdata.Item("top")) = False Then
                    iNewY = rdata.Item("top")
                End If

                If IsDBNull(rdata.Item("width")) = False Then
                    iNewWidth = rdata.Item("width")
                End If

                If IsDBNull(rdata.Item("height")) = False Then
                    iNewHeight = rdata.Item("height")
                End If

                If IsDBNull(rdata.Item("latitude")) = False Then
                    iNewLat = rdata.Item("latitude")
                End If

                If IsDBNull(rdata.Item("longitude")) = False Then
                    iNewLon = rdata.Item("longitude")
                End If

                sNewPicAlign = "" & rdata.Item("picalign")

            End If 'Desk ID from the employee record found

            rdata.Close()
            cmd.Dispose()

        End If 'Change found

        Return bDeskChanged
    End Function

    ''' <summary>
    ''' Fills four parallel lists; index i of each list describes the same field, so every Add must
    ''' be made to all four in the same order. Configured fields come first in [order], then extra
    ''' columns, then the built-ins.
    ''' </summary>
    Public Sub GetFieldProperties(ByRef Arr_FieldName As List(Of String), ByRef Arr_FieldType As List(Of String), ByRef Arr_ListItems As List(Of String), ByRef Arr_Required As List(Of Boolean), ByVal cn As Object, ByVal sMode As String)
        'Get field name, field type, and listitems for each field name. If fields do not exist, add them.
        'Get standard fields.

        Dim sSQL As String = "Select * from [_FieldProperties] order by [order]"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL

        Dim rData As Object = cmd.ExecuteReader
        Do While rData.Read = True
            ' Names are lowercased so the IndexOf checks below and in AddRequiredFieldstoArray
            ' match regardless of stored case.
            Arr_FieldName.Add(LCase(rData("fieldname")))
            Arr_FieldType.Add("" & rData("fieldtype"))
            Arr_ListItems.Add("" & rData("listitems"))

            ' A null Required value means not required.
            If IsDBNull(rData("Required")) Then
                Arr_Required.Add(False)
            Else
                Arr_Required.Add(CBool(rData("Required")))
            End If

        Loop

        rData.Close()
        cmd.Dispose()

        'Add current fields (fields that are currently in the _employees table)

        sSQL = "SELECT * from [_Employees] WHERE id = 'template'"
        ' Extra columns are read from the row with id 'template'. If that row is missing, only
        ' configured and built-in fields are returned.
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL

        rData = cmd.ExecuteReader
        If rData.Read = True Then
            For x = 0 To rData.FieldCount - 1
                Dim sFieldName As String = rData.GetName(x)

                Dim sFieldValue As String = "" & rData.Item(sFieldName)

                ' The empty Case branches drop system columns from the form; any other column not
                ' already configured is added.
                Select Case UCase(sFieldName)
                Case ("ID")
                Case ("FLOOR_ID")
                Case ("TOP")
                Case ("LEFT")
                Case ("WIDTH")
                Case ("HEIGHT")
                Case ("USERNAME")
                Case ("PASSWORD")
                Case ("DESK_ID")
                Case ("SECURITYGROUP_ID")
                Case ("PICALIGN")
                Case ("LATITUDE")
                Case ("LONGITUDE")
                Case Else
                    ' New columns default to a plain, optional text field with no list items.
                    If Arr_FieldName.IndexOf(LCase(sFieldName)) = -1 Then
                        Arr_FieldName.Add(LCase(sFieldName))
                        Arr_FieldType.Add("text")
                        Arr_Required.Add(False)
                        Arr_ListItems.Add("")
                    End If
                End Select

            Next
        End If

        rData.Close()
        cmd.Dispose()

        ' Built-ins go last, and only when no configured or template field already has that name.
        Call AddRequiredFieldstoArray(Arr_FieldName, Arr_FieldType, Arr_ListItems, Arr_Required, sMode)

    End Sub

    ''' <summary>
    ''' Names must be lowercase to match GetFieldProperties. "password" is offered only in "edit"
    ''' mode, never when creating an employee.
    ''' </summary>
    Public Sub AddRequiredFieldstoArray(ByRef Arr_FieldName As List(Of String), ByRef Arr_FieldType As List(Of String), ByRef Arr_ListItems As List(Of String), ByRef Arr_Required As List(Of Boolean), ByVal sMode As String)

        If Arr_FieldName.IndexOf("username") = -1 Then
            Arr_FieldName.Add("username")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("password") = -1 And sMode = "edit" Then
            Arr_FieldName.Add("password")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("floorname") = -1 Then
            Arr_FieldName.Add("floorname")
            Arr_FieldType.Add("list")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("security group") = -1 Then
            Arr_FieldName.Add("security group")
            Arr_FieldType.Add("list")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("deskname") = -1 Then
            Arr_FieldName.Add("deskname")
            Arr_FieldType.Add("list")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("address") = -1 Then
            Arr_FieldName.Add("address")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("city") = -1 Then
            Arr_FieldName.Add("city")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("state") = -1 Then
            Arr_FieldName.Add("state")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("zip") = -1 Then
            Arr_FieldName.Add("zip")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("country") = -1 Then
            Arr_FieldName.Add("country")
            Arr_FieldType.Add("text")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

        If Arr_FieldName.IndexOf("picture") = -1 Then
            Arr_FieldName.Add("picture")
            Arr_FieldType.Add("image")
            Arr_ListItems.Add("")
            Arr_Required.Add(False)
        End If

    End Sub

    ''' <summary>
    ''' Returns "lat, lng" for the first coordinates in a Google Geocoding XML response, or
    ''' "laterr,0" on any failure.
    ''' </summary>
    Public Function GenerateLatLng(ByVal addr As String, ByVal sMapKey As String) As String
        Try
            'query the geocoding service 
            Dim request As System.Net.HttpWebRequest
            Dim response As System.Net.HttpWebResponse = Nothing
            Dim reader As System.IO.StreamReader
            Dim file As System.IO.Stream
            Dim sLat As Double
            Dim sLong As Double
            Dim sOutput As String
            'used for ASCII phrase
            Dim ResultData As String
            Dim dataBuffer As Byte()
            Dim ms As System.IO.MemoryStream
            Dim count As Integer
            Dim encoding As System.Text.ASCIIEncoding
            Dim buffer As Byte()
            Dim resp As System.IO.Stream
            ' Only the address is URL-escaped; the key is appended as given.
            Dim urlWithApiKey As String = "https://maps.googleapis.com/maps/api/geocode/xml?address=" & Uri.EscapeDataString("" & addr) & "&key=" & sMapKey

            request = System.Net.WebRequest.Create(urlWithApiKey)
            response = request.GetResponse
            If response.StatusCode = Net.HttpStatusCode.OK Then
                ms = New System.IO.MemoryStream()

                resp = response.GetResponseStream()

                ' New Byte(2048) declares the upper bound, so the buffer holds 2049 bytes. Its
                ' size does not matter, because the loop reads until Read returns 0.
                buffer = New Byte(2048) {}
                count = resp.Read(buffer, 0, buffer.Length)
                While (count > 0)
                    ms.Write(buffer, 0, count)
                    count = resp.Read(buffer, 0, buffer.Length)
                End While
                resp.Close()
                ' MemoryStream.ToArray still works after Close, so closing first loses no data.
                ms.Close()
                dataBuffer = ms.ToArray
                'Convert the Byte array to an ASCII string
                encoding = New System.Text.ASCIIEncoding
                ' ASCII decoding turns any non-ASCII byte into '?'. Coordinate digits are
                ' unaffected.
                ResultData = encoding.GetString(dataBuffer)

                ' Takes the text between the first <lat> and </lat>; for example,
                ' "<lat>40.7</lat>" gives 40.7. With no <lat> tag, InStr returns 0, Mid gets a
                ' negative length and throws, and the Catch returns "laterr,0". The same happens
                ' for text that does not convert to Double.
                sLat = Mid(ResultData, InStr(ResultData, "<lat>", CompareMethod.Text) + 5, InStr(ResultData, "</lat>", CompareMethod.Text) - (InStr(ResultData, "<lat>", CompareMethod.Text) + 5))
                sLong = Mid(ResultData, InStr(ResultData, "<lng>", CompareMethod.Text) + 5, InStr(ResultData, "</lng>", CompareMethod.Text) - (InStr(ResultData, "<lng>", CompareMethod.Text) + 5))

                sOutput = (sLat & ", " & sLong)
                Return sOutput
            Else
                ' GetResponse already throws for most error status codes, so those failures reach
                ' the Catch, which gives the same result.
                Return "laterr,0"
            End If

        Catch ex As Exception
            Return "laterr,0"
        End Try

    End Function

    ''' <summary>
    ''' Returns "" unless the session edition is Standard (limit 100) or Professional (limit 500)
    ''' and the limit is already reached. Any other or missing edition skips the count.
    ''' </summary>
    Public Function EmpLimitExceeded(ByVal cn As Object, ByVal page As Web.UI.Page) As String
        'Returns blank string if no limit is exceeded.
        Dim sSQL As String
        Dim cmd As Object
        Dim rData As Object
        Dim empCount As Integer

        Dim sMessage As String = ""
        'Get size of the scope where the employee will be added
        Dim sEdition As String = LCase(page.Session("appedition"))

        If sEdition = "standard edition" Or sEdition = "professional edition" Then
            ' Every row with a non-null Id counts toward the limit.
            sSQL = "SELECT COUNT(Id) AS empcount FROM _Employees"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL

            rData = cmd.ExecuteReader
            rData.Read()

            empCount = CInt(rData.Item("empcount"))

            ' The check uses >=: with 99 rows one more may be added, and at 100 the message is
            ' returned.
            If sEdition = "standard edition" And empCount >= 100 Then
                'Starter edition is no longer offered. Standard is 100. 
                sMessage = "Employee limit reached. The Standard edition allows up to 100 employees"
            Else

                If sEdition = "professional edition" And empCount >= 500 Then
                    sMessage = "Employee limit reached. The Professional edition allows up to 500 employees per project."
                End If

            End If

            rData.Close()
            cmd.Dispose()

        End If

        Return sMessage

    End Function

    ''' <summary>
    ''' Replaces the 'nocache' property with a new value. Pass cnExisting to reuse an open
    ''' connection; otherwise one is opened and closed here.
    ''' </summary>
    Public Sub SetNoCacheValue(ByVal sRootPath As String, ByVal sProjectName As String, ByVal page As Web.UI.Page, Optional ByVal cnExisting As Object = Nothing)
        Dim cn As Object
        Dim bOpenedConn As Boolean = False
        Dim sSQL As String
        Dim cmd As Object
        Dim sNewGUID As String

        If cnExisting Is Nothing Then
            _Misc.opendb(cn, sRootPath, sProjectName)
            bOpenedConn = True
        Else
            cn = cnExisting
        End If

        'Delete old no cache value
        sSQL = "DELETE FROM [_Properties] WHERE [property] = 'nocache'"
        ' Delete followed by insert keeps at most one 'nocache' row. A reader running between the
        ' two statements finds no row, and GetNoCacheValue returns "".
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL

        cmd.ExecuteNonQuery()

        sNewGUID = _Misc.GetUniqueID()
        sNewGUID = sNewGUID.Substring(8)

        'Create new value
        sSQL = "INSERT INTO [_Properties] ([property],[value]) SELECT 'nocache', '" & sNewGUID & "'"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL

        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' Only a connection opened here is closed; a passed-in connection stays open for the
        ' caller.
        If bOpenedConn Then
            cn.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns the stored 'nocache' value, or "" when the row does not exist.
    ''' </summary>
    Public Function GetNoCacheValue(ByVal cn As Object) As String
        Dim rdata As Object
        Dim cmd As Object
        Dim sSql As String

        sSql = "Select * from [_Properties] where [property]='nocache'"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSql

        rdata = cmd.ExecuteReader
        If rdata.Read = True Then
            GetNoCacheValue = "" & rdata.Item("value")
        Else
            GetNoCacheValue = ""
        End If

        rdata.Close()
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Builds a &lt;select&gt; for a list field. sListItems holds literal options and/or SELECT
    ''' lookups, separated by commas. &amp;amp; is decoded first so HtmlEncode below emits &amp;amp;
    ''' once, not &amp;amp;amp;. sFieldRequired is inserted into the tag unencoded.
    ''' </summary>
    Public Function GetDetailFormList(ByVal sListItems As String, ByVal sFieldName As String, ByVal sFieldValue As String, ByVal sFieldRequired As String, ByVal cn As Object) As String
        'Trim items and delete blank false

        Dim sHTML As String = ""
        Dim iPos As Integer
        Dim sQueries() As String
        Dim i As Integer
        Dim x As String

        'Replace &amp; with &
        sListItems = sListItems.Replace("&amp;", "&")

        sHTML = "<select fieldname=""" & System.Web.HttpUtility.HtmlAttributeEncode(LCase(sFieldName)) & """ " & sFieldRequired & " fieldtype=""list"" onchange=""FieldChanged(this)"">"
        ' The leading empty option lets the field be left blank.
        sHTML = sHTML & "<option></option>"

        ' Splitting happens on every comma, so a lookup query cannot itself contain a comma. Such
        ' a query would be split into several entries.
        sQueries = sListItems.Split(",")

        For Each x In sQueries

            ' The entry is not trimmed first, so " SELECT ..." with a leading space is shown as a
            ' literal option.
            If UCase(Left(x, 6)) = "SELECT" Then
                'This is a database look-up. Get the list from the query and display. 
                'The user can still enter any free text 

                sHTML = sHTML & GetListItemsFromQuery(x, sFieldValue, cn)

            Else
                'Just a list of strings, not a database lookup
                If UCase(Trim(x)) = UCase(sFieldValue) Then
                    ' The match compares the trimmed item, ignoring case, but the option shows the
                    ' item untrimmed.
                    sHTML = sHTML & "<option selected=""selected"" >" & System.Web.HttpUtility.HtmlEncode(x) & "</option>"

                Else
                    sHTML = sHTML & "<option>" & System.Web.HttpUtility.HtmlEncode(x) & "</option>"
                End If
            End If
        Next

        sHTML = sHTML & "</select>"
        Return sHTML

    End Function


    ''' <summary>
    ''' Runs a lookup query and returns one &lt;option&gt; per row, using only the first column.
    ''' With On Error Resume Next semantics, a failing CreateCommand or ExecuteReader sets bErr and
    ''' execution continues. The query text is then returned as a single option instead of raising.
    ''' </summary>
    Public Function GetListItemsFromQuery(ByVal SQL As String, ByVal sFieldValue As String, ByVal cn As Object) As String
        Dim rData As Object
        Dim cmd As Object
        Dim bErr As Boolean

        GetListItemsFromQuery = ""

        On Error GoTo Err
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL

        rData = cmd.ExecuteReader

        If bErr = True Then
            GetListItemsFromQuery &= "<option>" & System.Web.HttpUtility.HtmlEncode(SQL) & "</option>"
        Else
            Do While rData.Read
                ' The stored value matches a row ignoring case; a null in the first column becomes
                ' "".
                If UCase(sFieldValue) = UCase("" & rData.Item(0)) Then
                    GetListItemsFromQuery &= "<option selected=""selected"">" & System.Web.HttpUtility.HtmlEncode("" & rData.Item(0)) & "</option>"
                Else
                    GetListItemsFromQuery &= "<option>" & System.Web.HttpUtility.HtmlEncode("" & rData.Item(0)) & "</option>"
                End If
            Loop
        End If

        rData.Close()
        cmd.Dispose()
        Exit Function

Err:
        bErr = True
        Resume Next

    End Function


    ''' <summary>
    ''' Returns the first matching id. Returns Nothing, not "", for a blank username or no match.
    ''' </summary>
    Function GetEmpIDFromUsername(ByVal sUsername As String, ByVal cn As Object) As String
        'Get the employee ID for the employee with this username

        If Trim(sUsername) <> "" Then
            Dim sSQL As String
            Dim cmd As Object
            Dim rData As Object

            ' CollateNoCase is appended after the parameter, so the username match follows that
            ' helper's case rule for this provider.
            sSQL = "select id from [_Employees] where username = @username" & _Misc.CollateNoCase(cn)
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@username", sUsername)
            rData = cmd.ExecuteReader

            If rData.Read = True Then
                Dim sFoundID As String = "" & rData.Item("id")
                rData.Close()
                cmd.Dispose()
                Return sFoundID
            Else
                rData.Close()
                cmd.Dispose()
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns "" for a blank id, a missing row, a null value or any error.
    ''' </summary>
    Function GetSupervisorID(ByVal sEmpID As String, ByVal cn As Object) As String
        ' Return the stored sys_supervisor_id for this employee
        If Trim(sEmpID) = "" Then
            Return ""
        End If

        Try
            Dim cmd As Object = cn.CreateCommand()
            cmd.CommandText = "SELECT [sys_supervisor_id] FROM [_Employees] WHERE [id] = @empid"
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            Dim val As Object = cmd.ExecuteScalar()
            cmd.Dispose()
            If val Is Nothing OrElse TypeOf val Is System.DBNull Then Return ""
            Return Trim("" & val)
        Catch
            Return ""
        End Try
    End Function

    'Team Approvals (Manager Workflow). A supervisor can approve a move request when either:
    '     1. the project-level Team Approvals setting (_Properties 'teamapprovals' = true) is on, or
    '     2. the supervisor's security group permissions include "approve_team_moves" or "manage_moves"
    '        (or are the wildcard "[all]").
    '   The public user never approves. By default Team Approvals is off.

    Function TeamApprovalsEnabled(ByVal cn As Object) As Boolean
        'Return true if the project-level Team Approvals setting is on.
        Try
            ' Only a stored value of "true" turns the setting on, ignoring case and surrounding
            ' spaces. Missing rows, other values and errors all give False.
            Dim cmd As Object = cn.CreateCommand()
            cmd.CommandText = "SELECT [value] FROM [_Properties] WHERE [property] = 'teamapprovals'"
            Dim val As Object = cmd.ExecuteScalar()
            cmd.Dispose()
            If val Is Nothing OrElse TypeOf val Is System.DBNull Then Return False
            Return LCase(Trim("" & val)) = "true"
        Catch
            Return False
        End Try
    End Function

    Function SupervisorCanApprove(ByVal cn As Object, ByVal sSupID As String) As Boolean
        'True if the named supervisor row (_Employees.id) may approve:
        '   - project setting on, OR
        '   - supervisor's permissions include approve_team_moves / manage_moves / [all]
        'Returns False on any error so a missing row or bad data doesn't let unauthorized approvals through.
        If Trim(sSupID) = "" Then Return False

        Try
            Dim cmd As Object = cn.CreateCommand()
            ' LEFT JOIN keeps a supervisor who has no security group. Their permissions are then
            ' "", so only the project setting can let them approve.
            cmd.CommandText = "SELECT e.[username], g.[permissions] FROM [_Employees] e LEFT JOIN [_SecurityGroups] g ON g.[SecurityGroup_id] = e.[SecurityGroup_id] WHERE e.[id] = @sup"
            cmd.Parameters.AddWithValue("@sup", sSupID)
            Dim rData As Object = cmd.ExecuteReader
            Dim foundSup As Boolean = rData.Read()
            Dim sUsername As String = ""
            Dim sPermissions As String = ""
            If foundSup Then
                sUsername = LCase(Trim("" & rData("username")))
                sPermissions = LCase("" & rData("permissions"))
            End If
            rData.Close()
            cmd.Dispose()

            ' The public check runs before TeamApprovalsEnabled, so the public user cannot approve
            ' even when the setting is on.
            If Not foundSup Then Return False

            'The public user never approves.
            If sUsername = "public" Then Return False

            'Setting on: any supervisor may approve.
            If TeamApprovalsEnabled(cn) Then Return True

            'Setting off. Check security. Wildcard [all] is common boilerplate for admins.
            Dim aPerms As String() = sPermissions.Split(","c)
            ' Permissions are comma-separated, lowercased and trimmed, and must match a whole
            ' token; "manage_moves_x" does not count.
            Dim cPerms As String() = aPerms.Select(Function(p) p.Trim()).ToArray()
            ' "[all]" is recognised only when it is the entire permissions value. A list such as
            ' "[all], x" does not count as the wildcard.
            Return sPermissions.Trim() = "[all]" OrElse
                   cPerms.Contains("approve_team_moves") OrElse
                   cPerms.Contains("manage_moves")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Never includes the public user. The returned list may be empty when there is neither a
    ''' manage_moves holder nor an admin.
    ''' </summary>
    Function GetMoveFallbackApproverIDs(ByVal cn As Object) As List(Of String)
        'Returns eligible approvers to use when a manager-scoped approval queue is empty.
        'Normal case: people with manage_moves. Edge case: project admins when no manage_moves approver
        'exists, so new projects cannot deadlock before any configuration has happened.
        Dim oManageApprovers As New List(Of String)
        Dim oAdminApprovers As New List(Of String)

        Try
            Dim cmdApprovers As Object = cn.CreateCommand()
            ' INNER JOIN skips employees without a matching security group, so they can never be
            ' fallback approvers.
            cmdApprovers.CommandText = "SELECT e.[id], e.[username], e.[SecurityGroup_id], g.[permissions] FROM [_Employees] e INNER JOIN [_SecurityGroups] g ON g.[SecurityGroup_id] = e.[SecurityGroup_id]"
            Dim rData As Object = cmdApprovers.ExecuteReader
            Do While rData.Read()
                Dim sEmpID As String = Trim("" & rData("id"))
                If sEmpID = "" Then Continue Do

                If LCase(Trim("" & rData("username"))) <> "public" Then
                    Dim aPerms As String() = LCase("" & rData("permissions")).Split(","c)

                    ' Unlike SupervisorCanApprove, "[all]" does not count here. Such employees are
                    ' reached only through the admin fallback.
                    If aPerms.Select(Function(p) p.Trim()).Contains("manage_moves") Then
                        oManageApprovers.Add(sEmpID)
                    End If
                    ' Admins are found by SecurityGroup_id "admin", ignoring case. An admin who
                    ' also holds manage_moves is in both lists.
                    If LCase(Trim("" & rData("SecurityGroup_id"))) = "admin" Then
                        oAdminApprovers.Add(sEmpID)
                    End If
                End If
            Loop
            rData.Close()
            cmdApprovers.Dispose()
        Catch
        End Try

        ' Any manage_moves holder excludes the admin list entirely. An error part-way through
        ' returns what was collected before it.
        If oManageApprovers.Count > 0 Then Return oManageApprovers
        Return oAdminApprovers
    End Function

    ' Resolves each employee's stored supervisor AD name (sys_supervisor_key) to an employee id in the project's
    ' _Employees table, matching case-insensitively by sys_azureid, then sys_dn, then username, then email when
    ' that column exists:
    '   1. ~keep sentinel rows are left exactly alone;
    '   2. a name that resolves to another employee is linked; a name that resolves to nothing or to the
    '      employee itself clears the link;
    '   3. a sync-linked row (sys_supervisor_src = 'sync') without a stored name has its link and source cleared.
    ' Returns the number of employee rows updated. Errors are swallowed, so callers treat this as best-effort.

    Function ResolveSupervisors(ByVal cn As Object, Optional ByVal summary As SupervisorLinkSummary = Nothing) As Integer
        Dim iUpdated As Integer = 0
        ' A local summary keeps the counter updates below free of null checks when the caller
        ' passes none.
        If summary Is Nothing Then summary = New SupervisorLinkSummary()
        Try
            Dim bHasEmail As Boolean = False
            ' A failing FieldExists is treated as no email column. memail then stays empty, and
            ' the email lookup always misses.
            Try : bHasEmail = _Misc.FieldExists("email", "_employees", cn) : Catch : End Try

            ' 1) Load every employee
            Dim oEmps As New List(Of String())
            Dim mprimary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim mdn As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim mloginname As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim memail As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            Dim cmdAll As Object = cn.CreateCommand()
            cmdAll.CommandText = "SELECT [id], [username], [sys_azureid], [sys_dn], [sys_supervisor_key], [sys_supervisor_src], [sys_supervisor_id]" & If(bHasEmail, ", [email]", "") & " FROM [_Employees]"
            Dim rAll As Object = cmdAll.ExecuteReader
            Do While rAll.Read()
                Dim sid As String = Trim("" & rAll("id"))
                If sid = "" Then Continue Do
                Dim sKey As String = Trim("" & rAll("sys_supervisor_key"))
                ' Row layout: {id, supervisor key, lowercased source, current sys_supervisor_id}.
                ' The public user's own row is still resolved; it just cannot be a target.
                oEmps.Add({sid, sKey, LCase(Trim("" & rAll("sys_supervisor_src"))), Trim("" & rAll("sys_supervisor_id"))})

                ' The public user is never added to the lookup maps, so nobody is linked to it.
                If LCase(Trim("" & rAll("username"))) <> "public" Then
                    Dim sAzure As String = Trim("" & rAll("sys_azureid"))
                    ' When two employees share an identifier, the first row read keeps it. There
                    ' is no ORDER BY, so which row that is depends on the reader.
                    If sAzure <> "" AndAlso Not mprimary.ContainsKey(sAzure) Then mprimary(sAzure) = sid
                    Dim sDN As String = Trim("" & rAll("sys_dn"))
                    If sDN <> "" AndAlso Not mdn.ContainsKey(sDN) Then mdn(sDN) = sid
                    Dim sLogin As String = Trim("" & rAll("username"))
                    If sLogin <> "" AndAlso Not mloginname.ContainsKey(sLogin) Then mloginname(sLogin) = sid
                    If bHasEmail Then
                        Dim sEmail As String = Trim("" & rAll("email"))
                        If sEmail <> "" AndAlso Not memail.ContainsKey(sEmail) Then memail(sEmail) = sid
                    End If
                End If
            Loop
            rAll.Close()
            cmdAll.Dispose()

            ' 2) Resolve each real stored AD name against the maps
            Dim needs As New List(Of String())
            For Each row As String() In oEmps
                Dim sid As String = row(0)
                Dim sKey As String = row(1)
                Dim sRowSrc As String = row(2)
                Dim sRowId As String = row(3)
                ' The sentinel must match exactly after Trim; "~KEEP" would be looked up as a
                ' name.
                If sKey = SUPERVISOR_KEEP Then
                    summary.NotChecked += 1
                ElseIf sKey <> "" Then
                    Dim sResolved As String = ""
                    ' Precedence is sys_azureid, then sys_dn, then username, then email. A key
                    ' equal to one employee's azure id and another's username links to the first.
                    If Not mprimary.TryGetValue(sKey, sResolved) AndAlso Not mdn.TryGetValue(sKey, sResolved) AndAlso Not mloginname.TryGetValue(sKey, sResolved) AndAlso Not memail.TryGetValue(sKey, sResolved) Then
                        sResolved = "" ' no match: clear any old link so it isn't quietly pointing at a deleted employee
                        summary.NotFound += 1
                        ' NotFound counts every row, while Unmatched holds at most 10 distinct
                        ' names.
                        If summary.Unmatched.Count < 10 AndAlso Not summary.Unmatched.Contains(sKey) Then summary.Unmatched.Add(sKey)
                    ElseIf sResolved = sid Then
                        ' A self-match clears the link and is counted neither as Linked nor as
                        ' NotFound.
                        sResolved = "" ' never link an employee to themselves
                    Else
                        summary.Linked += 1
                    End If
                    ' A row is written only when the link or the source would change, so a second
                    ' run on unchanged data writes nothing. A row with a key but a non-sync source
                    ' is rewritten and becomes "sync".
                    If sResolved <> sRowId OrElse sRowSrc <> "sync" Then
                        needs.Add({sid, sResolved, "sync"})
                    End If
                ElseIf sRowSrc = "sync" Then
                    ' No stored AD name for a sync-linked row: clear the link and its source.
                    needs.Add({sid, "", ""})
                End If
            Next

            ' The summary counts are already filled even when nothing needs writing. Rows with no
            ' key and a non-sync source are never touched.
            If needs.Count = 0 Then Return 0

            ' 3) Write the changes in one transaction
            Dim oTxn As Object = cn.BeginTransaction()
            ' All updates share one transaction. An exception inside the loop jumps to the Catch
            ' before Commit is reached.
            For Each row As String() In needs
                Dim cmdU As Object = cn.CreateCommand()
                cmdU.Transaction = oTxn
                cmdU.CommandText = "UPDATE [_Employees] SET [sys_supervisor_id] = @sup, [sys_supervisor_src] = @src WHERE [id] = @id"
                cmdU.Parameters.AddWithValue("@sup", row(1))
                cmdU.Parameters.AddWithValue("@src", row(2))
                cmdU.Parameters.AddWithValue("@id", row(0))
                ' Counts the rows the provider reports as affected, not the entries in needs.
                iUpdated += cmdU.ExecuteNonQuery()
                cmdU.Dispose()
            Next
            oTxn.Commit()
        Catch
        End Try
        Return iUpdated
    End Function

    ''' <summary>
    ''' Example: 3 linked, 1 not found and 0 not checked gives " Supervisors: 3 linked, 1 manager
    ''' not found in ObbeLia."
    ''' </summary>
    Function ResolveSupervisorsForProject(ByVal sRootPath As String, ByVal sProjectName As String) As String
        'Best-effort wrapper: opens the project DB, resolves supervisor links, closes the DB, and returns a short
        'human-readable result string (empty string when the resolver reported nothing).
        'Designed to never throw.
        Dim cn As Object = Nothing
        Dim sResultNote As String = ""
        Try
            _Misc.opendb(cn, sRootPath, sProjectName)
            Dim summary As New SupervisorLinkSummary()
            ResolveSupervisors(cn, summary)
            ' The result starts with a space so callers can append it to another message.
            If summary.Linked + summary.NotFound + summary.NotChecked > 0 Then
                sResultNote = " Supervisors: " & summary.Linked & " linked"
                If summary.NotFound > 0 Then sResultNote &= ", " & summary.NotFound & If(summary.NotFound = 1, " manager", " managers") & " not found in ObbeLia"
                If summary.NotChecked > 0 Then sResultNote &= ", " & summary.NotChecked & " not checked (directory lookup failed, kept as before)"
                sResultNote &= "."
                ' Keep the unresolved summary in the Actions log too, so an admin can investigate
                ' unresolved names later.
                If summary.NotFound > 0 OrElse summary.NotChecked > 0 Then
                    Dim sActionsDetail As String = Trim(sResultNote)
                    If summary.Unmatched.Count > 0 Then
                        ' The ellipsis appears when NotFound exceeds the listed names. For
                        ' example, 12 not-found rows with 10 names listed adds "; …". Repeated
                        ' names, counted once in Unmatched, can also cause it.
                        sActionsDetail &= " Not found: " & String.Join("; ", summary.Unmatched) & If(summary.NotFound > summary.Unmatched.Count, "; …", "")
                    End If
                    Try
                        _Misc.RecordAction(sProjectName, cn, "Supervisor Sync", sActionsDetail, Nothing, Nothing)
                    Catch
                    End Try
                End If
            End If
        Catch
        Finally
            Try
                ' A failing Close is ignored, so this function never throws.
                If cn IsNot Nothing Then cn.Close()
            Catch
            End Try
        End Try
        Return sResultNote
    End Function

    ''' <summary>
    ''' Returns "first last". Returns Nothing for a blank id and "" when no row exists. When both
    ''' names are null it returns a single space.
    ''' </summary>
    Function GetEmpNameFromID(ByVal sEmpID As String, ByVal cn As Object) As String
        Dim sEmpName As String = ""

        If Trim(sEmpID) <> "" Then
            Dim rdata As Object
            Dim cmd As Object
            Dim sSql As String

            sSql = "select * from [_Employees] where id = @empid"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("@empid", sEmpID.ToString)
            rdata = cmd.ExecuteReader

            If rdata.Read = True Then
                sEmpName = "" & rdata.Item("firstname") & " " & rdata.Item("lastname")
            End If

            rdata.Close()
            cmd.Dispose()
            GetEmpNameFromID = sEmpName
        End If

    End Function

    Function GetEmpEmailFromID(ByVal sEmpID As String, ByVal cn As Object) As String
        ' Returns the employee's email, or "" if there is no email column, no employee with that
        ' ID, or they simply have no email on record.
        GetEmpEmailFromID = ""

        If Trim(sEmpID) = "" Then Return ""

        Dim rdata As Object
        Dim cmd As Object
        Dim sSql As String

        sSql = "select * from [_Employees] where id = @empid"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSql
        cmd.Parameters.AddWithValue("@empid", sEmpID.ToString)
        rdata = cmd.ExecuteReader

        If rdata.Read = True Then
            ' Use one of the standard email columns, try a few alternatives.
            Dim aEmailFields As String() = {"email", "mail", "userprincipalname", "e-mail", "emailaddress", "work email"}
            For Each sEmailField As String In aEmailFields
                Try
                    ' A column missing from the row makes Item throw; the Catch moves on to the
                    ' next candidate.
                    Dim sEmail As String = "" & rdata.Item(sEmailField)
                    ' The first candidate containing "@" wins, in array order. For example, an
                    ' empty email column and "a@b" in mail returns "a@b".
                    If sEmail.Contains("@") Then
                        GetEmpEmailFromID = Trim(sEmail)
                        Exit For
                    End If
                Catch
                End Try
            Next
        End If

        rdata.Close()
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns Nothing, not "", for a blank id or an unknown booking.
    ''' </summary>
    Function GetEmpIDFromBookingID(ByVal sBookingID As String, ByVal cn As Object) As String
        'Get the emp ID associated with this booking ID
        'Used when updating a booking object in api_bookings

        If Trim(sBookingID) <> "" Then
            Dim sSQL As String
            Dim cmd As Object
            Dim rData As Object

            sSQL = "select employee_id from [_Bookings] where booking_id = @bookingid"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@bookingid", sBookingID)
            rData = cmd.ExecuteReader

            If rData.Read = True Then
                Dim sFoundEmpID As String = "" & rData.Item("employee_id")
                rData.Close()
                cmd.Dispose()
                Return sFoundEmpID
            Else
                rData.Close()
                cmd.Dispose()
            End If
        End If

    End Function


    ''' <summary>
    ''' With bDeleteFromDB the employee, their bookings and their moves are removed, while past
    ''' bookings are kept under the employee's name. Otherwise the employee is only unmapped and
    ''' keeps everything else.
    ''' </summary>
    Public Sub DeleteEmp(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sEmpID As String, ByVal cn As Object, ByVal page As Web.UI.Page, ByVal bDeleteFromDB As Boolean)
        Dim sSQL As String
        Dim cmd As Object

        If bDeleteFromDB = True Then

            ' The name is read first because once the row is deleted GetEmpNameFromID returns "".
            ' The recycle bin and the action log also run while the row still exists.
            Dim sEmployeeName As String = GetEmpNameFromID(sEmpID, cn)

            'Move employee record to the recycle bin
            _RecycleBin.MoveToRecycleBin(sRootPath, sProjectName, "employee", sEmpID, cn, page.Request, page.Session)

            'Log action
            _Misc.RecordAction(sProjectName, cn, "Delete Employee", "Deleted Employee: '" & sEmployeeName & "'", page.Request, page.Session)

            'Delete the employee record
            sSQL = "DELETE FROM [_employees] WHERE [id] = @empid"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'Update the bookings table in ObbeLia. Delete the employee_id, set the employee_name to the deleted emp name
            'Endtime < @Now updates only old bookings

            Dim sNow As String = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")

            ' Do not overwrite recurrence bookings (used to track last time the recurrence was actually autorenewed)
            sSQL = "UPDATE [_Bookings] SET [employee_name] = @empname, [employee_id] = '' " &
                   "WHERE [employee_id] = @empid AND [endtime] < @now " &
                   "AND ([bookingtype] IS NULL OR [bookingtype] = '' OR [bookingtype] <> 'recurrence')"
            ' Past bookings keep the name but lose the id. endtime is compared as text against UTC
            ' "yyyy-MM-dd HH:mm:ss", so this holds only for end times stored in that sortable
            ' form. The IS NULL and '' tests are needed because <> on NULL is never true, which
            ' would wrongly skip untyped bookings.
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empname", sEmployeeName)
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            cmd.Parameters.AddWithValue("@now", sNow)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            'Delete the employee's remaining bookings
            sSQL = "DELETE FROM [_Bookings] WHERE [employee_id] = @empid"
            ' Past non-recurrence bookings now have employee_id '', so this removes only current,
            ' future and recurrence bookings. Running it before the UPDATE would erase the history
            ' as well.
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'Delete any moves (requests, approved or denied) associated with the deleted employee
            sSQL = "DELETE FROM [_Moves] WHERE employee_id = @empid"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            cmd.ExecuteNonQuery()
            cmd = Nothing

        Else 'bDeleteFromDB = False, mark as unmapped (deleted) but do not remove from the database
            'Set floor to -1 and clear the desk
            sSQL = "UPDATE [_Employees] SET [floor_id] = '-1', [desk_id] = '', [top] = -1, [left] = -1, [width] = 0, [height] = 0 WHERE [id] = @empid"
            ' Unmapped position -1/-1/0/0 with floor '-1'. Latitude, longitude, bookings and moves
            ' are left as they are.
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@empid", "" & sEmpID)
            cmd.ExecuteNonQuery()
            cmd = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Must run before the new desk_id is saved, since it compares the stored value with sDeskID.
    ''' Called afterwards, it detects no change and logs nothing.
    ''' </summary>
    Public Sub RecordEmployeeDeskChange(ByVal sProjectName As String, ByVal sEmpID As String, ByVal sDeskID As String, ByVal sNameForLog As String, ByVal cn As Object, ByVal page As Web.UI.Page)
        Dim sSql As String
        Dim rData As Object
        Dim cmd As Object
        Dim bDeskChanged As Boolean = False
        Dim sOldDeskID As String = ""

        sSql = "SELECT [desk_id] from [_Employees] WHERE id = @empid"
        cmd = cn.CreateCommand()
        cmd.Parameters.AddWithValue("@empid", sEmpID)
        cmd.CommandText = sSql

        rData = cmd.ExecuteReader
        If rData.Read = True Then
            ' The comparison ignores case. A missing employee row is logged only when a desk is
            ' being assigned, with the old desk as "".
            If UCase("" & rData.Item("desk_id")) <> UCase(sDeskID) Then
                'Old desk id does not match new one
                bDeskChanged = True
                sOldDeskID = "" & rData.Item("desk_id")
            End If
        Else
            'No record exists
            If sDeskID <> "" Then
                bDeskChanged = True
            End If
        End If

        rData.Close()
        cmd.Dispose()

        If bDeskChanged Then

            'Desk ID has changed. Log the action
            Call _Misc.RecordAction(sProjectName, cn, "Employee Desk Change", "'" & sNameForLog & "' moved from '" & _Asset.GetDeskNameFromID(cn, sOldDeskID) & "' to '" & _Asset.GetDeskNameFromID(cn, sDeskID) & "'", page.Request, page.Session)

            'Create a notification to the employee that their desk assignment has changed
            Dim sDeskName As String = _Asset.GetDeskNameFromID(cn, sDeskID)
            ' The employee is notified only when the desk actually changed, including when it is
            ' cleared.
            _Misc.CreateNotification(sProjectName, cn, page.Session, sEmpID, "desk_changed", "Desk Assignment Changed", "You have been assigned to " & sDeskName, "employee", sEmpID)
        End If

    End Sub


    ''' <summary>
    ''' Returns Nothing when no floor has that id.
    ''' </summary>
    Public Function GetStartupFloorURL(ByVal cn As Object, ByVal sStartupFloorID As String) As String

        Dim sSQL As String = "Select * from [_Floors] where [floor_id] = @floorid"
        Dim cmd As Object = cn.CreateCommand()
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@floorid", sStartupFloorID)
        Dim rData As Object = cmd.ExecuteReader
        If rData.Read = True Then
            GetStartupFloorURL = "" & rData.Item("floorurl")
            rData.Close() ' a reader left open keeps its read lock after the connection closes
            cmd.Dispose()
        Else
            rData.Close()
            cmd.Dispose()
        End If
    End Function

End Module
