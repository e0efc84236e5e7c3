Imports System.Text
Imports System.Web
Imports Newtonsoft.Json

Partial Module _Import2

    Private Const GRAPH_PAGE_SIZE_PREVIEW As Integer = 20
    Private Const GRAPH_PAGE_SIZE_IMPORT As Integer = 500
    Private Const GRAPH_PAGE_SIZE_TEST As Integer = 999

    Function GetImportJson_FromCSV(sRootPath As String, sProjectName As String, cn As Object, sImportType As String, page As System.Web.UI.Page) As String

        Dim rowdata As String
        Dim line As New StringBuilder
        Dim line_fields As String()
        Dim colnames As New List(Of String)
        Dim field As String
        Dim total As Integer
        Dim count As Integer = 0
        Dim aData As New List(Of String)
        Dim aMap As New List(Of String)
        Dim x As Integer
        Dim fn As String
        Dim fld As String

        Dim imagenames As New List(Of String)
        Dim imagefields As New List(Of Integer)
        Dim iImage As Integer
        Dim sID As String
        Dim colID As String

        Dim sError As String = ""
        Dim sFloorColName As New List(Of String)
        Dim sFloorColMap As New List(Of String)
        Dim sGroupColName As New List(Of String)
        Dim sGroupColMap As New List(Of String)
        Dim sEmpColName As New List(Of String)
        Dim sEmpColMap As New List(Of String)
        Dim aDeskNameList As New List(Of Dictionary(Of String, String))
        Dim sDeskColName As New List(Of String)
        Dim sDeskColMap As New List(Of String)
        Dim sDeskIdList As New List(Of String)
        Dim i As Integer
        Dim iDeskNameColIndex As Integer
        Dim sDeskList As String
        Dim aImportDeskNames As New List(Of String)
        Dim aImportDeskBlankNames As New List(Of String)
        Dim aImportDeskDupNames As New List(Of String)
        Dim iDeskRowCount As Integer
        Dim aDeskOwnerCsv As New Dictionary(Of String, String())
        Dim iUserColIndex As Integer = -1
        Dim sDeskRowName As String
        Dim sDeskDupMessage As String
        Dim iDeskPublishTotal As Integer = 0
        Dim iDeskDupTotal As Integer = 0
        Dim iDeskClaimTotal As Integer = 0

        'Get field names and field map from commandline arguments, arrays passed by ref:
        sError = GetImportMapArray(cn, sImportType, aData, aMap, page.Request.QueryString("fieldmap"))

        If sError <> "" Then
            Return sError 'Error occured while mapping fields
        End If
        'PROCESS EACH OBJECT
        '=======================
        'Location - populate arrays...
        If aData.IndexOf("floorname") > -1 Then
            PopulateImportFloorArrays(sFloorColName, sFloorColMap, cn)
        End If
        ' Desk lookups are loaded only for employee imports, the only types whose desk column is
        ' treated as an assignment.
        If (sImportType = "importempcsv" Or sImportType = "syncempcsv") AndAlso aData.IndexOf("desk") > -1 Then
            PopulateImportDeskLists(sDeskColName, aDeskNameList, sDeskIdList, cn)
        End If
        'Security group and employees - populate arrays for lookup if necessary...
        If aData.IndexOf("security group") > -1 Then
            PopulateImportGroupArrays(sGroupColName, sGroupColMap, cn)
        End If
        If aData.IndexOf("assigned to username") > -1 Then
            PopulateImportEmpArrays(sEmpColName, sEmpColMap, cn)
        End If

        GetImportIDField(sImportType, fn, colID)

        'Make sure the imported file is present first...
        '-----------------------------------------------
        If System.IO.File.Exists(sRootPath & sProjectName & "\import\" & fn) = False Then
            Return "Error: " & fn & " not found."
        End If

        sID = GetUniqueID()

        'Open file and read rows one by one...
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(sRootPath & sProjectName & "\import\" & fn)
        MyReader.TextFieldType = FileIO.FieldType.Delimited
        MyReader.SetDelimiters(",")

        'Read field names from row 1 and store in a list that matches the field index:
        colnames = MyReader.ReadFields().Select(Function(s) s.ToLower).ToList()
        total = colnames.Count

        'Setup any imagename column handling...
        i = aData.IndexOf("image file")
        If i > -1 Then
            For x = 0 To colnames.Count - 1
                ' The placeholder match ignores case, unlike the IndexOf lookups.
                If InStr(aMap(i), "[" & colnames(x) & "]", CompareMethod.Text) > 0 Then
                    imagenames.Add(colnames(x))
                    imagefields.Add(x)
                End If
            Next
        End If

        'Column holding the username, used to record who each row claims a desk for:
        If aData.IndexOf("username") > -1 Then
            iUserColIndex = colnames.IndexOf(aMap(aData.IndexOf("username")))
        End If

        'Build each row and store in Json format to submit to the API:
        line.Append("[")
        Do While MyReader.EndOfData = False
            Try
                count += 1
                line_fields = MyReader.ReadFields()
                If line_fields.Count < total Then
                    'Make sure the row array is the same size as the colname array, otherwise it fails
                    ReDim Preserve line_fields(total - 1)
                End If
                line.Append("{")
                For x = 0 To aMap.Count - 1
                    'For each mapped fieldname look up index:
                    i = colnames.IndexOf(aMap(x))
                    If i > -1 Then
                        'If list contains fieldname, retrieve data to import:
                        field = line_fields(i)
                        field = Replace(field, "|", "?")
                        fld = JsonConvert.ToString(field)
                        ' JsonConvert.ToString returns the value escaped and wrapped in quotes.
                        ' Stripping the outer quotes lets the escaped text be placed between the
                        ' literal quotes appended below.
                        field = fld.Substring(1, fld.Length - 2)
                        If aData(x) = "desk" Then
                            'Desk names aren't unique - if several desks share a name the
                            'ownership claim is ambiguous, so reject the CSV outright:
                            sDeskList = line_fields(i) & ""
                            ' A desk cell that is empty or whitespace makes no claim and raises no
                            ' lookup error.
                            If Trim(sDeskList) <> "" Then
                                ' A result of -1 is treated as no such desk, and an
                                ' iDeskNameColIndex above 1 as a shared name. Only in the
                                ' remaining case is the result used as an index into
                                ' aDeskNameList.
                                iDeskRowCount = FindImportDesk(sDeskList, sDeskColName, iDeskNameColIndex)
                                If iDeskRowCount = -1 Then
                                    'No such desk in this project:
                                    AddImportDeskName(aImportDeskNames, sDeskList)
                                    iDeskPublishTotal += 1
                                ElseIf iDeskNameColIndex > 1 Then
                                    'Desk name shared by more than one desk:
                                    AddImportDeskName(aImportDeskDupNames, sDeskList)
                                    iDeskDupTotal += 1
                                Else
                                    'Desk name is unique in this project:
                                    sDeskRowName = aDeskNameList(iDeskRowCount).Item("deskid")
                                    ' The first row naming a desk keeps the claim. Each later row
                                    ' naming the same desk is counted as an error instead.
                                    If aDeskOwnerCsv.ContainsKey(sDeskRowName) Then
                                        '...another row already claims this desk
                                        AddImportDeskName(aImportDeskBlankNames, sDeskList)
                                        iDeskClaimTotal += 1
                                    Else
                                        'Record who this row claims the desk for:
                                        sDeskDupMessage = ""
                                        ' With no username column the claim carries a blank user,
                                        ' so every upcoming booking on that desk will count as a
                                        ' conflict.
                                        If iUserColIndex > -1 Then sDeskDupMessage = line_fields(iUserColIndex) & ""
                                        ' Claims are keyed by desk id rather than by name, so two
                                        ' spellings that resolve to the same desk still collide.
                                        aDeskOwnerCsv(sDeskRowName) = {sDeskList, sDeskDupMessage}
                                    End If
                                End If
                            End If
                            ' This runs for blank desk cells too, so the row still emits its desk
                            ' value.
                            AddtoImportJson_Desk(line, sDeskList, sDeskColName, aDeskNameList, sDeskIdList, cn)
                        ElseIf aData(x) = "floorname" Then
                            ' Floor is emitted for desk and asset imports. For employee imports it
                            ' is emitted only when no deskname column is mapped.
                            If aData.IndexOf("deskname") = -1 Or sImportType = "importdeskcsv" Or sImportType = "importassetcsv" Or sImportType = "syncdeskcsv" Or sImportType = "syncassetcsv" Then
                                line.Append("""floor_id"":""" & GetImportFloor_id(field, sFloorColName, sFloorColMap) & """,")
                            End If
                        ElseIf aData(x) = "security group" Then
                            AddtoImportJson_SecurityGroup(line, field, sGroupColMap, sGroupColName, cn)
                        ElseIf aData(x) = "assigned to username" Then
                            line.Append("""employee_id"":""" & GetImportEmp_id(field, sEmpColName, sEmpColMap) & """,")
                        Else
                            line.Append("""" & aData(x) & """:""" & field & """,")
                        End If
                    Else
                        ' "image file" is not a CSV column. Its map entry is a template with
                        ' [column] placeholders, which are filled from this row.
                        If aData(x) = "image file" Then
                            field = aMap(x)
                            field = field.Replace("\", "\\")
                            For iImage = 0 To imagenames.Count - 1
                                field = field.Replace("[" & imagenames(iImage) & "]", JsonEscape(line_fields(imagefields(iImage))))
                            Next
                            line.Append("""" & aData(x) & """:""" & field & """,")
                        End If
                    End If
                Next x
                ' The row ID is this import's unique ID followed by the row counter, e.g. sID
                ' "k3f" on the third data row gives "k3f3". The counter also advances on skipped
                ' malformed lines, so IDs can have gaps, but they never repeat within one import.
                line.Append("""" & colID & """:""" & sID & count & """")
                line.Append("},")
            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                'Ignore blank lines in the CSV file...
            End Try
        Loop

        ' Drops the comma after the last row. With no data rows there is no comma, and the result
        ' is "[]".
        If Right(line.ToString, 1) = "," Then line.Length -= 1

        line.Append("]")
        MyReader.Dispose()
        MyReader.Close()
        End Using

        'Check the desk ownership claims against other people's upcoming bookings.
        'If any conflicts or bad desk names are found, reject the CSV.
        Dim iTotalConflicts As Integer = 0
        Dim aDeskConflicts As New List(Of String)

        If aDeskOwnerCsv.Count > 0 Then
            aDeskConflicts = GetImportDeskBookingConflicts(cn, aDeskOwnerCsv, iTotalConflicts)
        End If

        ' Any bad desk name, duplicate claim or booking conflict rejects the whole file. The
        ' message is returned in place of the JSON, beginning with "Error:".
        If iDeskPublishTotal + iDeskClaimTotal + iDeskDupTotal + iTotalConflicts > 0 Then
            Dim message As New StringBuilder
            message.Append("Error: Some desks in the CSV file can't be assigned — nothing was changed.")
            If iTotalConflicts > 0 Then

                message.Append("<br><br>" & iTotalConflicts & " desk(s) would get a new owner while other people still have upcoming bookings on them. Cancel or move these bookings first:<br>")
                message.Append(String.Join("<br>", aDeskConflicts.Select(Function(c) "• " & c)))
                ' The conflict list holds at most 10 lines while iTotalConflicts counts every
                ' desk. For example, 13 desks give 10 lines plus "… and 3 more desk(s)".
                If iTotalConflicts > aDeskConflicts.Count Then
                    message.Append("<br>• … and " & iTotalConflicts - aDeskConflicts.Count & " more desk(s)")
                End If
            End If
            If iDeskPublishTotal > 0 Then
                message.Append("<br><br>" & iDeskPublishTotal & " row(s) name a desk that doesn't exist: " & ImportDeskNameList(aImportDeskNames, iDeskPublishTotal))
            End If
            If iDeskDupTotal > 0 Then
                message.Append("<br><br>" & iDeskDupTotal & " row(s) name a desk that is shared by more than one desk in this project: " & ImportDeskNameList(aImportDeskDupNames, iDeskDupTotal) & ". Rename those desks so each name is unique.")
            End If
            If iDeskClaimTotal > 0 Then
                message.Append("<br><br>" & iDeskClaimTotal & " row(s) give a desk that another row already assigns: " & ImportDeskNameList(aImportDeskBlankNames, iDeskClaimTotal) & ". Each desk can only be given to one employee.")
            End If
            message.Append("<br><br>Leave the desk column blank to remove an employee's desk.")
            Return message.ToString()
        End If

        Return line.ToString()

    End Function

    Function GetImportDeskBookingConflicts(cn As Object, DeskClaimed As Dictionary(Of String, String()), ByRef iTotal As Integer) As List(Of String)
        'Given desk ownership claims from the CSV - a map of deskID to a pair:
        '    (0) = the desk name, used in the error messages
        '    (1) = the username in that CSV row
        'returns the desks that would get a new owner while someone else still has
        'upcoming bookings on them, one line per desk:
        '    e.g. "Desk 12" — booked by <name>, Thu 5 Mar 2025 (+2 more)
        'The list is capped at 10 lines. iTotal is set to the total number of desks
        'with conflicts, so that the message can say whether the list is complete.
        Dim aConflicts As New List(Of String)
        iTotal = 0
        Dim aPersonForDesk As New Dictionary(Of String, String)                 'Lower-case username -> employee id
        Dim aClaimedDesksForPerson As New Dictionary(Of String, List(Of String)) 'Lower-case desk ID -> lower-case usernames of the employees assigned to it
        Dim sPerson As String
        Dim sDeskID As String
        Dim sDeskOwner As String
        Dim sEsc As String
        Dim today As DateTime
        Dim aDeskConflicts As New Dictionary(Of String, String)     'Lower-case desk ID -> employee id of the new owner
        Dim sConflicts As String

        'Read each employee's username and assigned desk...
        Dim cmd As Object
        Dim dr As Object

        cmd = cn.CreateCommand
        cmd.CommandText = "SELECT [id], [username], [desk_id] FROM [_Employees]"
        dr = cmd.ExecuteReader
        Do While dr.Read
            sPerson = LCase("" & dr("username"))
            sDeskID = LCase("" & dr("desk_id"))
            If sPerson <> "" Then
                'Add the first match only for each username...
                If aPersonForDesk.ContainsKey(sPerson) = False Then aPersonForDesk(sPerson) = "" & dr("id")
            End If
            If sDeskID <> "" Then
                'Record the employees assigned to this desk...
                If aClaimedDesksForPerson.ContainsKey(sDeskID) = False Then aClaimedDesksForPerson(sDeskID) = New List(Of String)
                aClaimedDesksForPerson(sDeskID).Add(sPerson)
            End If
        Loop
        dr.Close()
        cmd.Dispose()

        'Collect the desks the CSV gives to someone other than their current owner,
        'with the employee id of the new owner ("" if blank or unknown):
        For Each claim In DeskClaimed
            sDeskID = LCase(claim.Key)
            sPerson = LCase(claim.Value(1))

            If sPerson <> "" Then

                'Does this person already own the desk they claim?
                If aClaimedDesksForPerson.ContainsKey(sDeskID) = True AndAlso aClaimedDesksForPerson(sDeskID).Contains(sPerson) Then
                    '...owns the desk already so no change — not a conflict
                    Continue For
                End If
            End If

            ' An unknown or blank username gives a new owner of "". Every upcoming booking on that
            ' desk then counts as a conflict, because no booking employee id can match it.
            aDeskConflicts(sDeskID) = If(aPersonForDesk.ContainsKey(sPerson) = True, aPersonForDesk(sPerson), "")

        Next

        If aDeskConflicts.Count = 0 Then Return aConflicts

        'Now go through the upcoming bookings once and collect any on a desk that changes owner...
        today = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, SyncScheduler.GetSyncTimeZone(cn))
        cmd = cn.CreateCommand
        cmd.CommandText = "SELECT b.[desk_id], b.[employee_id], b.[employee_name], b.[StartTime], " _
                        & "b.[bookingtype], b.[recurrence], b.[recurrence_type], e.[firstname], e.[lastname] " _
                        & "FROM [_Bookings] b LEFT JOIN [_Employees] e ON e.[id] = b.[employee_id] " _
                        & "WHERE ((b.[bookingtype] = 'recurrence' AND (b.[recurrence_end] IS NULL OR b.[recurrence_end] = '' " _
                        & "OR b.[recurrence_end] >= @today)) OR ((b.[bookingtype] IS NULL OR b.[bookingtype] <> 'recurrence') " _
                        & "AND b.[EndTime] >= @now)) ORDER BY b.[StartTime]"
        ' Dates go to SQLite as ISO text so that string comparison on the stored text follows date
        ' order. Other providers get a DateTime. A recurrence ending today still counts, and a
        ' NULL or blank end means open-ended.
        cmd.Parameters.AddWithValue("@today", today.ToString("yyyy-MM-dd"))
        If TypeOf cn Is System.Data.SQLite.SQLiteConnection Then
            cmd.Parameters.AddWithValue("@now", today.ToString("yyyy-MM-dd HH:mm:ss"))
        Else
            cmd.Parameters.AddWithValue("@now", today)
        End If

        'Count all conflicting bookings per desk and keep a descriptive text for the first one
        Dim aConflictCount As New Dictionary(Of String, Integer)
        Dim aMessages As New Dictionary(Of String, String)
        Dim aCountOrder As New List(Of String)

        dr = cmd.ExecuteReader
        Do While dr.Read
            sDeskID = LCase("" & dr("desk_id"))
            If aDeskConflicts.ContainsKey(sDeskID) Then
                'Employee of this booking:
                sDeskOwner = "" & dr("employee_id")
                'A booking by anyone other than the desk's new owner is a conflict
                If sDeskOwner = "" OrElse sDeskOwner <> aDeskConflicts(sDeskID) Then
                    If aConflictCount.ContainsKey(sDeskID) = False Then

                        'First conflict on this desk - build its message
                        aConflictCount(sDeskID) = 0
                        aCountOrder.Add(sDeskID)

                        'Name of the person who booked
                        sPerson = ("" & dr("firstname") & " " & dr("lastname")).Trim       'Look for first and last names
                        If sPerson = "" Then sPerson = Trim("" & dr("employee_name"))
                        If sPerson = "" Then sPerson = "someone"

                        'Describe the booking
                        If LCase("" & dr("bookingtype")) = "recurrence" Then
                            '...show recurrence details
                            sEsc = "recurring (" & FormatRecurrenceText("" & dr("recurrence"), "" & dr("recurrence_type")) & ")"
                        Else
                            '...show the raw single booking date (StartTime may be stored
                            'YYYY-MM-DD or full LocalTimeString) formatted as "Thu 5 Mar 2019"
                            sEsc = "" & dr("StartTime")
                            ' Values that don't parse as dates are shown as stored. Day and month
                            ' names follow the current culture.
                            sEsc = If(Not IsDate(sEsc), sEsc, CDate(sEsc).ToString("ddd d MMM yyyy"))
                        End If

                        'Record who booked the desk and when
                        aMessages(sDeskID) = HttpUtility.HtmlEncode(sPerson) & ", " & HttpUtility.HtmlEncode(sEsc)

                    End If
                    'Count the conflicting bookings on this desk
                    aConflictCount(sDeskID) += 1
                End If
            End If
        Loop
        dr.Close()
        cmd.Dispose()

        'Total number of desks with conflicts
        iTotal = aCountOrder.Count

        'Build one message line for each of the first 10 desks with conflicts
        For Each sDeskID In aCountOrder.Take(10)
            sDeskOwner = ""                                 'Use the desk ID to find the desk name in the claims
            For Each claim In DeskClaimed
                ' Desk ids in aCountOrder are lower-case, so the claim key is lower-cased before
                ' comparing.
                If LCase(claim.Key) = sDeskID Then
                    sDeskOwner = claim.Value(0)
                    Exit For
                End If
            Next

            ' Quote the desk name from the CSV
            sConflicts = """" & HttpUtility.HtmlEncode(sDeskOwner) & """ — booked by " & aMessages(sDeskID)

            ' Get a count of the bookings for this desk
            If aConflictCount(sDeskID) > 1 Then
                ' For example, 3 conflicting bookings on one desk show as "(+2 more)".
                sConflicts &= " (+" & aConflictCount(sDeskID) - 1 & " more)"
            End If

            ' Add to the list
            aConflicts.Add(sConflicts)
        Next

        Return aConflicts

    End Function

    Private Sub AddImportDeskName(names As List(Of String), sName As String)
        'Collect a desk name to quote in an import error message, unique
        'and the list kept short:
        If names.Count < 10 AndAlso names.Any(Function(stored) stored = sName) = False Then
            names.Add(sName)
        End If
    End Sub

    Private Function ImportDeskNameList(names As List(Of String), iTotal As Integer) As String
        'Render a quoted, comma-separated list of desk names for an import
        'error message. Will be truncated at 10 names (AddImportDeskName).
        Dim s As String = String.Join(", ", names.Select(Function(n) """" & HttpUtility.HtmlEncode(n) & """"))
        ' Totals count rows, not distinct names. Five rows all naming "A" give one name and no
        ' ellipsis, while 12 different names give 10 names plus "…".
        If names.Count >= 10 AndAlso iTotal > names.Count Then s &= " …"
        Return s
    End Function

    ''' <summary>
    ''' Any other import type leaves both outputs unassigned.
    ''' </summary>
    Sub GetImportIDField(sImportType As String, ByRef sCSVFile As String, ByRef sIDField As String)
        If sImportType = "importassetcsv" Then
            sCSVFile = "importassets.csv"
            sIDField = "asset_id"
            Exit Sub
        End If
        If sImportType = "syncassetcsv" Then
            sCSVFile = "syncassets.csv"
            sIDField = "asset_id"
            Exit Sub
        End If
        If sImportType = "importdeskcsv" Then
            sCSVFile = "importdesks.csv"
            sIDField = "desk_id"
            Exit Sub
        End If
        If sImportType = "syncdeskcsv" Then
            sCSVFile = "syncdesks.csv"
            sIDField = "desk_id"
            Exit Sub
        End If
        If sImportType = "importempcsv" Then
            sCSVFile = "importemployees.csv"
            sIDField = "id"
            Exit Sub
        End If
        If sImportType = "syncempcsv" Then
            sCSVFile = "syncemployees.csv"
            sIDField = "id"
            Exit Sub
        End If
    End Sub

End Module
