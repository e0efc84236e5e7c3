' Builds the quick-search result cards for bookable desks, desks, employees, assets and bookings
' by querying the _Desks, _Employees, _Assets, _Floors and _Bookings tables through a late-bound
' connection that may be a SQL Server Compact or SQLite connection. The employee, asset and desk
' entry points run a series of increasingly loose queries (exact name, name prefix, name contains,
' then every searchable column). For each tier a row helper turns each returned row into an HTML
' div and appends it, with a numeric rank, to the caller's parallel array_Rank and array_html
' arrays. A per-category id array is threaded through those calls so a record is appended only
' once, and the first tier that finds it fixes its rank. Floor names come from parallel id and
' name lists, GetSearchCount supplies the per-category limit passed around as iSearchCount, and
' values placed in onclick handlers go through QS_JsArg while displayed text goes through
' HtmlEncode.
Imports System.Collections.Generic
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports ObbeLia._Misc
Imports System.Data.SQLite

''' <summary>
''' Every member is module-level and the module keeps no fields, so nothing is remembered between
''' calls; all results flow back to callers through ByRef arrays and lists.
''' </summary>
Module _Search
    ''' <summary>
    ''' Lists desks that are free for the whole search window and match the typed text. sSearchText
    ''' is comma separated: the first chunk is free text, chunks two to five are field=value,
    ''' field&lt;value or field&gt;value filters. The method reads the _Desks schema, turns the
    ''' filters and free text into one WHERE clause, lets GetAvailableDeskIDs drop booked, assigned
    ''' and department-restricted desks, then reloads each remaining desk to build its card. idArray
    ''' is both read and extended, so later desk tiers in GetQS_Desks skip desks already shown here.
    ''' </summary>
    Public Sub GetQS_AvailableDesks(ByVal sRootPath As String, ByVal sProjectName As String, ByVal iRank As Integer, ByVal cn As Object, ByVal sSearchText As String, ByRef array_Rank() As Single, ByRef array_html() As String, ByVal dtSearchDateStart As DateTime, ByVal dtSearchDateEnd As DateTime, ByVal sCurrentFloorID As String, ByRef idArray() As String, ByVal page As Page, ByVal iSearchCount As Integer)
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim desk_floorurl As String
        Dim desk_floorid As String
        Dim desk_floorname As String
        Dim SQL As String = ""
        Dim sResults As String

        Dim aryFields(0) As String
        Dim aryFieldTypes(0) As String
        Dim strSearchChunks() As String
        Dim FieldName As String
        Dim sTypeName As String
        Dim sFieldValue As String
        ' The short string variables hold the parsed filters: x, y, z are field, value and
        ' operator of chunk two, B, C, D of chunk three, s1, s2, s3 of chunk four and s4, s5, E of
        ' chunk five, while w holds the trimmed free-text chunk. All start as empty strings, so a
        ' filter that was never typed stays empty and is ignored later.
        Dim w As String = ""
        Dim x As String = ""
        Dim y As String = ""
        Dim z As String = ""
        Dim B As String = ""
        Dim C As String = ""
        Dim D As String = ""
        Dim E As String = ""
        Dim s1 As String = ""
        Dim s2 As String = ""
        Dim s3 As String = ""
        Dim s4 As String = ""
        Dim s5 As String = ""
        Dim keycount As Integer
        Dim deskcount As Integer
        Dim isMatch As Boolean = False
        ' tfcount counts the field snippets added to the current card and is reset for every desk.
        Dim tfcount As Integer = 0
        ' sDeskIDs is filled by GetAvailableDeskIDs in the order the id query returns rows, and
        ' that order becomes the order of the cards.
        Dim sDeskIDs As New ArrayList
        Dim aryFloorNames As New ArrayList
        Dim aryFloorIDs As New ArrayList

        ' Only the column names and types of this query are used; the reader is closed without
        ' reading any row.
        SQL = "SELECT * from _Desks"
        'command & fields
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        ' Both arrays are sized to the column count so that index i always refers to column
        ' ordinal i of _Desks.
        ReDim aryFields(rs.FieldCount - 1)
        ReDim aryFieldTypes(rs.FieldCount - 1)
        For i As Integer = 0 To rs.FieldCount - 1
            Select Case LCase(rs.GetName(i))
                ' Position, size, id, floor and picalign columns are neither searched nor shown;
                ' their slots are left as Nothing, which makes them fail every later type and name
                ' test.
                Case "desk_id", "floor_id", "top", "left", "width", "height", "picalign"
                Case Else
                    aryFields(i) = LCase(rs.GetName(i))
                    aryFieldTypes(i) = rs.GetDataTypeName(i)
            End Select
        Next

        rs.Close()
        cmd.Dispose()

        ' The floor lists are filled here once and used for every card built below.
        Call GetFloorArray(cn, aryFloorNames, aryFloorIDs)

        '****search text is comma separated list of key=value pairs 
        'split the searchtext
        strSearchChunks = sSearchText.Split(",")
        ' Split has no escape for commas, so a comma inside a value starts a new chunk. For
        ' "window, floor>3, parking" this gives w = "window", x/y/z = "floor"/"3"/">" and B/C/D =
        ' "parking"/""/"=", and the two later terms stay empty.
        w = Trim(strSearchChunks(0))
        If strSearchChunks.Length > 1 Then
            Call QS_GetSearchTerm(strSearchChunks(1), x, y, z)
        End If
        If strSearchChunks.Length > 2 Then
            ''3rd Term
            Call QS_GetSearchTerm(strSearchChunks(2), B, C, D)
        End If
        If strSearchChunks.Length > 3 Then
            ''4th Term
            Call QS_GetSearchTerm(strSearchChunks(3), s1, s2, s3)
        End If
        ' Chunks after the fifth are read by nobody, so anything typed past the fourth comma has
        ' no effect on the search.
        If strSearchChunks.Length > 4 Then
            ''5th Term
            Call QS_GetSearchTerm(strSearchChunks(4), s4, s5, E)
        End If

        'BUILD SQL to get list of deskids that match search criteria
        SQL = "SELECT desk_id FROM _Desks WHERE "

        ' Each QS_AddSQLTerm call appends a clause ending in " And " or nothing at all, so the
        ' group opened next always completes a valid WHERE. Terms left empty because fewer chunks
        ' were typed add nothing, since QS_AddSQLTerm requires a non-empty field name. The number
        ' passed names the parameter, @term2 to @term5, that a text filter will use.
        If strSearchChunks.Length > 1 Then
            Call QS_AddSQLTerm(SQL, aryFields, aryFieldTypes, x, y, z, "2")
            Call QS_AddSQLTerm(SQL, aryFields, aryFieldTypes, B, C, D, "3")
            Call QS_AddSQLTerm(SQL, aryFields, aryFieldTypes, s1, s2, s3, "4")
            Call QS_AddSQLTerm(SQL, aryFields, aryFieldTypes, s4, s5, E, "5")
        End If
        SQL = SQL & "("
        ' Free-text group: every text-like or numeric column is matched with LIKE @searchtext,
        ' which GetAvailableDeskIDs binds to %w%, and every bit or integer column whose name
        ' contains w must be true or 1. All alternatives are joined with OR, so a desk needs only
        ' one of them.
        For keycount = 0 To aryFields.Length - 1
            FieldName = aryFields(keycount)
            sTypeName = LCase(aryFieldTypes(keycount))
            If sTypeName = "bit" Or sTypeName = "integer" Then
                ' The column name, not its value, is tested here. Names were stored lowercase and
                ' w is not lowercased, so "Parking" does not pick a column named parking while
                ' "park" does.
                If FieldName.IndexOf(w) > -1 Then
                    SQL = SQL & " ([" & aryFields(keycount) & "] = 'true' OR [" & aryFields(keycount) & "] = 1) or"
                End If
            ElseIf sTypeName = "nvarchar" Or sTypeName = "float" Or sTypeName = "ntext" Or sTypeName = "text" Or sTypeName = "real" Or sTypeName = "numeric" Then
                SQL = SQL & " [" & FieldName & "] like @searchtext or"
            End If
        Next
        ' When no column qualified, the group is still a bare "(" and becomes "(1=1)", leaving
        ' only the filters to decide. Otherwise the trailing " or" (three characters) is cut
        ' before the group is closed.
        If SQL.EndsWith("(") Then
            SQL = SQL & "1=1"
        Else
            SQL = Left(SQL, Len(SQL) - 3)
        End If
        SQL = SQL & ")"
        ' The session department and the free text plus the values of terms two to five are passed
        ' along so the reader can bind @searchtext and @term2 to @term5, whichever of them the
        ' built SQL actually uses.
        Call GetAvailableDeskIDs(SQL, cn, dtSearchDateEnd, dtSearchDateStart, sDeskIDs, page.Session(sProjectName & "_userdepartment"), iSearchCount, w, y, C, s2, s5)
        'build list of desks to get all fields for
        For deskcount = 0 To sDeskIDs.Count - 1
            SQL = "Select * from _Desks where desk_id = @deskid"
            cmd = cn.CreateCommand()
            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@deskid", sDeskIDs(deskcount))
            rs = cmd.ExecuteReader
            While rs.Read = True
                ' The "" & prefix turns a NULL column into an empty string, so the string
                ' variables never receive DBNull.
                sResults = "" & rs.Item("deskname")
                strId = "" & rs.Item("desk_id")
                desk_floorid = "" & rs.Item("floor_id")
                ''if desk has already been added, skip to next record, otherwise add the desk.
                If Array.IndexOf(idArray, strId) = -1 Then
                    ' array_Rank and array_html grow together and share the new index; UBound + 1
                    ' appends after whatever the caller already stored in them.
                    intArrayCount = UBound(array_Rank) + 1

                    ReDim Preserve array_Rank(intArrayCount)

                    ReDim Preserve array_html(intArrayCount)

                    ' A floor id of -1 or empty means the desk has no floor. Otherwise the name is
                    ' taken from the same position in the name list as the id holds in the id list
                    ' filled by GetFloorArray.
                    If desk_floorid = "-1" Or desk_floorid = "" Then
                        desk_floorname = "No Floor"
                    Else
                        desk_floorname = aryFloorNames.Item(aryFloorIDs.IndexOf(desk_floorid))
                        If Trim(desk_floorname) = "" Then desk_floorname = "No Floor"
                    End If

                    ' A .jpg image under the project's images folder takes precedence over a .png;
                    ' without either file, an inline SVG data URI is used as the card background.
                    If File.Exists(sRootPath & sProjectName & "\images\desk" & strId & ".jpg") Then
                        desk_floorurl = "images/desk" & strId & ".jpg"
                    ElseIf File.Exists(sRootPath & sProjectName & "\images\desk" & strId & ".png") Then
                        desk_floorurl = "images/desk" & strId & ".png"
                    Else
                        desk_floorurl = "data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='32' height='32' viewBox='0 0 32 32'%3E%3Crect x='4' y='8' width='24' height='13' rx='2' fill='%23a8b8c8' opacity='0.5'/%3E%3Cpath d='M10 21 Q16 28 22 21' stroke='%23a8b8c8' stroke-width='2.5' fill='none' stroke-linecap='round' opacity='0.5'/%3E%3C/svg%3E"
                    End If
                    '-------- give priority to desks that match current search floor -----------
                    If LCase(sCurrentFloorID) = LCase(desk_floorid) Then
                        array_Rank(intArrayCount) = 100 - iRank - 3
                    Else
                        array_Rank(intArrayCount) = 100 - iRank
                    End If

                    '--------------------------------------------------------------
                    sResults = "<div style=""background-image:url(" & desk_floorurl & ");"" onclick=""QuickSearch_AvailDesk_Clicked('" & QS_JsArg(desk_floorid) & "','" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sResults) & "<br/>"
                    'check if starting today
                    If dtSearchDateStart.ToString("yyyy-MM-dd") = Now.ToString("yyyy-MM-dd") Then
                        ' This branch runs when the search starts on the server's current date;
                        ' both dates are compared as yyyy-MM-dd text so the time of day does not
                        ' matter. Any other start date is shown with ToShortDateString in the
                        ' server's culture.
                        sResults = sResults & "<span>Available Today</span>"
                    Else
                        sResults = sResults & "<span>Available " & dtSearchDateStart.ToShortDateString & "</span>"
                    End If
                    ' At most three field snippets are added to one card; the counter restarts for
                    ' each desk.
                    tfcount = 0
                    sResults = sResults & "<span>" & HttpUtility.HtmlEncode(desk_floorname) & "</span>"
                    For keycount = 0 To aryFields.Length - 1
                        isMatch = False
                        ' This branch leaves out only bit columns and deskname, so integer columns
                        ' are handled here by their value rather than by the flag branch below. A
                        ' column matches when its lowercased value contains w or when any of the
                        ' four filter terms names it.
                        If aryFields(keycount) <> "" And LCase(aryFieldTypes(keycount)) <> "bit" And LCase(aryFields(keycount)) <> "deskname" Then
                            sFieldValue = LCase("" & rs.Item(aryFields(keycount)))
                            ' w is lowercased to match the lowercased value, so the test ignores
                            ' case. An empty w is found at index 0 and matches every column that
                            ' has a value.
                            If (sFieldValue.IndexOf(LCase(w)) > -1) Then
                                isMatch = True
                            End If

                            ' Filter field names are compared case-insensitively against the
                            ' stored column names, so a column used as a filter is always shown
                            ' when it has a value.
                            If x <> "" And (LCase(aryFields(keycount)) = LCase(x)) Then
                                isMatch = True
                            End If
                            If B <> "" And (LCase(aryFields(keycount)) = LCase(B)) Then
                                isMatch = True
                            End If
                            If s1 <> "" And (LCase(aryFields(keycount)) = LCase(s1)) Then
                                isMatch = True
                            End If
                            If s4 <> "" And (LCase(aryFields(keycount)) = LCase(s4)) Then
                                isMatch = True
                            End If
                            ' Blank values are never shown. Values longer than 20 characters are
                            ' cut to 18 characters plus "..", so a 25-character value appears as
                            ' 20 characters. The displayed value is the lowercased copy.
                            If isMatch = True And tfcount < 3 And Trim(sFieldValue) <> "" Then
                                If sFieldValue.Length > 20 Then
                                    sFieldValue = Left(sFieldValue, 18) & ".."
                                End If
                                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFields(keycount)) & "=" & HttpUtility.HtmlEncode(sFieldValue) & "</span>"
                                tfcount = tfcount + 1
                            End If

                        ElseIf aryFields(keycount) <> "" And (LCase(aryFieldTypes(keycount)) = "bit" Or LCase(aryFieldTypes(keycount)) = "integer") Then
                            ' Flag columns show only their name, not a value. A column qualifies
                            ' when its name contains w or a filter term names it, unless the value
                            ' typed for that term is "false"; the test against w is tied to the
                            ' value y of term two.
                            If (aryFields(keycount).IndexOf(w) > -1) And LCase(y) <> "false" Then
                                isMatch = True
                            End If
                            If x <> "" And LCase(aryFields(keycount)) = LCase(x) And LCase(y) <> "false" Then
                                isMatch = True
                            End If
                            If B <> "" And LCase(aryFields(keycount)) = LCase(B) And LCase(C) <> "false" Then
                                isMatch = True
                            End If
                            If s1 <> "" And LCase(aryFields(keycount)) = LCase(s1) And LCase(s2) <> "false" Then
                                isMatch = True
                            End If
                            If s4 <> "" And LCase(aryFields(keycount)) = LCase(s4) And LCase(s5) <> "false" Then
                                isMatch = True
                            End If
                            If isMatch = True And tfcount < 3 Then
                                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFields(keycount)) & "</span>"
                                tfcount = tfcount + 1
                            End If
                        End If
                    Next

                    sResults = sResults & "</div>"
                    ' The card goes into the slot created for this desk, keeping array_html
                    ' aligned with array_Rank.
                    array_html(intArrayCount) = sResults

                    ' intArrayCount is reused for idArray, whose length does not follow the result
                    ' arrays because callers may pass result arrays that already hold other
                    ' categories.
                    intArrayCount = UBound(idArray) + 1
                    ReDim Preserve idArray(intArrayCount)
                    idArray(intArrayCount) = strId
                End If
            End While
            ' The reader is closed for each desk before the next command is created.
            rs.Close()
            cmd.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Collects into sAvailDeskIDs the desk ids returned by SQL_Desks that no earlier check
    ''' excluded. Three queries run first and fill an exclusion list: desks with a booking
    ''' overlapping the window, desks assigned to an employee, and desks whose department
    ''' restriction does not include sUserDept. Ids are compared through ArrayList.IndexOf, which
    ''' uses Equals on the values read from the readers.
    ''' </summary>
    Public Sub GetAvailableDeskIDs(ByVal SQL_Desks As String, ByVal cn As Object, ByVal dtSearchDateEnd As DateTime, ByVal dtSearchDateStart As DateTime, ByRef sAvailDeskIDs As ArrayList, ByVal sUserDept As String, ByVal iSearchCount As Integer, ByVal Term1 As String, ByVal Term2 As String, ByVal Term3 As String, ByVal Term4 As String, ByVal Term5 As String)
        ''objects for connection and data
        Dim SQL As String
        Dim rs As Object
        Dim cmd As Object
        ' The exclusion list may hold the same desk several times; only whether a desk is present
        ' matters.
        Dim aryUnAvailable_deskId As New ArrayList
        Dim strId As String

        ''create arraylist of deskids that have bookings in selected timeframe
        SQL = "SELECT desk_id FROM _Bookings WHERE  (StartTime < @endtime) AND (EndTime > @starttime)"
        ' A booking blocks a desk when it overlaps the window, starting before the window ends and
        ' ending after it starts. For a 10:00 to 11:00 search, a 09:00 to 10:00 booking does not
        ' block, because EndTime > 10:00 fails, but a 09:00 to 10:30 booking does.
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        'add parameters
        cmd.Parameters.AddWithValue("@starttime", dtSearchDateStart)
        cmd.Parameters.AddWithValue("@endtime", dtSearchDateEnd)
        rs = cmd.ExecuteReader
        While rs.Read
            aryUnAvailable_deskId.Add(rs.Item("desk_id"))
        End While
        rs.Close()
        cmd.Dispose()

        ''add currently assigned desks
        SQL = "SELECT Desk_id FROM  _Employees WHERE (NOT (Desk_id IS NULL)) AND (NOT (Desk_id = ''))"
        ' Any desk with an assigned employee is treated as unavailable regardless of the dates;
        ' rows with a NULL or empty Desk_id are filtered out in SQL.
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        While rs.Read
            aryUnAvailable_deskId.Add(rs.Item("desk_id"))
        End While
        rs.Close()
        cmd.Dispose()

        ''add desks that user cannot book
        SQL = "SELECT Desk_id, depts_can_book FROM  _Desks WHERE (depts_can_book NOT LIKE '[all]')"
        ' Desks whose depts_can_book does not match the pattern '[all]' are restricted, and a
        ' restricted desk is excluded when the user's department text does not occur anywhere in
        ' that column. The test is a substring search, and an empty department string is found at
        ' index 0, so it never excludes a desk.
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        While rs.Read
            If ("" & rs.Item("depts_can_book")).IndexOf(sUserDept) = -1 Then
                aryUnAvailable_deskId.Add(rs.Item("desk_id"))
            End If
        End While
        rs.Close()
        cmd.Dispose()

        'cycle through available desk ids 
        cmd = cn.CreateCommand()
        ' SQL_Desks is the WHERE clause built by GetQS_AvailableDesks; all five parameters are
        ' added whether or not the text refers to them.
        cmd.CommandText = SQL_Desks
        'add search term parameters
        cmd.Parameters.AddWithValue("@searchtext", "%" & Term1 & "%")
        cmd.Parameters.AddWithValue("@term2", Term2)
        cmd.Parameters.AddWithValue("@term3", Term3)
        cmd.Parameters.AddWithValue("@term4", Term4)
        cmd.Parameters.AddWithValue("@term5", Term5)
        rs = cmd.ExecuteReader
        While rs.Read
            strId = rs.Item("desk_id")
            'add desk to array of available desk id's( if not in unavailable list)
            If aryUnAvailable_deskId.IndexOf(strId) = -1 Then
                sAvailDeskIDs.Add(strId)
                'exit if maxed out results for a type
                If sAvailDeskIDs.Count > iSearchCount Then
                    Exit While
                End If
            End If
        End While
        rs.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Appends every floor id and name to two lists at matching positions, so IndexOf on the id
    ''' list gives the index of the name. Both are stored as strings, which lets callers look up ids
    ''' they also read as strings. The lists are appended to and never cleared, so callers pass new
    ''' lists.
    ''' </summary>
    Public Sub GetFloorArray(ByVal cn As Object, ByRef sFloorNames As ArrayList, ByRef sFloorIDs As ArrayList)
        Dim cmd As Object
        Dim rs As Object
        Dim SQL As String

        SQL = "SELECT floor_id, floorname FROM _Floors"

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        While rs.Read = True
            sFloorIDs.Add("" & rs.Item("floor_id"))
            sFloorNames.Add("" & rs.Item("floorname"))
        End While
        rs.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Splits one filter chunk at its first operator character: "&lt;" is tested before "&gt;", and
    ''' "=" is the fallback. For " floor&gt;3 " the trimmed term gives operator "&gt;", position 5,
    ''' field "floor" and value "3". Spaces around the operator stay in the parts, so "floor &gt; 3"
    ''' yields field "floor " and value " 3". With no operator character at all, as in "parking",
    ''' the field is the whole trimmed term with its case kept and the value is empty.
    ''' </summary>
    Public Sub QS_GetSearchTerm(ByVal sSearchTerm As String, ByRef TermField As String, ByRef TermValue As String, ByRef TermOperator As String)
        Dim lngPos As Integer
        sSearchTerm = Trim(sSearchTerm)
        If sSearchTerm.IndexOf("<") > -1 Then
            TermOperator = "<"
        ElseIf sSearchTerm.IndexOf(">") > -1 Then
            TermOperator = ">"
        Else
            TermOperator = "="
        End If

        lngPos = sSearchTerm.IndexOf(TermOperator)
        TermField = Trim(sSearchTerm)
        If lngPos = -1 Then
            TermValue = ""
            Return
        End If
        TermValue = sSearchTerm.Substring(lngPos + 1)
        TermField = LCase(sSearchTerm.Substring(0, lngPos))

    End Sub

    ''' <summary>
    ''' Appends one filter clause ending in " And " to SQL, or nothing. TermField must exactly and
    ''' case-sensitively equal one of sFieldNames, the lowercase schema names; unknown or excluded
    ''' names add nothing. Numeric columns get an inline comparison when the value is numeric, so
    ''' field floor, value 3 and operator "&gt;" give "[floor] &gt; 3 And ", and otherwise only NOT
    ''' NULL is required.
    ''' </summary>
    Public Sub QS_AddSQLTerm(ByRef SQL As String, ByVal sFieldNames() As String, ByVal sFieldTypes() As String, ByVal TermField As String, ByVal TermValue As String, ByVal TermOperator As String, ByVal termnum As String)
        Dim fieldidx As Integer
        fieldidx = Array.IndexOf(sFieldNames, TermField)
        If TermField <> "" And fieldidx > -1 Then
            If LCase(sFieldTypes(fieldidx)) = "float" Or LCase(sFieldTypes(fieldidx)) = "real" Or LCase(sFieldTypes(fieldidx)) = "numeric" Then
                If IsNumeric(TermValue) Then
                    SQL = SQL & "[" & TermField & "] " & TermOperator & " " & TermValue & " And "
                Else
                    SQL = SQL & "(Not ([" & TermField & "] Is NULL)) And "
                End If

            ElseIf LCase(sFieldTypes(fieldidx)) = "nvarchar" Or LCase(sFieldTypes(fieldidx)) = "text" Then
                ' nvarchar and text columns compare for equality with the @termN parameter
                ' whatever operator was typed, or require NOT NULL when the value is blank; ntext
                ' columns match none of these branches and add no clause.
                If Trim(TermValue) <> "" Then
                    SQL = SQL & "[" & TermField & "] = @term" & termnum & " And "
                Else
                    SQL = SQL & "(Not ([" & TermField & "] Is NULL)) And "
                End If

            ElseIf LCase(sFieldTypes(fieldidx)) = "bit" Or LCase(sFieldTypes(fieldidx)) = "integer" Then
                ' Flag columns: a blank value or "true" requires true or 1, "false" requires false
                ' or 0, and any other value adds no clause, leaving the flag unfiltered.
                If Trim(TermValue) = "" Or Trim(LCase(TermValue)) = "true" Then
                    SQL = SQL & "([" & TermField & "] = 'true' OR [" & TermField & "] = 1) And "
                ElseIf Trim(LCase(TermValue)) = "false" Then
                    SQL = SQL & "([" & TermField & "] = 'false' OR [" & TermField & "] = 0) And "
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs up to four employee tiers into the same arrays, sharing aryEmpIDs so an employee found
    ''' by an earlier tier is not repeated. An exact first or last name scores 100 - 10 = 90, a
    ''' prefix 92, a full-name contains 96 and an any-field match 97. The contains tier runs only
    ''' while array_Rank holds fewer than six entries, and the any-field tier only while it holds
    ''' fewer than iSearchCount; both counts include whatever the caller's arrays held on entry.
    ''' </summary>
    Public Sub GetQS_Employees(ByVal sRootPath As String, ByVal sProjectName As String, ByVal cn As Object, ByVal sSearchText As String, ByRef array_Rank() As Single, ByRef array_html() As String, ByVal iSearchCount As Integer)
        Dim SQL As String = ""
        ' Slot 0 of aryEmpIDs stays Nothing; ids are stored from index 1 upward.
        Dim aryEmpIDs(0) As String

        SQL = "Select TOP (" & iSearchCount & ") _Employees.*, _Floors.FloorName, _Desks.deskname FROM  _Employees LEFT OUTER JOIN _Desks On _Employees.Desk_id = _Desks.desk_id LEFT OUTER JOIN _Floors On _Employees.Floor_Id = _Floors.floor_id"
        SQL = SQL & " WHERE [LastName] =  @searchtext Or [FirstName] =  @searchtext"
        ' FixTopLimit receives each TOP query before it runs, together with the limit and the
        ' connection, so each tier query goes through the same step.
        Call FixTopLimit(SQL, iSearchCount, cn)
        Call GetQSRows_Emp(sSearchText, SQL, sRootPath, sProjectName, 10, cn, array_Rank, array_html, aryEmpIDs)

        ''''''1. look for employees with firstname & lastname begin with search text    
        SQL = "Select TOP (" & iSearchCount & ") _Employees.*, _Floors.FloorName, _Desks.deskname FROM  _Employees LEFT OUTER JOIN _Desks On _Employees.Desk_id = _Desks.desk_id LEFT OUTER JOIN _Floors On _Employees.Floor_Id = _Floors.floor_id"
        SQL = SQL & " WHERE [LastName] Like  @searchtext Or [FirstName] Like  @searchtext"
        Call FixTopLimit(SQL, iSearchCount, cn)
        ' The trailing % turns LIKE into a begins-with match on either name.
        Call GetQSRows_Emp(sSearchText & "%", SQL, sRootPath, sProjectName, 8, cn, array_Rank, array_html, aryEmpIDs)

        ''''''2. look for employees with firstname & lastname contains  search text    
        If array_Rank.Length < 6 Then
            SQL = "Select TOP (" & iSearchCount & ") _Employees.*, _Floors.FloorName, _Desks.deskname FROM  _Employees LEFT OUTER JOIN _Desks On _Employees.Desk_id = _Desks.desk_id LEFT OUTER JOIN _Floors On _Employees.Floor_Id = _Floors.floor_id"
            ' SQLite joins strings with || and the other provider with +, so the full-name clause
            ' depends on the connection type. With the wrapping % added below, searching "n L"
            ' finds "Ann Lee", which neither name holds on its own.
            If TypeOf (cn) Is SQLiteConnection Then
                SQL = SQL & " WHERE FirstName || ' ' || LastName LIKE @searchtext"
            Else
                SQL = SQL & " WHERE FirstName + ' ' + LastName LIKE  @searchtext"
            End If
            Call FixTopLimit(SQL, iSearchCount, cn)
            Call GetQSRows_Emp("%" & sSearchText & "%", SQL, sRootPath, sProjectName, 4, cn, array_Rank, array_html, aryEmpIDs)
        End If

        If array_Rank.Length < iSearchCount Then
            ' Rank 3 gives 97, the largest value among the employee tiers.
            Call GetQSRows_Emp_AllFields(sRootPath, sProjectName, sSearchText, 3, cn, array_Rank, array_html, aryEmpIDs, iSearchCount)
        End If
    End Sub

    Public Sub GetQSRows_Emp(ByVal sSearchText As String, ByVal SQL As String, ByVal sRootPath As String, ByVal sProjectName As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, ByRef array_html() As String, ByRef idArray() As String)
        Dim sEmpFirstname As String
        Dim sEmpLastname As String
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim QS_emp_imgurl As String
        Dim QS_emp_deskname As String
        Dim sResults As String

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@searchtext", sSearchText)
        rs = cmd.ExecuteReader
        While rs.Read = True
            sEmpFirstname = "" & rs.Item("FirstName")
            sEmpLastname = "" & rs.Item("LastName")
            strId = "" & rs.Item("id")
            QS_emp_deskname = "" & rs.Item("deskname")
            QS_emp_imgurl = "" & rs.Item("floor_id")
            ''if employee has already been added, skip to next record, otherwise add the employee.
            If Array.IndexOf(idArray, strId) = -1 Then
                intArrayCount = UBound(array_Rank) + 1

                ReDim Preserve array_Rank(intArrayCount)

                ReDim Preserve array_html(intArrayCount)

                ' The floor name comes straight from the joined _Floors column; an employee
                ' without a floor row gets "No Floor".
                Dim sFloorName As String = "" & rs.Item("floorname")
                If Trim(sFloorName) = "" Then sFloorName = "No Floor"

                ' The profile image is images/<id>.jpg when that file exists under the project
                ' folder, otherwise the shared default picture.
                If File.Exists(sRootPath & sProjectName & "\images\" & strId & ".jpg") Then
                    QS_emp_imgurl = "images/" & strId & ".jpg"
                Else
                    QS_emp_imgurl = "../_engine/images/defaultprofilepic.png"
                End If
                array_Rank(intArrayCount) = 100 - iRank
                ' The employee id is passed through QS_JsArg because it sits inside a
                ' single-quoted JavaScript argument within a double-quoted attribute; the names
                ' are HTML-encoded for display.
                sResults = "<div style=""background-image:url(" & QS_emp_imgurl & ");"" onclick=""QuickSearch_Emp_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "<br/>"
                ' The desk name span appears only when the employee has a desk, while the floor
                ' span is always added.
                If QS_emp_deskname <> "" Then sResults = sResults & "<span>" & HttpUtility.HtmlEncode(QS_emp_deskname) & "</span>"
                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sFloorName) & "</span>"
                sResults = sResults & "</div>"
                array_html(intArrayCount) = sResults

                intArrayCount = UBound(idArray) + 1
                ReDim Preserve idArray(intArrayCount)
                idArray(intArrayCount) = strId
            End If
        End While
        rs.Close()
        cmd.Dispose()
    End Sub


    ''' <summary>
    ''' Fallback employee tier in two passes that share idArray. The first pass runs a LIKE search
    ''' over every text-like or numeric column, and the second finds employees with a true flag
    ''' column whose name contains the search text. Column names and types come from the schema of a
    ''' TOP query on _Employees, leaving out name, id, position, password, security group, location
    ''' and stored image columns. First-pass cards list every searched field whose value contains
    ''' the text; second-pass cards list the matching flag names.
    ''' </summary>
    Public Sub GetQSRows_Emp_AllFields(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sSearchText As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, ByRef array_html() As String, ByRef idArray() As String, ByVal iSearchCount As Integer)
        Dim sEmpFirstname As String
        Dim sEmpLastname As String
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim QS_imgurl As String
        Dim SQL As String
        Dim sResults As String
        Dim sField As String

        Dim aryFieldNames(0) As String
        Dim aryFieldTypes(0) As String
        Dim sTypeName As String
        Dim keycount As Integer
        Dim tfcount As Integer = 0
        Dim aryFloorNames As New ArrayList
        Dim aryFloorIDs As New ArrayList
        Dim sEmpFloorID As String
        Dim sEmpFloorName As String
        Dim sEmpDeskID As String
        Dim sEmpDeskName As String

        ''1.get list of all fields in _employees table, split into 2 arrays, names, and fieldtypes. 


        Call GetFloorArray(cn, aryFloorNames, aryFloorIDs)

        ' Only the schema of this query is used; its rows are never read.
        SQL = "SELECT TOP (" & iSearchCount & ") * from _Employees"
        Call FixTopLimit(SQL, iSearchCount, cn)
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL

        rs = cmd.ExecuteReader

        '--now split fields into 2 arrays of names and types
        ReDim aryFieldNames(rs.FieldCount - 1)
        ReDim aryFieldTypes(rs.FieldCount - 1)
        For keycount = 0 To rs.FieldCount - 1
            Select Case LCase(rs.GetName(keycount))
                ' Columns in this list keep Nothing in both arrays, so they are neither searched
                ' nor shown.
                Case "id", "firstname", "lastname", "floor_id", "top", "left", "width", "height", "password", "desk_id", "securitygroup_id", "picalign", "latitude", "longitude", "sys_adimagebytes"
                Case Else
                    aryFieldNames(keycount) = LCase(rs.GetName(keycount))
                    aryFieldTypes(keycount) = rs.GetDataTypeName(keycount)
            End Select
        Next

        rs.Close()
        cmd.Dispose()


        '2. then loop thru fields looking for any matching records
        SQL = "SELECT TOP (" & iSearchCount & ") * from _Employees WHERE"
        ' Only columns typed nvarchar, float, ntext, text, real or numeric are searched, and each
        ' gets the same %text% parameter.
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            If sTypeName = "nvarchar" Or sTypeName = "float" Or sTypeName = "ntext" Or sTypeName = "text" Or sTypeName = "real" Or sTypeName = "numeric" Then
                SQL = SQL & " [" & aryFieldNames(keycount) & "] Like @searchtext Or"
            End If
        Next

        ' Removes the trailing " Or" left by the last column added.
        SQL = Left(SQL, Len(SQL) - 3)
        Call FixTopLimit(SQL, iSearchCount, cn)
        '---Execute Search---
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        ' The search text is wrapped in % on both sides for a contains match in every column.
        cmd.Parameters.AddWithValue("@searchtext", "%" & sSearchText & "%")
        rs = cmd.ExecuteReader
        While rs.Read() = True
            sEmpFirstname = "" & rs.Item("FirstName")
            sEmpLastname = "" & rs.Item("LastName")
            strId = "" & rs.Item("id")
            If Array.IndexOf(idArray, strId) = -1 Then
                intArrayCount = UBound(array_Rank) + 1
                ReDim Preserve array_Rank(intArrayCount)
                ReDim Preserve array_html(intArrayCount)
                sEmpDeskID = "" & rs.Item("desk_id")
                sEmpFloorID = "" & rs.Item("floor_id")
                sEmpFloorName = ""
                ' Floor ids were stored as strings by GetFloorArray, so the id read with "" & can
                ' be found in the list.
                Dim floorindex As Integer = aryFloorIDs.IndexOf(sEmpFloorID)
                If (floorindex <> "-1") Then
                    sEmpFloorName = aryFloorNames(floorindex)
                End If
                If Trim(sEmpFloorName) = "" Then sEmpFloorName = "No Floor"
                ' Each card costs one more query to fetch the desk name. GetEmpDeskName yields
                ' Nothing for an unknown or empty desk id, which the <> "" test below treats as
                ' empty, because VB string comparison treats Nothing as an empty string.
                sEmpDeskName = GetEmpDeskName(sEmpDeskID, cn)


                If File.Exists(sRootPath & sProjectName & "\images\" & strId & ".jpg") Then
                    QS_imgurl = "images/" & strId & ".jpg"
                Else
                    QS_imgurl = "../_engine/images/defaultprofilepic.png"
                End If

                array_Rank(intArrayCount) = 100 - iRank
                ''stash search results in array
                sResults = ""
                sResults = sResults & "<div style="" background-image:url(" & QS_imgurl & ");"" onclick=""QuickSearch_Emp_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "<br/>"

                If sEmpDeskName <> "" Then
                    sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sEmpDeskName) & "</span>"
                End If
                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sEmpFloorName) & "</span>"

                ''scan fields for matching text
                For keycount = 0 To aryFieldNames.Length - 1
                    If aryFieldNames(keycount) <> "" Then
                        ' Each searched field is lowercased before it is tested and displayed, and
                        ' values over 20 characters are cut to 18 plus "..". Unlike the
                        ' available-desk cards, there is no cap on the number of snippets.
                        sField = LCase("" & rs.Item(aryFieldNames(keycount)))
                        If sField.IndexOf(LCase(sSearchText)) > -1 Then
                            If (sField.Length > 20) Then
                                sField = Left(sField, 18) & ".."
                            End If
                            sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "=" & HttpUtility.HtmlEncode(sField) & "</span>"
                        End If
                    End If
                Next
                sResults = sResults & "</div>"
                array_html(intArrayCount) = sResults
                intArrayCount = UBound(idArray) + 1
                ReDim Preserve idArray(intArrayCount)
                idArray(intArrayCount) = strId

            End If

        End While
        rs.Close()
        cmd.Dispose()

        ''3. then look for records with bit 
        SQL = "SELECT TOP (" & iSearchCount & ") * FROM [_Employees] WHERE"

        ' Flag pass: a bit or integer column qualifies when its lowercase name contains
        ' sSearchText as typed, so "park" finds a column named parking while "Park" does not.
        ' tfcount counts the qualifying columns, and with none the pass is skipped.
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            sField = LCase(aryFieldNames(keycount))
            If sTypeName = "bit" Or sTypeName = "integer" Then
                If (sField.IndexOf(sSearchText) > -1) Then
                    SQL = SQL & " ([" & aryFieldNames(keycount) & "] = 'true' OR [" & aryFieldNames(keycount) & "] = 1) or"
                    tfcount = tfcount + 1
                End If
            End If
        Next

        ' Removes the trailing " or" before running the flag query.
        If tfcount > 0 Then
            SQL = Left(SQL, Len(SQL) - 3)
            Call FixTopLimit(SQL, iSearchCount, cn)
            '---Execute Search---
            cmd = cn.CreateCommand()
            cmd.CommandText = SQL
            rs = cmd.ExecuteReader
            While rs.Read() = True
                sEmpFirstname = "" & rs.Item("FirstName")
                sEmpLastname = "" & rs.Item("LastName")
                strId = "" & rs.Item("id")

                ' Cards from this pass show the name and the matching flag names only, with no
                ' desk or floor span.
                If Array.IndexOf(idArray, strId) = -1 Then
                    intArrayCount = UBound(array_Rank) + 1
                    ReDim Preserve array_Rank(intArrayCount)
                    ReDim Preserve array_html(intArrayCount)

                    If File.Exists(sRootPath & sProjectName & "\images\" & strId & ".jpg") Then
                        QS_imgurl = "images/" & strId & ".jpg"
                    Else
                        QS_imgurl = "../_engine/images/defaultprofilepic.png"
                    End If

                    array_Rank(intArrayCount) = 100 - iRank
                    sResults = ""

                    ''stash search results in array
                    sResults = sResults & "<div style="" background-image:url(" & QS_imgurl & ");"" onclick=""QuickSearch_Emp_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "<br/>"

                    For keycount = 0 To aryFieldNames.Length - 1
                        sField = LCase(aryFieldNames(keycount))
                        If sField <> "" And (LCase(aryFieldTypes(keycount)) = "bit" Or LCase(aryFieldTypes(keycount)) = "integer") Then
                            If (sField.IndexOf(sSearchText) > -1) Then
                                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "</span>"
                            End If
                        End If
                    Next
                    sResults = sResults & "</div>"
                    array_html(intArrayCount) = sResults
                    intArrayCount = UBound(idArray) + 1
                    ReDim Preserve idArray(intArrayCount)
                    idArray(intArrayCount) = strId

                End If

            End While
            rs.Close()
            cmd.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Looks up a desk's name by id with one parameterized query. When no row matches, sDeskName is
    ''' never assigned and the function returns Nothing.
    ''' </summary>
    Public Function GetEmpDeskName(ByVal sDeskID As String, ByVal cn As Object) As String
        Dim sDeskName As String
        Dim SQL As String = "SELECT deskname from _Desks WHERE desk_id = @deskid"
        Dim rs As Object
        Dim cmd As Object

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@deskid", sDeskID)


        rs = cmd.ExecuteReader
        If rs.Read = True Then
            sDeskName = "" & rs.Item("deskname")
        End If
        rs.Close()
        cmd.Dispose()
        Return sDeskName
    End Function


    ''' <summary>
    ''' Returns the desk_id of the employee with the given id as a string; no matching employee, or
    ''' a NULL column, gives an empty string.
    ''' </summary>
    Public Function GetDeskIDFromEmpID(ByVal sEmpID As String, ByVal cn As Object) As String
        Dim sDeskID As String = ""
        Dim SQL As String
        Dim cmd As Object
        Dim rs As Object

        SQL = "SELECT desk_id from _Employees WHERE id = @empid"
        cmd = cn.CreateCommand()
        cmd.Parameters.AddWithValue("@empid", sEmpID)
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        If rs.Read = True Then
            sDeskID = "" & rs.Item("desk_id")
        End If
        rs.Close()
        cmd.Dispose()
        Return sDeskID

    End Function

    ''' <summary>
    ''' Asset tiers share aryPassArrayId: an exact name scores 92 and a name prefix 94, while the
    ''' contains tier (97) and the any-field tier (98) run only while array_Rank holds fewer than
    ''' iSearchCount entries. Unlike the employee and desk tiers, the name queries carry no TOP
    ''' clause.
    ''' </summary>
    Public Sub GetQS_Assets(ByVal sRootPath As String, ByVal sProjectName As String, ByVal cn As Object, ByVal sSearchText As String, ByRef array_Rank() As Single, ByRef array_html() As String, ByVal iSearchCount As Integer)
        ''Assets Query - search equals
        Dim aryPassArrayId(0) As String
        Dim SQL As String = ""

        SQL = "SELECT _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id WHERE [Name] =  @searchtext"
        Call GetQSRows_Asset(sSearchText, SQL, sRootPath, sProjectName, 8, cn, array_Rank, array_html, aryPassArrayId)

        ''Assets Query - begins with
        SQL = "SELECT _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id WHERE [Name] like  @searchtext"
        Call GetQSRows_Asset(sSearchText & "%", SQL, sRootPath, sProjectName, 6, cn, array_Rank, array_html, aryPassArrayId)

        If array_Rank.Length < iSearchCount Then
            ''Assets Query - contains
            SQL = "SELECT _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id WHERE [Name] like  @searchtext"
            Call GetQSRows_Asset("%" & sSearchText & "%", SQL, sRootPath, sProjectName, 3, cn, array_Rank, array_html, aryPassArrayId)
        End If

        If array_Rank.Length < iSearchCount Then
            Call GetQSRows_Asset_AllFields(sRootPath, sProjectName, sSearchText, 2, cn, array_Rank, array_html, aryPassArrayId, iSearchCount)
        End If
    End Sub

    ''builds a part of the html response and adds data to ref parameters array_Rank and array_html
    Public Sub GetQSRows_Asset(ByVal sSearchText As String, ByVal SQL As String, ByVal sRootPath As String, ByVal sProjectName As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, ByRef array_html() As String, ByRef idArray() As String)
        ' The asset's name column becomes the card title.
        Dim sAssetDeskname As String
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim sImgUrl As String

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        ' The caller puts any wildcards into sSearchText, so the same helper serves the exact,
        ' prefix and contains tiers.
        cmd.Parameters.AddWithValue("@searchtext", sSearchText)
        rs = cmd.ExecuteReader
        While rs.Read = True
            sAssetDeskname = "" & rs.Item("name")
            strId = "" & rs.Item("asset_id")
            ' An asset already carded by an earlier tier keeps its first rank and is skipped here.
            If Array.IndexOf(idArray, strId) = -1 Then
                ''if asset has already been added, skip it, otherwise add the asset.
                intArrayCount = UBound(array_Rank) + 1

                ReDim Preserve array_Rank(intArrayCount)

                ReDim Preserve array_html(intArrayCount)

                Dim sFloorName As String = "" & rs.Item("floorname")
                If Trim(sFloorName) = "" Then sFloorName = "No Floor"

                ' Asset images are looked up only as .png, falling back to the shared default
                ' asset picture.
                If File.Exists(sRootPath & sProjectName & "\images\asset" & strId & ".png") Then
                    sImgUrl = "images/asset" & strId & ".png"
                Else
                    sImgUrl = "../_engine/images/defaultassetpic.png"
                End If
                array_Rank(intArrayCount) = 100 - iRank
                ' An asset card carries only its name and floor name; the asset id goes to the
                ' click handler through QS_JsArg.
                array_html(intArrayCount) = "<div style=""background-image:url(" & sImgUrl & ");"" onclick=""QuickSearch_Asset_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sAssetDeskname) & "<br/><span>" & HttpUtility.HtmlEncode(sFloorName) & "</span></div>"
                intArrayCount = UBound(idArray) + 1
                ReDim Preserve idArray(intArrayCount)
                idArray(intArrayCount) = strId
            End If
        End While
        rs.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Fallback asset tier in two passes sharing idArray, built the same way as the employee
    ''' fallback. Columns come from the schema of _Assets joined to _Floors, so floorname is also
    ''' searched and shown; asset_id, floor_id, assetname and position or size columns are left out.
    ''' Cards list the matching field values in the first pass and the matching flag names in the
    ''' second.
    ''' </summary>
    Public Sub GetQSRows_Asset_AllFields(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sSearchText As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, ByRef array_html() As String, ByRef idArray() As String, ByVal iSearchCount As Integer)
        Dim sAssetDeskname As String
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim sImgUrl As String
        Dim SQL As String
        Dim sResults As String
        Dim sField As String

        Dim aryFieldNames(0) As String
        Dim aryFieldTypes(0) As String
        Dim sTypeName As String
        Dim keycount As Integer
        Dim tfcount As Integer = 0


        ''1.get list of all fields in _Assets table, split into 2 arrays, names, and fieldtypes. 
        SQL = "SELECT _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id"
        ' This query is read only for its schema, so no row limit is needed.
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL

        rs = cmd.ExecuteReader

        '--now split fields into 2 arrays of names and types
        ReDim aryFieldNames(rs.FieldCount - 1)
        ReDim aryFieldTypes(rs.FieldCount - 1)
        For keycount = 0 To rs.FieldCount - 1
            Select Case LCase(rs.GetName(keycount))

                Case "asset_id", "floor_id", "assetname", "top", "left", "width", "height"
                Case Else
                    aryFieldNames(keycount) = LCase(rs.GetName(keycount))
                    aryFieldTypes(keycount) = rs.GetDataTypeName(keycount)
            End Select
        Next

        rs.Close()
        cmd.Dispose()

        '2. then loop thru fields looking for any matching records
        SQL = "SELECT TOP (" & iSearchCount & ") _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id WHERE"
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            'do not search fields of timestamp type
            If sTypeName = "nvarchar" Or sTypeName = "float" Or sTypeName = "ntext" Or sTypeName = "text" Or sTypeName = "real" Or sTypeName = "numeric" Then
                SQL = SQL & " [" & aryFieldNames(keycount) & "] like @searchtext or"
            End If
        Next

        ' Removes the trailing " or" before the limit step and execution.
        SQL = Left(SQL, Len(SQL) - 3)
        Call FixTopLimit(SQL, iSearchCount, cn)
        '---Execute Search---
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@searchtext", "%" & sSearchText & "%")
        rs = cmd.ExecuteReader
        While rs.Read = True
            sAssetDeskname = "" & rs.Item("name")
            strId = "" & rs.Item("asset_id")
            If Array.IndexOf(idArray, strId) = -1 Then
                intArrayCount = UBound(array_Rank) + 1
                ReDim Preserve array_Rank(intArrayCount)
                ReDim Preserve array_html(intArrayCount)
                If File.Exists(sRootPath & sProjectName & "\images\asset" & strId & ".png") Then
                    sImgUrl = "images/asset" & strId & ".png"
                Else
                    sImgUrl = "../_engine/images/defaultassetpic.png"
                End If
                array_Rank(intArrayCount) = 100 - iRank
                sResults = ""
                sResults = sResults & "<div style=""background-image:url(" & sImgUrl & ");"" onclick=""QuickSearch_Asset_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sAssetDeskname) & "<br/>"
                ''scan fields for matching text
                For keycount = 0 To aryFieldNames.Length - 1
                    If aryFieldNames(keycount) <> "" Then
                        sField = LCase("" & rs.Item(aryFieldNames(keycount)))
                        ' The search text is lowercased to match the lowercased field value, so
                        ' the snippet test ignores case.
                        If sField.IndexOf(LCase(sSearchText)) > -1 Then
                            If (sField.Length > 20) Then
                                sField = Left(sField, 18) & ".."
                            End If
                            sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "=" & HttpUtility.HtmlEncode(sField) & "</span>"
                        End If
                    End If
                Next

                sResults = sResults & "</div>"
                array_html(intArrayCount) = sResults

                intArrayCount = UBound(idArray) + 1
                ReDim Preserve idArray(intArrayCount)
                idArray(intArrayCount) = strId

            End If

        End While
        rs.Close()
        cmd.Dispose()


        ''3. then look for records with bit field type where search term is integer - need to escape out of the [] and the quotes
        SQL = "SELECT TOP (" & iSearchCount & ") _Assets.*, _Floors.floorname FROM _Assets LEFT OUTER JOIN _Floors ON _Assets.Floor_Id = _Floors.floor_id WHERE"
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            sField = LCase(aryFieldNames(keycount))
            If sTypeName = "bit" Or sTypeName = "integer" Then
                ' As in the other flag passes, the lowercase column name must contain the search
                ' text as typed.
                If (sField.IndexOf(sSearchText) > -1) Then
                    SQL = SQL & " ([" & aryFieldNames(keycount) & "] = 'true' OR [" & aryFieldNames(keycount) & "] = 1) or"
                    tfcount = tfcount + 1
                End If
            End If
        Next

        ' The flag query runs only when at least one column qualified.
        If tfcount > 0 Then
            SQL = Left(SQL, Len(SQL) - 3)
            Call FixTopLimit(SQL, iSearchCount, cn)

            cmd = cn.CreateCommand()
            cmd.CommandText = SQL

            rs = cmd.ExecuteReader
            While rs.Read = True
                sAssetDeskname = "" & rs.Item("name")
                strId = "" & rs.Item("asset_id")
                If Array.IndexOf(idArray, strId) = -1 Then
                    intArrayCount = UBound(array_Rank) + 1
                    ReDim Preserve array_Rank(intArrayCount)
                    ReDim Preserve array_html(intArrayCount)

                    If File.Exists(sRootPath & sProjectName & "\images\asset" & strId & ".png") Then
                        sImgUrl = "images/asset" & strId & ".png"
                    Else
                        sImgUrl = "../_engine/images/defaultassetpic.png"
                    End If
                    array_Rank(intArrayCount) = 100 - iRank
                    sResults = ""
                    sResults = sResults & "<div style=""background-image:url(" & sImgUrl & ");"" onclick=""QuickSearch_Asset_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sAssetDeskname) & "<br/>"
                    For keycount = 0 To aryFieldNames.Length - 1
                        sField = LCase(aryFieldNames(keycount))
                        If sField <> "" And (LCase(aryFieldTypes(keycount)) = "bit" Or LCase(aryFieldTypes(keycount)) = "integer") Then
                            If (sField.IndexOf(sSearchText) > -1) Then
                                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "</span>"
                            End If
                        End If
                    Next
                    sResults = sResults & "</div>"
                    array_html(intArrayCount) = sResults
                    intArrayCount = UBound(idArray) + 1
                    ReDim Preserve idArray(intArrayCount)
                    idArray(intArrayCount) = strId
                End If

            End While
            rs.Close()
            cmd.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Desk results start with bookable desks when the session permissions object allows booking
    ''' and bSearch_Bookings is set. The id array is then shared with four desk tiers, so a desk
    ''' already shown as available is not shown again as a plain desk. An exact name scores 93 and a
    ''' prefix 95, while the contains tier (run while fewer than six results) and the any-field tier
    ''' (run while fewer than iSearchCount) both score 97.
    ''' </summary>
    Public Sub GetQS_Desks(ByVal sRootPath As String, ByVal sProjectName As String, ByVal cn As Object, ByVal sSearchText As String, ByRef array_Rank() As Single, ByRef array_html() As String, ByVal dtSearchDateStart As DateTime, ByVal dtSearchDateEnd As DateTime, ByVal sCurrentFloorID As String, ByVal page As Page, ByVal bSearch_Bookings As Boolean, ByVal iSearchCount As Integer)
        Dim SQL As String = ""
        ' The id array starts with one empty slot; ids are stored from index 1 upward.
        Dim aryDeskIdtoPass(0) As String

        ''available desks 
        If page.Session(sProjectName & "_Permissions").Can_Book = True And bSearch_Bookings Then
            ' Passes iRank 6, so available desks get 94, or 91 on sCurrentFloorID, values below
            ' those of every plain desk tier.
            Call GetQS_AvailableDesks(sRootPath, sProjectName, 6, cn, sSearchText, array_Rank, array_html, dtSearchDateStart, dtSearchDateEnd, sCurrentFloorID, aryDeskIdtoPass, page, iSearchCount)
        End If


        ' The joins add the floor name and any assigned employee; a desk with several employees
        ' returns several rows, but GetQSRows_Desk keeps only the first.
        SQL = "SELECT TOP (" & iSearchCount & ") _Desks.*, _Floors.FloorName, _Floors.Floor_id, _Employees.id, _Employees.FirstName, _Employees.LastName FROM  _Desks LEFT OUTER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE [deskname] = @searchtext"
        Call FixTopLimit(SQL, iSearchCount, cn)
        Call GetQSRows_Desk(sSearchText, SQL, sRootPath, sProjectName, 7, cn, array_Rank, array_html, aryDeskIdtoPass)


        SQL = "SELECT TOP (" & iSearchCount & ") _Desks.*, _Floors.FloorName, _Floors.Floor_id, _Employees.id, _Employees.FirstName, _Employees.LastName FROM  _Desks LEFT OUTER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE [deskname] like @searchtext"
        Call FixTopLimit(SQL, iSearchCount, cn)
        ' The trailing % turns the LIKE into a begins-with match on the desk name.
        Call GetQSRows_Desk(sSearchText & "%", SQL, sRootPath, sProjectName, 5, cn, array_Rank, array_html, aryDeskIdtoPass)

        If array_Rank.Length < 6 Then
            SQL = "SELECT TOP (" & iSearchCount & ") _Desks.*, _Floors.FloorName, _Floors.Floor_id, _Employees.id, _Employees.FirstName, _Employees.LastName FROM  _Desks LEFT OUTER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE [deskname] like @searchtext"
            Call FixTopLimit(SQL, iSearchCount, cn)
            Call GetQSRows_Desk("%" & sSearchText & "%", SQL, sRootPath, sProjectName, 3, cn, array_Rank, array_html, aryDeskIdtoPass)
        End If

        If array_Rank.Length < iSearchCount Then
            Call GetQSRows_Desk_AllFields(sRootPath, sProjectName, sSearchText, 3, cn, array_Rank, array_html, aryDeskIdtoPass, iSearchCount)
        End If

    End Sub

    ''' <summary>
    ''' Runs one desk query and appends a card for each desk_id not yet in idArray: the desk name,
    ''' the floor name, and the assigned employee's name when the joined employee id is present. The
    ''' image follows the same jpg, png, inline SVG order as the available-desk cards, and the rank
    ''' is 100 - iRank.
    ''' </summary>
    Public Sub GetQSRows_Desk(ByVal sSearchText As String, ByVal SQL As String, ByVal sRootPath As String, ByVal sProjectName As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, _
                                 ByRef array_html() As String, ByRef idArray() As String)
        Dim sEmpFirstname As String
        Dim sEmpLastname As String
        Dim sDeskName As String
        Dim strId As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim sDeskimg As String
        Dim sEmpId As String
        Dim sResults As String

        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@searchtext", sSearchText)
        rs = cmd.ExecuteReader
        While rs.Read = True
            sEmpFirstname = "" & rs.Item("FirstName")
            sEmpLastname = "" & rs.Item("LastName")
            sEmpId = "" & rs.Item("id")
            sDeskName = "" & rs.Item("deskname")
            strId = "" & rs.Item("desk_id")
            Dim sDeskImgFilename As String = "" & rs.Item("floor_id")


            ' Rows repeated by the employee join, and desks already listed as available, are
            ' skipped here.
            If Array.IndexOf(idArray, strId) = -1 Then
                intArrayCount = UBound(array_Rank) + 1

                ReDim Preserve array_Rank(intArrayCount)

                ReDim Preserve array_html(intArrayCount)

                Dim sFloorName As String = "" & rs.Item("floorname")
                If Trim(sFloorName) = "" Then sFloorName = "No Floor"

                If File.Exists(sRootPath & sProjectName & "\images\desk" & strId & ".jpg") Then
                    sDeskimg = "images/desk" & strId & ".jpg"
                ElseIf File.Exists(sRootPath & sProjectName & "\images\desk" & strId & ".png") Then
                    sDeskimg = "images/desk" & strId & ".png"
                Else
                    sDeskimg = "data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='32' height='32' viewBox='0 0 32 32'%3E%3Crect x='4' y='8' width='24' height='13' rx='2' fill='%23a8b8c8' opacity='0.5'/%3E%3Cpath d='M10 21 Q16 28 22 21' stroke='%23a8b8c8' stroke-width='2.5' fill='none' stroke-linecap='round' opacity='0.5'/%3E%3C/svg%3E"
                End If

                array_Rank(intArrayCount) = 100 - iRank

                sResults = "<div style=""background-image:url(" & sDeskimg & ");"" onclick=""QuickSearch_Desk_Clicked('" & QS_JsArg(strId) & "')"">" & HttpUtility.HtmlEncode(sDeskName) & "<br/>"
                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sFloorName) & "</span>"
                'add employee name
                If sEmpId <> "" Then
                    sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "</span>"
                End If
                sResults = sResults & "</div>"
                array_html(intArrayCount) = sResults

                intArrayCount = UBound(idArray) + 1
                ReDim Preserve idArray(intArrayCount)
                idArray(intArrayCount) = strId
            End If

        End While
        rs.Close()
        cmd.Dispose()

    End Sub

    ''append array data to global arrays storing results, ignore deskids already in results
    'sSearchText = text typed into search box
    Public Sub GetQSRows_Desk_AllFields(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sSearchText As String, ByVal iRank As Integer, ByVal cn As Object, ByRef array_Rank() As Single, _
                                        ByRef array_html() As String, ByRef idArray() As String, ByVal iSearchCount As Integer)

        Dim sEmpFirstname As String
        Dim sEmpLastname As String
        Dim sDeskName As String
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim sDeskimg As String
        Dim sEmpId As String
        Dim SQL As String
        Dim sResults As String
        Dim sField As String

        ' Fallback desk tier in two passes sharing idArray: a LIKE search over the text-like and
        ' numeric desk columns, then a true-flag search over bit and integer columns whose names
        ' contain the search text. The schema columns come from _Desks only; id, floor, deskname
        ' and position columns are left out.
        Dim aryFieldNames(0) As String
        Dim aryFieldTypes(0) As String
        Dim sTypeName As String
        Dim keycount As Integer
        Dim tfcount As Integer = 0
        ' Floor lookups here use plain string arrays instead of GetFloorArray; index 0 stays
        ' Nothing and the floors fill indexes 1 upward.
        Dim aryFloorNames(0) As String
        Dim aryFloorIDs(0) As String
        Dim sFloorName As String
        Dim sDeskID As String
        Dim sFloorID As String = ""
        Dim sResults_1row As String

        ''1.get list of all fields in _Desks table, split into 2 arrays, names, and fieldtypes. 
        SQL = "SELECT _Desks.* FROM _Desks LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id"
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL

        rs = cmd.ExecuteReader

        '--now split fields into 2 arrays of names and types
        ReDim aryFieldNames(rs.FieldCount - 1)
        ReDim aryFieldTypes(rs.FieldCount - 1)
        For keycount = 0 To rs.FieldCount - 1
            Select Case LCase(rs.GetName(keycount))

                Case "desk_id", "floor_id", "top", "left", "width", "height", "deskname", "picalign"
                Case Else
                    aryFieldNames(keycount) = LCase(rs.GetName(keycount))
                    aryFieldTypes(keycount) = rs.GetDataTypeName(keycount)
            End Select
        Next

        rs.Close()
        cmd.Dispose()

        ''2. build arrays of floorids and floornames - store with same array index for easy lookup
        SQL = "SELECT floor_id, floorname FROM _Floors"
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs = cmd.ExecuteReader
        While rs.Read = True
            ' Each row grows both arrays by one and writes the new last slot, so after two floors
            ' each array has length 3 with the floors at indexes 1 and 2.
            ReDim Preserve aryFloorNames(aryFloorNames.Length)
            ReDim Preserve aryFloorIDs(aryFloorIDs.Length)
            aryFloorIDs(aryFloorIDs.Length - 1) = "" & rs.Item("floor_id")
            aryFloorNames(aryFloorNames.Length - 1) = "" & rs.Item("floorname")
        End While

        rs.Close()
        cmd.Dispose()


        ''3.loop thru desk record fields looking for any matching records
        SQL = "SELECT _Desks.*, _Employees.id, _Employees.FirstName, _Employees.LastName FROM _Desks LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE"
        ' Columns are qualified with [_Desks] because the join also brings in _Employees columns.
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            If sTypeName = "nvarchar" Or sTypeName = "float" Or sTypeName = "ntext" Or sTypeName = "text" Or sTypeName = "real" Or sTypeName = "numeric" Then
                SQL = SQL & " [_Desks].[" & aryFieldNames(keycount) & "] like @searchtext or"
            End If
        Next
        ' The query runs only when at least one column was added; otherwise SQL still ends in
        ' WHERE and this pass is skipped. This pass has no TOP limit, so every matching desk is
        ' read.
        If LCase(Right(SQL, 3)) = " or" Then
            SQL = Left(SQL, Len(SQL) - 3)
            cmd = cn.CreateCommand()
            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@searchtext", "%" & sSearchText & "%")
            rs = cmd.ExecuteReader
            While rs.Read() = True
                sEmpFirstname = "" & rs.Item("FirstName")
                sEmpLastname = "" & rs.Item("LastName")
                sEmpId = "" & rs.Item("id")
                sDeskName = "" & rs.Item("deskname")
                sDeskID = "" & rs.Item("desk_id")
                sFloorID = "" & rs.Item("floor_id")
                If Array.IndexOf(idArray, sDeskID) = -1 Then
                    intArrayCount = UBound(array_Rank) + 1


                    ReDim Preserve array_Rank(intArrayCount)

                    ReDim Preserve array_html(intArrayCount)


                    ' Floor ids were read as strings, and Array.IndexOf compares them by value
                    ' against the stored ids.
                    Dim floorindex As Integer = Array.IndexOf(aryFloorIDs, sFloorID)
                    If floorindex > -1 Then
                        sFloorName = aryFloorNames(floorindex)
                    Else
                        sFloorName = ""
                    End If
                    If Trim(sFloorName) = "" Then sFloorName = "No Floor"

                    ' Only the .jpg image is checked in this helper; without it the inline SVG
                    ' placeholder is used.
                    If File.Exists(sRootPath & sProjectName & "\images\desk" & sDeskID & ".jpg") Then
                        sDeskimg = "images/desk" & sDeskID & ".jpg"
                    Else
                        sDeskimg = "data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='32' height='32' viewBox='0 0 32 32'%3E%3Crect x='4' y='8' width='24' height='13' rx='2' fill='%23a8b8c8' opacity='0.5'/%3E%3Cpath d='M10 21 Q16 28 22 21' stroke='%23a8b8c8' stroke-width='2.5' fill='none' stroke-linecap='round' opacity='0.5'/%3E%3C/svg%3E"
                    End If

                    array_Rank(intArrayCount) = 100 - iRank
                    ''stash search results in array
                    sResults_1row = ""
                    sResults_1row = sResults_1row & "<div style=""background-image:url(" & sDeskimg & ");"""
                    sResults_1row = sResults_1row & " onclick =""QuickSearch_Desk_Clicked('" & QS_JsArg(sDeskID) & "')"">" & HttpUtility.HtmlEncode(sDeskName) & "<br/>"

                    If sEmpId <> "" Then
                        sResults_1row = sResults_1row & "<span>" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "</span>"
                    End If
                    ' The desk id is recorded before the card is finished, and intArrayCount now
                    ' indexes idArray, which is why the card is stored through UBound(array_html)
                    ' below.
                    intArrayCount = UBound(idArray) + 1
                    ReDim Preserve idArray(intArrayCount)
                    idArray(intArrayCount) = sDeskID

                    sResults_1row = sResults_1row & "<span>" & HttpUtility.HtmlEncode(sFloorName) & "</span>"
                    'Now scan desk record for search term and add to search result. 
                    For keycount = 0 To aryFieldNames.Length - 1
                        If aryFieldNames(keycount) <> "" Then
                            sField = LCase("" & rs.Item(aryFieldNames(keycount)))
                            If sField.IndexOf(LCase(sSearchText)) > -1 Then
                                If (sField.Length > 20) Then
                                    sField = Left(sField, 18) & ".."
                                End If
                                sResults_1row = sResults_1row & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "=" & HttpUtility.HtmlEncode(sField) & "</span>"
                            End If
                        End If
                    Next
                    sResults_1row = sResults_1row & "</div>"
                    ' UBound(array_html) is the slot created for this row, since nothing else
                    ' grows array_html in between.
                    array_html(UBound(array_html)) = sResults_1row

                End If
            End While
            rs.Close()
            cmd.Dispose()
        End If

        ''4. then look for records with bit field type where search term is integer - need to escape out of the [] and the quotes
        SQL = "SELECT TOP (" & iSearchCount & ") _Desks.*, _Floors.FloorName, _Floors.Floor_id, _Employees.id, _Employees.FirstName, _Employees.LastName FROM  _Desks LEFT OUTER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id WHERE"

        ' The flag pass joins _Floors as well, but its cards show no floor name.
        For keycount = 0 To aryFieldNames.Length - 1
            sTypeName = LCase(aryFieldTypes(keycount))
            sField = LCase(aryFieldNames(keycount))
            ' As in the other flag passes, the lowercase column name must contain the search text
            ' exactly as typed.
            If sTypeName = "bit" Or sTypeName = "integer" Then
                If (sField.IndexOf(sSearchText) > -1) Then
                    SQL = SQL & " ([" & aryFieldNames(keycount) & "] = 'true' OR [" & aryFieldNames(keycount) & "] = 1) or"
                    tfcount = tfcount + 1
                End If
            End If
        Next

        If tfcount > 0 Then
            SQL = Left(SQL, Len(SQL) - 3)
            Call FixTopLimit(SQL, iSearchCount, cn)
            cmd = cn.CreateCommand()
            cmd.CommandText = SQL
            rs = cmd.ExecuteReader
            While rs.Read = True
                sEmpFirstname = "" & rs.Item("FirstName")
                sEmpLastname = "" & rs.Item("LastName")
                sEmpId = "" & rs.Item("id")
                sDeskName = "" & rs.Item("deskname")
                sDeskID = "" & rs.Item("desk_id")
                sFloorID = "" & rs.Item("floor_ID")
                If Array.IndexOf(idArray, sDeskID) = -1 Then
                    intArrayCount = UBound(array_Rank) + 1

                    ReDim Preserve array_Rank(intArrayCount)

                    ReDim Preserve array_html(intArrayCount)
                    If File.Exists(sRootPath & sProjectName & "\images\desk" & sDeskID & ".jpg") Then
                        sDeskimg = "images/desk" & sDeskID & ".jpg"
                    Else
                        sDeskimg = "data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='32' height='32' viewBox='0 0 32 32'%3E%3Crect x='4' y='8' width='24' height='13' rx='2' fill='%23a8b8c8' opacity='0.5'/%3E%3Cpath d='M10 21 Q16 28 22 21' stroke='%23a8b8c8' stroke-width='2.5' fill='none' stroke-linecap='round' opacity='0.5'/%3E%3C/svg%3E"
                    End If

                    array_Rank(intArrayCount) = 100 - iRank
                    sResults = ""
                    sResults = sResults & "<div style=""background-image:url(" & sDeskimg & ");"""
                    ' In this pass a desk with an assigned employee opens the employee when
                    ' clicked, and a free desk opens the desk.
                    If sEmpId = "" Then
                        sResults = sResults & " onclick =""QuickSearch_Desk_Clicked('" & QS_JsArg(sDeskID) & "')"">" & HttpUtility.HtmlEncode(sDeskName) & "<br/>"
                    Else
                        sResults = sResults & " onclick=""QuickSearch_Emp_Clicked('" & QS_JsArg(sEmpId) & "')"">" & HttpUtility.HtmlEncode(sDeskName) & "<br/>"
                        sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sEmpFirstname) & " " & HttpUtility.HtmlEncode(sEmpLastname) & "</span>"
                    End If

                    For keycount = 0 To aryFieldNames.Length - 1
                        sField = LCase(aryFieldNames(keycount))
                        If sField <> "" And (LCase(aryFieldTypes(keycount)) = "bit" Or LCase(aryFieldTypes(keycount)) = "integer") Then
                            If (sField.IndexOf(sSearchText) > -1) Then
                                sResults = sResults & "<span>" & HttpUtility.HtmlEncode(aryFieldNames(keycount)) & "</span>"
                            End If
                        End If
                    Next
                    sResults = sResults & "</div>"
                    array_html(intArrayCount) = sResults
                    intArrayCount = UBound(idArray) + 1
                    ReDim Preserve idArray(intArrayCount)
                    idArray(intArrayCount) = sDeskID


                End If
            End While
            rs.Close()
            cmd.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Builds one card per booking id returned by QS_GetMatchingBookings. Each booking is reloaded
    ''' with its employee and desk, given a date text, floor name and image, and appended with rank
    ''' 92 plus 0.01 for each position in the id list, so earlier bookings get smaller values.
    ''' Recurring bookings show their stored recurrence text instead of a date.
    ''' </summary>
    Public Sub GetQS_Bookings(ByVal sRootPath As String, ByVal sProjectName As String, ByVal cn As Object, ByVal sSearchText As String, ByRef array_Rank() As Single, ByRef array_html() As String, _
                              ByVal dtSearchDateStart As DateTime, ByVal dtSearchDateEnd As DateTime, ByVal page As Page, ByVal iSearchCount As Integer)
        ''find upcoming and recurring bookings of employees whose name contains the search text
        Dim intArrayCount As Integer
        Dim cmd As Object
        Dim rs As Object
        Dim sBooking_imgUrl As String
        Dim SQL As String = ""
        Dim sBookingDeskId As String
        Dim sResults As String = ""

        Dim sBookingName As String = ""
        Dim sBookingLastname As String = ""
        Dim sBookingEmployeeID As String = ""
        Dim dtStartTime As DateTime
        Dim dtEndTime As DateTime
        Dim sbookingdeskname As String = ""
        Dim sBooking_BookingType As String = ""
        Dim sBooking_Recurrence As String = ""
        Dim sBookingTime_multi As String
        Dim sBookingDeskFloor As String = ""

        Dim aryBookingIDs(0) As String
        Dim sBookingids As New ArrayList
        Dim keycount As Integer
        Dim rankWeight As Single = 0
        ' iRank 8 gives the base rank 100 - 8 = 92.
        Dim iRank As Integer : iRank = 8
        Dim aryFloorNames As New ArrayList
        Dim aryFloorIDs As New ArrayList
        Dim sFloorName As String = ""

        '--get floor ids in arrays
        Call GetFloorArray(cn, aryFloorNames, aryFloorIDs)
        ''get array of booking ids whose employees match the searchstring
        Call QS_GetMatchingBookings(cn, sSearchText, dtSearchDateStart, dtSearchDateEnd, sBookingids, iSearchCount)
        For keycount = 0 To sBookingids.Count - 1
            ' rankWeight grows before the row is read, so an id that yields no row still uses up a
            ' step: the third id gets 92.03 whatever happened to the first two.
            rankWeight = rankWeight + 0.01
            Dim s10 As String
            s10 = sBookingids(keycount)
            ' The INNER JOINs mean that a booking whose employee or desk row is missing returns no
            ' row and gets no card.
            SQL = "SELECT _Bookings.StartTime, _Bookings.EndTime, _Bookings.BookingType, _Bookings.Recurrence, _Employees.id as emp_id, _Employees.FirstName, _Employees.LastName, _Desks.desk_id, _Desks.deskname, _Desks.floor_id FROM  _Bookings INNER JOIN _Employees ON _Bookings.employee_id = _Employees.Id INNER JOIN _Desks ON _Bookings.desk_id = _Desks.desk_id"

            SQL = SQL & " WHERE _Bookings.booking_id = @bookingid"
            cmd = cn.CreateCommand()
            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@bookingid", s10)
            rs = cmd.ExecuteReader

            If rs.Read = True Then

                sBookingName = "" & rs.Item("FirstName")
                sBookingLastname = "" & rs.Item("LastName")
                sBookingEmployeeID = "" & rs.Item("emp_id")
                ' The times are assigned without the "" & step, so they are read as DateTime
                ' values.
                dtStartTime = rs.Item("starttime")
                dtEndTime = rs.Item("endtime")
                sbookingdeskname = "" & rs.Item("deskname")
                sBooking_BookingType = "" & rs.Item("bookingtype")
                sBooking_Recurrence = "" & rs.Item("recurrence")
                sBookingDeskFloor = "" & rs.Item("floor_id")
                sBookingDeskId = "" & rs.Item("desk_id")

                'sBookingTime_multi - format date description
                'Two different formats for singleday/timeframe and recurring bookings
                If sBooking_BookingType = "recurrence" Then
                    sBookingTime_multi = sBooking_Recurrence
                Else
                    'format times into description
                    Dim format_long As String = GetProjectDatePattern(sProjectName, page.Session, page.Request)
                    Dim format_short As String = GetProjectTimeFmt(sProjectName, page.Session)

                    ' Today is taken in the project time zone from the current UTC time, and both
                    ' dates are formatted with the project date pattern before comparing, so the
                    ' time of day does not matter.
                    Dim dtUserToday As DateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, GetProjectTimeZone(sProjectName, page.Session))
                    If dtStartTime.ToString(format_long) = dtUserToday.ToString(format_long) Then
                        sBookingTime_multi = "Today"
                    ElseIf (dtStartTime.ToString("HH:mm") = "00:00") Then
                        sBookingTime_multi = dtStartTime.ToString(format_long)
                    Else
                        sBookingTime_multi = dtStartTime.ToString(format_long) & " " & LCase(dtStartTime.ToString(format_short))
                    End If
                End If
                ' Guards against the same booking id appearing twice in the list.
                If Array.IndexOf(aryBookingIDs, s10) = -1 Then
                    intArrayCount = UBound(array_Rank) + 1
                    ReDim Preserve array_Rank(intArrayCount)
                    ReDim Preserve array_html(intArrayCount)
                    ' A floor id of -1 means the desk has no floor; any other id is looked up in
                    ' the floor lists.
                    If sBookingDeskFloor = "-1" Then
                        sFloorName = "No Floor"
                    Else
                        sFloorName = aryFloorNames.Item(aryFloorIDs.IndexOf(sBookingDeskFloor))
                    End If
                    If Trim(sFloorName) = "" Then sFloorName = "No Floor"

                    If File.Exists(sRootPath & sProjectName & "\images\" & sBookingEmployeeID & ".jpg") Then
                        sBooking_imgUrl = "images/" & sBookingEmployeeID & ".jpg"
                    Else
                        ' When the employee has no photo the shared booking icon is used, and the
                        ' class below marks those cards.
                        sBooking_imgUrl = "../_engine/images/qs_booking.png"
                    End If

                    array_Rank(intArrayCount) = 100 - iRank + rankWeight
                    sResults = ""
                    ''stash search results in array
                    Dim sBookingClass As String = If(sBooking_imgUrl.Contains("qs_booking"), " class=""qs-booking-result""", "")
                    ' Start and end times use the "s" format, yyyy-MM-ddTHH:mm:ss, which holds
                    ' only digits, dashes, T and colons, while the ids, booking type and
                    ' recurrence text pass through QS_JsArg.
                    sResults = sResults & "<div" & sBookingClass & " style=""background-image:url(" & sBooking_imgUrl & ");"" onclick=""QuickSearch_Booking_Clicked('" & QS_JsArg(s10) & "','" & QS_JsArg(sBookingDeskFloor) & "','" & QS_JsArg(sBookingDeskId) & "','" & dtStartTime.ToString("s") & "','" & dtEndTime.ToString("s") & "','" & QS_JsArg(sBooking_BookingType) & "','" & QS_JsArg(sBooking_Recurrence) & "')"">" & HttpUtility.HtmlEncode(sBookingName) & " " & HttpUtility.HtmlEncode(sBookingLastname) & "<br/>"
                    sResults = sResults & "<span>" & HttpUtility.HtmlEncode(sBookingTime_multi) & "</span><span>" & HttpUtility.HtmlEncode(sbookingdeskname) & "</span><span>" & HttpUtility.HtmlEncode(sFloorName) & "</span></div>"
                    array_html(intArrayCount) = sResults
                    intArrayCount = UBound(aryBookingIDs) + 1
                    ReDim Preserve aryBookingIDs(intArrayCount)
                    aryBookingIDs(intArrayCount) = s10
                End If
            End If
            rs.Close()
            cmd.Dispose()
        Next

    End Sub


    ''' <summary>
    ''' Fills sMatchingBookings with the booking ids of employees whose first name, last name or
    ''' "first last" contains sSearchText. Non-recurring bookings that end after the server's
    ''' current time are added first and recurring bookings after them, each group in start-time
    ''' order.
    ''' </summary>
    Public Sub QS_GetMatchingBookings(ByVal cn As Object, ByVal sSearchText As String, ByVal dtSearchDateStart As DateTime, ByVal dtSearchDateEnd As DateTime, ByRef sMatchingBookings As ArrayList, ByVal iSearchCount As Integer)
        Dim SQL As String
        Dim cmd As Object
        Dim rs2 As Object
        Dim sEmpIDs As New ArrayList
        Dim s10 As String

        ''find all employees whose firstname, lastname or full name contain the search text
        SQL = "SELECT id FROM _Employees WHERE LastName like @searchtext Or FirstName like @searchtext or FirstName + ' ' + Lastname like @searchtext"
        ' SQLite joins strings with ||, so its full-name clause replaces the + version built
        ' above.
        If TypeOf (cn) Is SQLiteConnection Then
            SQL = "SELECT id FROM _Employees WHERE LastName like @searchtext Or FirstName like @searchtext or FirstName || ' ' || Lastname like @searchtext"
        End If
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@searchtext", "%" & sSearchText & "%")
        rs2 = cmd.ExecuteReader
        While rs2.Read = True
            ' Matching employee ids are collected without any limit.
            sEmpIDs.Add(rs2.Item("id"))
        End While
        rs2.Close()
        cmd.Dispose()


        ''case 1 - look for non-recurring bookings that end in the future and have employee ids in sEmpIDs
        SQL = "Select starttime, booking_id, employee_id FROM _Bookings WHERE (NOT (BookingType = 'recurrence')) AND (EndTime > @starttime) ORDER BY StartTime"
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        cmd.Parameters.AddWithValue("@starttime", DateAndTime.Now)
        rs2 = cmd.ExecuteReader
        While rs2.Read = True
            s10 = "" & rs2.Item("employee_id")
            ' Employee ids are matched in code, not in SQL, so bookings are read one by one until
            ' the limit is passed or the rows run out.
            If sEmpIDs.IndexOf(s10) > -1 Then
                sMatchingBookings.Add("" & rs2.Item("booking_id"))
                ' The read stops once the count passes iSearchCount, so with 6 the seventh match
                ' ends this loop. The recurring loop below appends to the same list, and since its
                ' check also follows an Add, once the list is already past the limit it stops
                ' after its first match.
                If sMatchingBookings.Count > iSearchCount Then Exit While
            End If
        End While

        rs2.Close()
        cmd.Dispose()
        ''case 2 - recurring bookings
        SQL = "Select starttime, booking_id, employee_id FROM _Bookings WHERE (BookingType = 'recurrence') ORDER BY StartTime"
        cmd = cn.CreateCommand()
        cmd.CommandText = SQL
        rs2 = cmd.ExecuteReader
        While rs2.Read = True
            s10 = "" & rs2.Item("employee_id")
            If sEmpIDs.IndexOf(s10) > -1 Then
                sMatchingBookings.Add("" & rs2.Item("booking_id"))
                If sMatchingBookings.Count > iSearchCount Then Exit While
            End If
        End While

        rs2.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Per-category result limit: 6 by default, otherwise the session settings' maxsearchrows when
    ''' it is numeric, clamped to 1 through 2000, so 0 becomes 1 and 5000 becomes 2000.
    ''' </summary>
    Public Function GetSearchCount(ByVal sProjectName As String, ByVal page As Page) As Integer
        'set displayed number of results per category for quick search
        Dim iReturnValue As Integer
        iReturnValue = 6
        ' When no settings object is in the session for this project, the default of 6 stands.
        If Not IsNothing(page.Session(sProjectName & "_Settings")) Then
            If IsNumeric(page.Session(sProjectName & "_Settings").maxsearchrows) Then
                iReturnValue = (page.Session(sProjectName & "_Settings").maxsearchrows)
                If iReturnValue < 1 Then iReturnValue = 1
                If iReturnValue > 2000 Then iReturnValue = 2000
            End If
        End If
        Return iReturnValue
    End Function

    'quoted argument of an inline onclick handler
    Private Function QS_JsArg(ByVal sValue As String) As String
        ' Quotes and backslashes in the value are escaped for the single-quoted JavaScript
        ' argument first, then the result is encoded for the double-quoted onclick attribute. The
        ' browser undoes these in the opposite order, decoding the attribute before parsing the
        ' script, so the handler receives the original text.
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sValue))
    End Function


End Module
