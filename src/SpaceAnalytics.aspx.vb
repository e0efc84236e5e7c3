Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Data.SQLite

Public Class Tools_SpaceAnalytics
    Inherits System.Web.UI.Page

#Region "Declarations"

    'This page is a workplace-administrator analytics workspace: booking
    'trends, occupancy, and what the floor plan actually needs (per floor
    '/ category capacity).  A range toolbar + category chips up top, a KPI
    'strip of key metrics, per-category insight cards, and a floor table
    'that is drawn from the floor-plan builder's rectangle "Category"
    'metadata.
    '
    'Definitions used throughout (the "logic"):
    '  * A desk with NO Category value is treated as part of one
    '    uncategorized block (a safety net in case data does not have a Category).
    '  * desk capacity  = rows in _Desks.
    '  * Assigned       = permanent staff-to-desk assignments (_Employees.desk_id).
    '  * Occupancy %    = (permanentAssignments + desks booked that day that
    '                      are not permanently assigned) / desks.  Never exceeds 100%.
    '  * "Occupied" today = permanently assigned desks + desks booked today
    '                       (assigned OR booked).  This is never counted as
    '                       double occupied.
    '  * "Available" today = desks - occupied today.
    '
    'The category toolbar and floor table filter on the _Desks.Category
    'column (the build tool's Category dropdown stores the name in the
    'database), which is exactly what the floor-plan builder sets.

    Protected WithEvents divToolbar As HtmlGenericControl
    Protected WithEvents divKPIStrip As HtmlGenericControl
    Protected WithEvents divFloorTable As HtmlGenericControl
    Protected WithEvents litAnalyticsData As Literal

    'Token & display name used for desks with no Category on their floor
    'rectangle (UNCATEGORIZED_NAME is applied in LoadDesks alongside that
    'empty token, keyed off the literal "" value).
    Private Const UNCATEGORIZED_TOKEN As String = "~"
    Private Const UNCATEGORIZED_NAME As String = "Uncategorized"

    'A category in use (or selectable from the toolbar once more than one is in use)
    Private Class CatInfo
        Public Key As String    'normalised id (lower-case trimmed), "" for uncategorized
        Public Name As String   'display name
        Public Count As Integer 'number of desks in this category
    End Class


#End Region


#Region "Page Init"

    ''' <summary>
    ''' Builds the toolbar, KPI strip and floor table HTML, and the JSON the page's scripts read.
    ''' Everything is computed for one date range and an optional category filter.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Get root
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)

        'Get parameters
        Dim sSessionGUID As String = Me.Request.Form("projectname")

        'Check session
        If _Misc.SessionOK(sRoot, sSessionGUID, Me.Page) = False Then
            Return
        End If

        'Get the requested range and the selected categories.  The action
        'value may carry them after a '|' separator (for example "30|Category,Category")
        '- a single category (no comma) when one segment is selected, several
        'categories joined by commas when more than one is selected, or nothing
        'when the plain "All" is selected (which always includes every category).
        Dim sAction As String = Me.Request.Form("action") & ""
        Dim sCatParam As String = ""
        ' Only the first '|' splits the action. Everything after it is the category list.
        Dim pipeIdx As Integer = sAction.IndexOf("|"c)
        If pipeIdx >= 0 Then
            sCatParam = sAction.Substring(pipeIdx + 1)
            sAction = sAction.Substring(0, pipeIdx)
        End If

        Dim inv = System.Globalization.CultureInfo.InvariantCulture

        'When custom dates were picked, rangeParam is "YYYY-MM-DD:YYYY-MM-DD"
        '(start and end); otherwise it holds a day count for the quick-range buttons.
        Dim dateFrom As DateTime, dateTo As DateTime, rangeIsCustom As Boolean = False
        Dim colon As Integer = sAction.IndexOf(":"c)
        ' colon > 0 requires text before the colon.
        If colon > 0 AndAlso
           DateTime.TryParseExact(sAction.Substring(0, colon), "yyyy-MM-dd", inv, Globalization.DateTimeStyles.None, dateFrom) AndAlso
           DateTime.TryParseExact(sAction.Substring(colon + 1), "yyyy-MM-dd", inv, Globalization.DateTimeStyles.None, dateTo) Then
            If dateFrom > dateTo Then
                Dim swap As DateTime = dateFrom : dateFrom = dateTo : dateTo = swap
            End If
            ' If both dates are in the future, both end up as today.
            If dateTo > Date.Today Then dateTo = Date.Today     'analytics ends today
            If dateFrom > dateTo Then dateFrom = dateTo         'keep the start no later than the end
            rangeIsCustom = True
        End If

        Dim iDays As Integer
        If Not rangeIsCustom Then
            ' A non-numeric value, zero or a negative count falls back to 30 days.
            iDays = If(IsNumeric(sAction), CInt(sAction), 30)
            If iDays < 1 Then iDays = 30
            ' The window starts at the calendar day N - 1 days back, because only the date part of
            ' dateFrom is used. It runs through the end of today, so it spans N calendar days.
            dateFrom = Date.Now.AddDays(-(iDays - 1)) : dateTo = Date.Now    'the quick ranges run up to now, so today is included
        Else
            ' Both ends are whole dates, so equal dates give 1.
            iDays = CInt((dateTo - dateFrom).TotalDays) + 1             'inclusive length, used for averaging
        End If

        'the query window runs to the start of the day after the range, so all of its last day is counted
        Dim dateFromStr = dateFrom.ToString("yyyy-MM-dd", inv)
        Dim dateToStr = dateTo.AddDays(1).ToString("yyyy-MM-dd", inv)
        Dim todayStr = Date.Now.ToString("yyyy-MM-dd", inv)
        Dim tomorrowStr = Date.Now.AddDays(1).ToString("yyyy-MM-dd", inv)

        'range string handed to the client-side load (a day count, or FROM:TO for a custom range)
        Dim sRange As String = If(rangeIsCustom, dateFromStr & ":" & dateTo.ToString("yyyy-MM-dd", inv), iDays.ToString())

        'short phrase describing the range, used in the KPI captions (e.g. "the last 30 days")
        Dim rangeLabel As String = If(rangeIsCustom, "the selected dates", If(iDays = 365, "the last year", "the last " & iDays & " days"))

        'Build the range buttons toolbar (the quick ranges they can pick from)
        Dim rangeValues = {7, 30, 90, 365}
        Dim rangeNames = {"7 Days", "30 Days", "90 Days", "Year"}
        Dim rangeHtml As String = ""
        For i = 0 To rangeValues.Length - 1
            ' Only a day count equal to one of these values lights up a button.
            Dim active As String = If(Not rangeIsCustom AndAlso rangeValues(i) = iDays, " sa-active", "")
            rangeHtml += "<button class='sa-range-btn" & active & "' onclick='LoadAnalytics(" & rangeValues(i) & ", this)'>" & rangeNames(i) & "</button>"
        Next

        'A 'Custom' button, plus (shown when custom is selected) two date pickers
        rangeHtml += "<button class='sa-range-btn sa-custom-btn" & If(rangeIsCustom, " sa-active", "") & "' onclick='SaShowCustom()' title='Choose your own start and end dates'>Custom</button>"
        rangeHtml += "<span class='sa-custom-range' id='saCustomRange'" & If(rangeIsCustom, "", " style='display:none;'") & ">"
        ' max limits the picker to today. The server clamps as well.
        rangeHtml += "<input type='date' id='saFrom' value='" & dateFromStr & "' max='" & todayStr & "' onkeydown='if(event.key===""Enter"")SaApplyCustom()'>"
        rangeHtml += "<span class='sa-custom-sep'>to</span>"
        rangeHtml += "<input type='date' id='saTo' value='" & dateTo.ToString("yyyy-MM-dd", inv) & "' max='" & todayStr & "' onkeydown='if(event.key===""Enter"")SaApplyCustom()'>"
        rangeHtml += "<button class='sa-range-btn sa-apply-btn' onclick='SaApplyCustom()'>Apply</button>"
        rangeHtml += "</span>"
        rangeHtml += "<span class='sa-date-range' id='saDateText'" & If(rangeIsCustom, " style='display:none;'", "") & ">" & dateFrom.ToString("MMM d, yyyy") & " — " & dateTo.ToString("MMM d, yyyy") & "</span>"

        ' The range toolbar is set before any database work, so it still shows if the database
        ' work fails. It is replaced once the category chips are built.
        divToolbar.InnerHtml = rangeHtml

        'Open the database
        Dim cn As Object = Nothing
        _Misc.opendb(cn, sRoot, sSessionGUID)

        Try

            'The analytics data handed to the page's JavaScript as JSON
            Dim data As New Dictionary(Of String, Object)

            'Is this a SQLite database (the SQL differs from SQL Server)
            Dim bSQLite As Boolean = TypeOf cn Is SQLiteConnection

            'Every desk (id -> floor / category) plus every category in use
            '(normalised id -> display name + desk count).
            Dim deskFloor As New Dictionary(Of String, String)
            Dim deskCat As New Dictionary(Of String, String)
            Dim cats As New Dictionary(Of String, CatInfo)
            LoadDesks(cn, deskFloor, deskCat, cats)

            'The toolbar offers categories only when 2 or more named
            'categories are in use (with just one there is nothing to filter
            'by); the Uncategorized bucket is then offered last.
            Dim sortedCats As New List(Of CatInfo)
            For Each c As CatInfo In cats.Values
                ' Uncategorized is left out of this count. A plan with one named category plus
                ' uncategorized desks therefore shows no chips.
                If c.Key <> "" Then sortedCats.Add(c)
            Next
            Dim catsInUse As Boolean = sortedCats.Count >= 2
            ' Most desks first, with ties broken by name ignoring case.
            sortedCats.Sort(Function(a, b) If(a.Count <> b.Count, b.Count.CompareTo(a.Count), String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)))  'most used first
            ' Uncategorized is only offered when the chips are shown at all.
            If catsInUse AndAlso cats.ContainsKey("") Then sortedCats.Add(cats("")) 'uncategorized last

            'Resolve the selected categories (Nothing = no filter set).  'sCatParam'
            'lists the selected categories joined by commas and URL-encoded,
            'each either a category name or the Uncategorized token '~'.
            'Selecting every category is treated the same as selecting none.
            Dim selKeys As HashSet(Of String) = Nothing
            ' With fewer than two named categories, any category part of the action is ignored.
            If catsInUse AndAlso sCatParam <> "" Then
                ' Each name is URL-encoded by the client, so a comma inside a name survives this
                ' split.
                For Each token In sCatParam.Split(","c)
                    Dim sCatIn As String = Uri.UnescapeDataString(token)
                    If sCatIn <> "" Then
                        ' The token "~" stands for the empty Uncategorized key. Names that match
                        ' no category in use are dropped. If none match, selKeys stays Nothing and
                        ' no filter applies.
                        Dim key As String = If(sCatIn = UNCATEGORIZED_TOKEN, "", CatKey(sCatIn))
                        If cats.ContainsKey(key) Then
                            If selKeys Is Nothing Then selKeys = New HashSet(Of String)
                            selKeys.Add(key)
                        End If
                    End If
                Next
                ' Choosing every chip, including Uncategorized, is treated as no filter. Example:
                ' 3 named categories plus Uncategorized make 4 chips, and picking all 4 clears the
                ' filter.
                If selKeys IsNot Nothing AndAlso selKeys.Count >= sortedCats.Count Then selKeys = Nothing
            End If

            Dim catFilterOn As Boolean = selKeys IsNot Nothing

            'Two or more categories selected
            Dim multiCats As Boolean = catFilterOn AndAlso selKeys.Count >= 2

            'With categories in use and no filter, or a filter of two or more
            'categories, show a per-category breakdown (and the per-category
            'occupancy trend on the chart).
            Dim showCatBreakdown As Boolean = catsInUse AndAlso (Not catFilterOn OrElse multiCats)

            'The chosen categories' names joined by ' + ', used in the page
            'text (column header, CSV export, ...) when a filter is set.
            Dim sortedKeys As New List(Of String)
            Dim sortedFiltered As New List(Of CatInfo)
            For Each c As CatInfo In sortedCats
                If Not catFilterOn OrElse selKeys.Contains(c.Key) Then
                    sortedFiltered.Add(c)
                    sortedKeys.Add(c.Name)
                End If
            Next
            ' Names follow the chip order, not the order in which they were clicked.
            Dim sCatName As String = If(catFilterOn, String.Join(" + ", sortedKeys), "")

            'Add the selected-category chips
            Dim toolbarHtml As String = "<div class='sa-toolbar-group'>" & rangeHtml & "</div>"

            Dim selIds As New List(Of String)   'the selected categories handed to the client, URL-encoded & comma-joined in the toolbar state span
            If catsInUse Then

                'Category chips: one per category, plus an 'All' chip that
                'clears every selection.
                toolbarHtml += "<div class='sa-toolbar-group sa-cat-group'><span class='sa-cat-label'>Category</span>"
                toolbarHtml += "<button class='sa-cat-btn" & If(catFilterOn, "", " sa-active") & "' data-cat='' onclick='SetAnalyticsCategory(this)' title='Show every category'>All</button>"
                For Each c As CatInfo In sortedCats
                    ' An empty data-cat means the All chip, so the Uncategorized chip carries "~"
                    ' instead.
                    Dim catId As String = If(c.Key = "", UNCATEGORIZED_TOKEN, c.Key)
                    Dim selected As Boolean = catFilterOn AndAlso selKeys.Contains(c.Key)
                    ' Escaped the same way the incoming parameter is unescaped, so the selection
                    ' round-trips.
                    If selected Then selIds.Add(Uri.EscapeDataString(catId))
                    toolbarHtml += "<button class='sa-cat-btn" & If(selected, " sa-active", "") & "' data-cat='" & HtmlAttr(catId) & "' onclick='SetAnalyticsCategory(this)' title='Click to add or remove this category'>" & Web.HttpUtility.HtmlEncode(c.Name) & "<span class='sa-cat-count'>" & c.Count & "</span></button>"
                Next
                toolbarHtml += "</div>"
            End If

            'push the export / print actions to the right end of the toolbar
            toolbarHtml += "<span class='sa-toolbar-spacer'></span>"
            toolbarHtml += "<div class='sa-toolbar-group'><button class='sa-range-btn' onclick='SaExportCsv()' title='Download the floor summary as a CSV file'>Export</button><button class='sa-range-btn' onclick='SaPrint()' title='Print this page'>Print</button></div>"

            'Hidden state read by the page's JavaScript
            toolbarHtml += "<span id='saState' style='display:none;' data-range='" & HtmlAttr(sRange) & "' data-cat='" & HtmlAttr(String.Join(",", selIds)) & "'></span>"

            divToolbar.InnerHtml = toolbarHtml

            Dim TotalBookings As Integer = 0
            Dim UniqueUsers As Integer = 0
            Dim TotalEmployees As Integer = 0
            Dim PeakDay As String = ""

            'Total bookings in the range (all staff, not just desk-linked ones).
            'When a category filter is on, only bookings at desks in the
            'selected categories are counted.
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT COUNT(*) FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & CatFilterSql(cmd, "", selKeys) : cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            ' A failed query leaves the figure at 0 and the page still renders.
            Try : TotalBookings = cmd.ExecuteScalar : Catch : End Try
            cmd.Dispose()

            'Unique employees that booked desks in the range
            cmd = cn.CreateCommand
            ' COUNT(DISTINCT ...) skips NULL employee_id values.
            cmd.CommandText = "SELECT COUNT(DISTINCT employee_id) FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & CatFilterSql(cmd, "", selKeys) : cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try : UniqueUsers = cmd.ExecuteScalar : Catch : End Try
            cmd.Dispose()

            'Total employees
            cmd = cn.CreateCommand
            ' Not limited by range or category; this is also the employee side of the ratio KPI.
            cmd.CommandText = "SELECT COUNT(*) FROM _Employees"
            Try : TotalEmployees = cmd.ExecuteScalar : Catch : End Try
            cmd.Dispose()

            'Bookings by day of the week
            Dim dayOfWeekData As New List(Of Dictionary(Of String, Object))
            cmd = cn.CreateCommand
            Dim sCatSql As String = CatFilterSql(cmd, "", selKeys)
            If bSQLite Then
                cmd.CommandText = "SELECT CAST(strftime('%w', StartTime) AS INTEGER) AS dow, COUNT(*) AS cnt FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & sCatSql & " GROUP BY CAST(strftime('%w', StartTime) AS INTEGER) ORDER BY dow"
            Else
                cmd.CommandText = "SELECT (DATEDIFF(day, '1900-01-07', CAST(StartTime AS datetime)) % 7) AS dow, COUNT(*) AS cnt FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & sCatSql & " GROUP BY (DATEDIFF(day, '1900-01-07', CAST(StartTime AS datetime)) % 7) ORDER BY dow"   '1900-01-07 is a Sunday, so 0 = Sunday
            End If
            cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try
                Dim dr = cmd.ExecuteReader
                Dim peakCount As Integer = 0
                Dim dows() As String = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
                While dr.Read
                    Dim d As New Dictionary(Of String, Object)
                    d("dow") = CInt(dr("dow"))
                    d("cnt") = CInt(dr("cnt"))
                    dayOfWeekData.Add(d)
                    ' Strict > with rows ordered by dow means a tie keeps the earlier weekday,
                    ' counting Sunday as first.
                    If CInt(dr("cnt")) > peakCount Then
                        peakCount = CInt(dr("cnt"))
                        PeakDay = dows(CInt(dr("dow")))
                    End If
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()
            data("dayOfWeek") = dayOfWeekData

            'Bookings by department
            Dim deptData As New List(Of Dictionary(Of String, Object))
            cmd = cn.CreateCommand
            sCatSql = CatFilterSql(cmd, "b.", selKeys)
            If bSQLite Then
                ' Bookings with no matching employee, or with no department, are grouped under "".
                ' Only the 10 largest groups are kept.
                cmd.CommandText = "SELECT COALESCE(e.department, '') AS dept, COUNT(*) AS cnt FROM _Bookings b LEFT JOIN _Employees e ON b.employee_id = e.Id WHERE b.StartTime >= @startdate AND b.StartTime < @enddate" & sCatSql & " GROUP BY COALESCE(e.department, '') ORDER BY cnt DESC LIMIT 10"
            Else
                cmd.CommandText = "SELECT TOP (10) COALESCE(e.department, '') AS dept, COUNT(*) AS cnt FROM _Bookings b LEFT JOIN _Employees e ON b.employee_id = e.Id WHERE b.StartTime >= @startdate AND b.StartTime < @enddate" & sCatSql & " GROUP BY COALESCE(e.department, '') ORDER BY cnt DESC"
            End If
            cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim d As New Dictionary(Of String, Object)
                    d("dept") = dr("dept").ToString
                    d("cnt") = CInt(dr("cnt"))
                    deptData.Add(d)
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()
            data("departments") = deptData

            'Booking hour distributions
            Dim hourlyData As New List(Of Dictionary(Of String, Object))
            cmd = cn.CreateCommand
            sCatSql = CatFilterSql(cmd, "", selKeys)
            If bSQLite Then
                cmd.CommandText = "SELECT CAST(strftime('%H', StartTime) AS INTEGER) AS hr, COUNT(*) AS cnt FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & sCatSql & " GROUP BY CAST(strftime('%H', StartTime) AS INTEGER) ORDER BY hr"
            Else
                cmd.CommandText = "SELECT DATEPART(hour, CAST(StartTime AS datetime)) AS hr, COUNT(*) AS cnt FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate" & sCatSql & " GROUP BY DATEPART(hour, CAST(StartTime AS datetime)) ORDER BY hr"
            End If
            cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim d As New Dictionary(Of String, Object)
                    d("hr") = CInt(dr("hr"))
                    d("cnt") = CInt(dr("cnt"))
                    hourlyData.Add(d)
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()
            data("hourly") = hourlyData

            'Which desk ids do we count (filter on the chosen categories, or every desk on the plan)
            Dim deskMatches As Func(Of String, Boolean) = Function(id) deskFloor.ContainsKey(id) AndAlso (Not catFilterOn OrElse selKeys.Contains(deskCat(id)))

            'Desks that are permanently assigned
            Dim permDeskIds As New HashSet(Of String)
            cmd = cn.CreateCommand
            cmd.CommandText = "SELECT DISTINCT desk_id FROM _Employees WHERE desk_id IS NOT NULL AND desk_id <> ''"
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim d As String = dr("desk_id").ToString
                    ' Assignments to desks that are not on the plan, or outside the filter, are
                    ' dropped.
                    If deskMatches(d) Then permDeskIds.Add(d)
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()

            'For each day in the range, the in-scope desks that were booked
            '(without a filter, a day with bookings only at desks off the plan still gets an entry)
            Dim bookedByDayDeskIds As New SortedDictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)  'YYYY-MM-DD -> deskIds
            cmd = cn.CreateCommand
            If bSQLite Then
                cmd.CommandText = "SELECT DISTINCT DATE(StartTime) AS dt, desk_id FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate"
            Else
                cmd.CommandText = "SELECT DISTINCT SUBSTRING(CAST(StartTime AS varchar(30)), 1, 10) AS dt, desk_id FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate"
            End If
            cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim deskId As String = dr("desk_id").ToString
                    ' Without a filter, a booking at a desk that is not on the plan still creates
                    ' that day's entry, with no desk added to it. Such a day then appears in the
                    ' trend with permanent occupancy only. It also counts in the day total used by
                    ' sumOcc. With a filter on, off-plan desks are ignored entirely.
                    If deskMatches(deskId) OrElse (Not catFilterOn AndAlso Not deskFloor.ContainsKey(deskId)) Then
                        ' Keys are cut to the first 10 characters so that both SQL dialects
                        ' produce the same "YYYY-MM-DD" key.
                        Dim dtStr As String = dr("dt").ToString : If dtStr.Length > 10 Then dtStr = Left(dtStr, 10)
                        If Not bookedByDayDeskIds.ContainsKey(dtStr) Then bookedByDayDeskIds(dtStr) = New HashSet(Of String)
                        If deskMatches(deskId) Then bookedByDayDeskIds(dtStr).Add(deskId)
                    End If
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()

            'Number of bookings per desk in the range
            Dim deskBookings As New Dictionary(Of String, Integer)
            cmd = cn.CreateCommand
            cmd.CommandText = "SELECT desk_id, COUNT(*) AS cnt FROM _Bookings WHERE StartTime >= @startdate AND StartTime < @enddate GROUP BY desk_id"
            cmd.Parameters.AddWithValue("@startdate", dateFromStr) : cmd.Parameters.AddWithValue("@enddate", dateToStr)
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim d As String = dr("desk_id").ToString
                    If deskMatches(d) Then deskBookings(d) = If(deskBookings.ContainsKey(d), deskBookings(d), 0) + CInt(dr("cnt"))
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()

            'Which spaces are occupied today
            Dim todayOccupied As New HashSet(Of String)(permDeskIds)
            cmd = cn.CreateCommand
            ' A booking is occupying today when it starts before tomorrow and ends today or later.
            ' With no end time, it must start today. The bounds are "yyyy-MM-dd" strings.
            cmd.CommandText = "SELECT DISTINCT desk_id FROM _Bookings WHERE StartTime < @tomorrow AND (EndTime >= @today OR ((EndTime IS NULL OR EndTime = '') AND StartTime >= @today))"
            cmd.Parameters.AddWithValue("@today", todayStr) : cmd.Parameters.AddWithValue("@tomorrow", tomorrowStr)
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim d As String = dr("desk_id").ToString
                    If deskMatches(d) Then todayOccupied.Add(d)
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()

            'Per-floor, per-category stats (floor id -> category key -> stats):
            'capacity, assignments, bookings, booked desk-days and occupied today.
            Dim categoryStats As New Dictionary(Of String, Dictionary(Of String, SpaceStat))
            ' Creates the floor and category entries on first use. It returns Nothing for a desk
            ' id that is not in deskFloor. Every id passed in below comes from a set already
            ' filtered by deskMatches, so none of them can be off the plan.
            Dim spaceStats As New Func(Of String, SpaceStat)(Function(id As String) As SpaceStat
                                                                 If Not deskFloor.ContainsKey(id) Then Return Nothing
                                                                 Dim f As String = deskFloor(id)
                                                                 If Not categoryStats.ContainsKey(f) Then categoryStats(f) = New Dictionary(Of String, SpaceStat)
                                                                 Dim k As String = deskCat(id)
                                                                 If Not categoryStats(f).ContainsKey(k) Then categoryStats(f)(k) = New SpaceStat
                                                                 Return categoryStats(f)(k)
                                                             End Function)
            Dim scopedDesks As Integer = 0                        'capacity of every in-scope space, category-filtered
            For Each id As String In deskFloor.Keys
                ' In a single-line If, both statements after Then belong to the If. scopedDesks
                ' therefore counts only matching desks.
                If deskMatches(id) Then spaceStats(id).Desks += 1 : scopedDesks += 1
            Next
            For Each id As String In permDeskIds
                spaceStats(id).Assigned += 1
            Next
            For Each kv In deskBookings
                spaceStats(kv.Key).Bookings += kv.Value
            Next
            For Each dm In bookedByDayDeskIds.Values
                For Each deskId In dm
                    ' Permanently assigned desks are left out here because OccupancyPct and sumOcc
                    ' already count them for every day through Assigned.
                    If Not permDeskIds.Contains(deskId) Then spaceStats(deskId).BookedDeskDays += 1
                Next
            Next
            For Each deskId In todayOccupied
                spaceStats(deskId).OccupiedToday += 1
            Next
            Dim permanentAssignments As Integer = permDeskIds.Count   'used by the KPI strip
            data("permanentAssignments") = permanentAssignments

            'Per-category totals (summed across the floors)
            Dim catTotals As New Dictionary(Of String, SpaceStat)
            For Each floorCats In categoryStats.Values
                For Each fc In floorCats
                    If Not catTotals.ContainsKey(fc.Key) Then catTotals(fc.Key) = New SpaceStat
                    catTotals(fc.Key).Add(fc.Value)
                Next
            Next

            'Booking / occupancy data for the charts:
            Dim dailyData As New List(Of Dictionary(Of String, Object))     'one point per day with the occupancy % for the whole scope
            Dim catDaily As New Dictionary(Of String, List(Of Double))      'one series per category when the breakdown is shown
            If showCatBreakdown Then
                For Each c In sortedFiltered
                    catDaily(c.Key) = New List(Of Double)
                Next
            End If

            For Each kv In bookedByDayDeskIds  'kv.Value holds the in-scope desks that were booked on that day
                Dim iDayBookingsNOTperm As Integer = 0, iTotalCatBookings As New Dictionary(Of String, Integer) 'desks booked that day that are not permanently assigned, in total and per category
                For Each deskId In kv.Value
                    If Not permDeskIds.Contains(deskId) Then
                        iDayBookingsNOTperm += 1
                        If showCatBreakdown Then iTotalCatBookings(deskCat(deskId)) = If(iTotalCatBookings.ContainsKey(deskCat(deskId)), iTotalCatBookings(deskCat(deskId)), 0) + 1
                    End If
                Next
                Dim point As New Dictionary(Of String, Object)
                point("dt") = kv.Key
                Dim occ As Double = 0.0, occPerm As Double = 0.0, occBkd As Double = 0.0

                If scopedDesks > 0 Then 'with no desks in scope every percentage stays 0
                    ' Rounded to whole percent and then capped at 100. permPct and bookPct are
                    ' rounded to one decimal, so the three values need not add up exactly.
                    ' Example: 12 permanent plus 8 booked over 40 desks gives 50%.
                    occ = Math.Min(100, Math.Round((permanentAssignments + iDayBookingsNOTperm) / scopedDesks * 100, 0))
                    occPerm = Math.Round(permanentAssignments / scopedDesks * 100, 1)
                    occBkd = Math.Round(iDayBookingsNOTperm / scopedDesks * 100, 1)
                End If

                point("pct") = CInt(occ)            'total, permanently assigned and booked occupancy % for that day
                point("permPct") = occPerm
                point("bookPct") = occBkd
                dailyData.Add(point)

                If showCatBreakdown Then
                    For Each c In sortedFiltered
                        Dim sp = If(catTotals.ContainsKey(c.Key), catTotals(c.Key), New SpaceStat) 'this category's totals: desks, assigned desks, bookings, etc...
                        Dim dayCatBookings = If(iTotalCatBookings.ContainsKey(c.Key), iTotalCatBookings(c.Key), 0)  'the category's bookings that day
                        ' Same formula per category, using that category's summed assigned desks
                        ' and its bookings for the day. A category with no desks gives 0.
                        catDaily(c.Key).Add(If(sp.Desks > 0, Math.Min(100, Math.Round((sp.Assigned + dayCatBookings) / sp.Desks * 100, 1)), 0.0))
                    Next
                End If
            Next
            data("dailyTrend") = dailyData

            If showCatBreakdown Then
                Dim catTrend As New List(Of Dictionary(Of String, Object))
                For Each c In sortedFiltered
                    Dim d As New Dictionary(Of String, Object)
                    d("name") = c.Name
                    d("values") = catDaily(c.Key)
                    catTrend.Add(d)
                Next
                data("catTrend") = catTrend
            End If

            'Average daily occupancy over the days with bookings
            Dim avgOccupancy As Integer = 0
            ' Averaged only over days that have an entry, not over every day in the range. With no
            ' such day, it falls back to the permanent share alone.
            If dailyData.Count > 0 Then
                Dim sum As Integer = 0
                For Each d In dailyData
                    sum += CInt(d("pct"))
                Next
                ' Math.Round defaults to banker's rounding, so 50.5 becomes 50 and 51.5 becomes
                ' 52. Example: daily values 40, 50 and 61 give 151 / 3 = 50.33, shown as 50.
                avgOccupancy = CInt(Math.Round(sum / dailyData.Count, 0))
            ElseIf scopedDesks > 0 Then
                avgOccupancy = CInt(Math.Min(100, Math.Round(permanentAssignments / scopedDesks * 100, 0)))
            End If

            'The floors, with their employee counts
            Dim floorsData As New List(Of Dictionary(Of String, Object))
            cmd = cn.CreateCommand
            ' Employees are counted per floor by _Employees.floor_id, independent of desk
            ' assignments.
            cmd.CommandText = "SELECT f.floor_id, f.FloorName, (SELECT COUNT(*) FROM _Employees e WHERE e.floor_id = f.floor_id) AS emps FROM _Floors f ORDER BY f.FloorName"
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim f As New Dictionary(Of String, Object)  'one entry per floor
                    f("id") = dr("floor_id").ToString
                    f("name") = dr("FloorName").ToString
                    f("emps") = CInt(dr("emps"))
                    floorsData.Add(f)
                End While
                dr.Close()
            Catch : End Try
            cmd.Dispose()

            'A floor's totals, summed across its categories
            Dim floorStats As New Func(Of String, SpaceStat)(Function(flId As String) As SpaceStat
                                                                 Dim total As New SpaceStat
                                                                 If categoryStats.ContainsKey(flId) Then
                                                                     For Each cs In categoryStats(flId).Values
                                                                         total.Add(cs)
                                                                     Next
                                                                 End If
                                                                 Return total
                                                             End Function)

            'With a category filter on, drop the floors that have none of its desks.
            If catFilterOn AndAlso scopedDesks > 0 Then floorsData.RemoveAll(Function(f) floorStats(f("id").ToString).Desks = 0)

            'Build the floor list: one row per floor, with its capacity and employee count
            Dim floorRowsData As New List(Of Dictionary(Of String, Object))
            For Each f In floorsData
                Dim frd As New Dictionary(Of String, Object)
                frd("id") = f("id")
                frd("name") = f("name")
                frd("desks") = floorStats(f("id").ToString).Desks
                frd("emps") = f("emps")
                floorRowsData.Add(frd)
            Next
            data("floors") = floorRowsData

            'With several categories in view, break each floor's capacity down by category.
            'A cross-tab of floors by categories
            If showCatBreakdown Then
                Dim floorCatsData As New List(Of Dictionary(Of String, Object))
                For Each c In sortedFiltered
                    Dim vals As New List(Of Integer)
                    For Each f In floorsData   'For each category, go through each floor, and add its desks in that category
                        Dim fid As String = f("id").ToString
                        ' One value per floor, in the same order as data("floors").
                        vals.Add(If(categoryStats.ContainsKey(fid) AndAlso categoryStats(fid).ContainsKey(c.Key), categoryStats(fid)(c.Key).Desks, 0))
                    Next
                    Dim fcd As New Dictionary(Of String, Object)
                    fcd("name") = c.Name
                    fcd("desks") = vals
                    floorCatsData.Add(fcd)
                Next
                data("floorCats") = floorCatsData
            End If

            '--- KPI strip  (the cards' HTML, plus each figure as a label / value pair for the client)
            Dim kpis As New List(Of Dictionary(Of String, Object))
            Dim addKpi As Action(Of String, String) = Sub(l As String, v As String)
                                                          Dim k As New Dictionary(Of String, Object)
                                                          k("label") = l
                                                          k("value") = v
                                                          kpis.Add(k)
                                                      End Sub

            Dim kpiHtml As String = ""

            'Total Bookings
            kpiHtml += "<div class='sa-kpi-card'>"
            kpiHtml += "<span class='sa-kpi-label'>Total Bookings</span>"
            kpiHtml += "<span class='sa-kpi-value'>" & TotalBookings.ToString("N0") & "</span>"
            kpiHtml += "<span class='sa-kpi-change sa-kpi-neutral'>" & permanentAssignments & " permanent</span>"
            kpiHtml += "</div>"
            addKpi("Total Bookings", TotalBookings.ToString())
            addKpi("Permanently Assigned", permanentAssignments.ToString())

            'Avg daily Occupancy
            kpiHtml += "<div class='sa-kpi-card'>"
            kpiHtml += "<span class='sa-kpi-label'>Avg Daily Occupancy</span>"
            kpiHtml += "<span class='sa-kpi-value'>" & avgOccupancy & "%</span>"
            kpiHtml += "</div>"
            addKpi("Avg Daily Occupancy", avgOccupancy & "%")

            'Unique Users
            kpiHtml += "<div class='sa-kpi-card'>"
            kpiHtml += "<span class='sa-kpi-label'>Unique Users</span>"
            kpiHtml += "<span class='sa-kpi-value'>" & UniqueUsers.ToString("N0") & "</span>"
            kpiHtml += "</div>"
            addKpi("Unique Users", UniqueUsers.ToString())

            'Peak Day (of the week)
            kpiHtml += "<div class='sa-kpi-card'>"
            kpiHtml += "<span class='sa-kpi-label'>Peak Day</span>"
            kpiHtml += "<span class='sa-kpi-value' style='font-size:20px;'>" & If(PeakDay <> "", PeakDay, "—") & "</span>"
            kpiHtml += "</div>"
            addKpi("Peak Day", If(PeakDay <> "", PeakDay, ""))

            'Space : Employee ratio (employees per space)
            Dim ratio As String = "—"
            If scopedDesks > 0 AndAlso TotalEmployees > 0 Then
                ' Employees per desk, to one decimal. Example: 120 employees over 80 desks gives
                ' "1 : 1.5".
                ratio = "1 : " & (Math.Round(TotalEmployees / scopedDesks, 1)).ToString
            End If
            Dim unit As String = If(catFilterOn, "spaces", "desks")
            kpiHtml += "<div class='sa-kpi-card'>"
            kpiHtml += "<span class='sa-kpi-label'>" & If(catFilterOn, "Space : Employee", "Desk : Employee") & "</span>"
            kpiHtml += "<span class='sa-kpi-value'>" & ratio & "</span>"
            kpiHtml += "<span class='sa-kpi-change sa-kpi-neutral'>" & scopedDesks & " " & unit & " / " & TotalEmployees & " employees</span>"
            kpiHtml += "</div>"
            ' The dash placeholder is sent as an empty value.
            addKpi(If(catFilterOn, "Space : Employee", "Desk : Employee"), ratio.Replace("—", ""))
            addKpi("Total " & If(catFilterOn, "Spaces", "Desks"), scopedDesks.ToString())
            addKpi("Total Employees", TotalEmployees.ToString())


            'When categories are in use: average occupied / available per day
            'and occupied today, plus a per-category table when the breakdown is shown
            If catsInUse Then
                Dim iBookedDays As Integer = bookedByDayDeskIds.Count
                Dim sumOcc As Func(Of SpaceStat, Integer) = Function(s As SpaceStat) As Integer
                                                                ' Average desks occupied per day for one stat block.
                                                                ' This is the assigned desks plus the booked
                                                                ' desk-days spread over the days that have an entry
                                                                ' in bookedByDayDeskIds, which is not the length of
                                                                ' the range. The result is capped at the block's own
                                                                ' desks. Example: Assigned 4, BookedDeskDays 30 over
                                                                ' 10 days gives 4 + 3 = 7.
                                                                Return CInt(Math.Min(s.Desks, Math.Round(s.Assigned + If(iBookedDays > 0, s.BookedDeskDays / iBookedDays, 0), 0)))
                                                            End Function
                Dim sumOccDayS As Integer = 0
                For Each orig In catTotals.Values
                    sumOccDayS += sumOcc(orig)
                Next
                Dim iOccToday As Integer = todayOccupied.Count

                ' This card stays open until after the optional category table, so the table sits
                ' inside it.
                kpiHtml += "<div class='sa-kpi-card" & If(showCatBreakdown, " sa-kpi-wide", "") & "' title='Average spaces occupied per day over " & rangeLabel & " (assigned or booked)'>"
                kpiHtml += "<span class='sa-kpi-label'>Avg Occupied per Day</span>"
                kpiHtml += "<span class='sa-kpi-value'>" & sumOccDayS & " <span class='sa-kpi-of'>/ " & scopedDesks & "</span></span>"
                ' Each category's sumOcc is capped at its own desks, and the categories' desks add
                ' up to scopedDesks. So sumOccDayS never exceeds scopedDesks and this "available"
                ' figure is never negative.
                kpiHtml += "<span class='sa-kpi-change sa-kpi-neutral'>" & scopedDesks - sumOccDayS & " available on average &middot; " & iOccToday & " occupied today</span>"
                addKpi("Avg Occupied per Day", sumOccDayS.ToString())
                addKpi("Avg Available per Day", (scopedDesks - sumOccDayS).ToString())
                addKpi("Occupied Today", iOccToday.ToString())
                addKpi("Available Today", (scopedDesks - iOccToday).ToString())

                'Add a table of these numbers, one row per category with its occupied / available / today figures
                If showCatBreakdown Then
                    kpiHtml += "<table class='sa-kpi-cats'>"
                    kpiHtml += "<tr class='sa-kpi-cats-head'><td></td><td>Avg occupied</td><td>Avg available</td><td>Today</td></tr>"
                    For Each c In sortedFiltered
                        Dim st = If(catTotals.ContainsKey(c.Key), catTotals(c.Key), New SpaceStat)
                        Dim catOccDay = sumOcc(st)
                        kpiHtml += "<tr><td>" & Web.HttpUtility.HtmlEncode(c.Name) & "</td><td>" & catOccDay & " / " & st.Desks & "</td><td>" & st.Desks - catOccDay & "</td><td>" & st.OccupiedToday & "</td></tr>"
                        addKpi(c.Name & " - Total", st.Desks.ToString)
                        addKpi(c.Name & " - Avg Occupied per Day", catOccDay.ToString)
                        addKpi(c.Name & " - Avg Available per Day", (st.Desks - catOccDay).ToString)
                        addKpi(c.Name & " - Occupied Today", st.OccupiedToday.ToString)
                    Next
                    kpiHtml += "</table>"
                End If
                kpiHtml += "</div>"
            End If

            divKPIStrip.InnerHtml = kpiHtml

            data("kpis") = kpis

            '--- Floor table: one row per floor plus, when the breakdown is
            '    shown, a per-category sub-row beneath it that the floor row
            '    toggles.  The same rows are also handed to the client for
            '    the CSV export.
            Dim floorRows As New List(Of Dictionary(Of String, Object))
            Dim floorBody As String = ""
            floorBody += "<table class='sa-floor-table'>"
            floorBody += "<thead><tr><th>Floor</th><th>" & If(multiCats, "Spaces", If(catFilterOn, Web.HttpUtility.HtmlEncode(sCatName), "Desks")) & "</th><th>Employees</th><th>Assigned</th><th>Bookings</th>"
            If catsInUse Then floorBody += "<th>Occupied Today</th><th>Available</th>"
            floorBody += "<th>Avg Occupancy</th><th style='width:180px;'>Utilisation</th><th>Status</th></tr></thead>"
            floorBody += "<tbody>"
            For Each f In floorsData
                Dim fid As String = f("id").ToString
                Dim fStats As SpaceStat = floorStats(fid)
                ' With a filter on, the export row names the selected categories.
                floorRows.Add(FloorRowJson(f("name").ToString, If(catFilterOn, sCatName, ""), fStats, f("emps"), iDays))

                'Each category row, placed right underneath the current floor row, so the floor row can toggle them in the page
                Dim catHtml As String = ""
                If showCatBreakdown AndAlso categoryStats.ContainsKey(fid) Then
                    For Each c In sortedFiltered
                        If categoryStats(fid).ContainsKey(c.Key) Then
                            Dim st = categoryStats(fid)(c.Key)
                            catHtml += FloorRowHtml(Web.HttpUtility.HtmlEncode(c.Name), st, "", True, iDays, "sa-cat-row")
                            ' Sub-rows carry no employee count, so their export value is "".
                            floorRows.Add(FloorRowJson(f("name").ToString, c.Name, st, Nothing, iDays))
                        End If
                    Next
                End If

                'The floor row gets an expander arrow and only becomes clickable when the floor has category sub rows
                Dim label As String = Web.HttpUtility.HtmlEncode(f("name").ToString)
                If catHtml <> "" Then label = "<span class='sa-expander'></span>" & label
                ' Floor rows show the today columns only when categories are in use. Category
                ' sub-rows always show them, and they exist only under the breakdown, so both row
                ' kinds have the same columns.
                floorBody += FloorRowHtml(label, fStats, f("emps").ToString, catsInUse, iDays,
                                          If(catHtml <> "", "sa-floor-row sa-expandable", "sa-floor-row"))
                floorBody += catHtml
            Next
            floorBody += "</tbody></table>"
            If showCatBreakdown Then floorBody = "<div class='sa-table-hint'>Select a floor to see its categories</div>" & floorBody
            divFloorTable.InnerHtml = floorBody
            data("floorRows") = floorRows

            '--- Package info for the client
            Dim meta As New Dictionary(Of String, Object)
            meta("project") = sSessionGUID
            meta("from") = dateFrom.ToString("yyyy-MM-dd", inv)
            meta("to") = dateTo.ToString("yyyy-MM-dd", inv)
            meta("rangeText") = dateFrom.ToString("MMM d, yyyy") & " — " & dateTo.ToString("MMM d, yyyy")
            meta("category") = If(catFilterOn, sCatName, "")
            meta("catsInUse") = catsInUse
            data("meta") = meta

            ' MaxJsonLength is raised because the serializer's default limit throws on large
            ' ranges.
            Dim sDataJson As String = New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.Serialize(data)
            ' HTML-encoded so any markup-like text in the JSON stays text inside the textarea.
            litAnalyticsData.Text = "<textarea id='saDataJson' style='display:none;'>" & Web.HttpUtility.HtmlEncode(sDataJson) & "</textarea>"

        Catch ex As Exception
            ' Only the KPI strip shows the error. The toolbar set earlier stays in place.
            divKPIStrip.InnerHtml = "<div style='color:#c0392b;padding:20px;'>Error loading analytics: " & Web.HttpUtility.HtmlEncode(ex.Message) & "</div>"
        End Try

        cn.Close()

    End Sub

#End Region


#Region "Helpers"
    ''' <summary>
    ''' Counts for one floor and category block. Add sums every field to roll blocks up into floor
    ''' and category totals.
    ''' </summary>
    Private Class SpaceStat
        Public Desks As Integer         'capacity (rows in _Desks)
        Public Assigned As Integer      'permanently assigned desks
        Public Bookings As Integer      'bookings placed in the range (all employees)
        Public BookedDeskDays As Integer 'days on which a desk that is not permanently assigned was booked
        Public OccupiedToday As Integer 'assigned OR booked (today) - never counted twice
        Public Sub Add(ByVal o As SpaceStat)
            Desks += o.Desks : Assigned += o.Assigned : Bookings += o.Bookings : BookedDeskDays += o.BookedDeskDays : OccupiedToday += o.OccupiedToday
        End Sub
    End Class

    Private Shared Sub LoadDesks(cn As Object,
                          deskFloor As Dictionary(Of String, String),
                          deskCat As Dictionary(Of String, String),
                          cats As Dictionary(Of String, CatInfo))
        'Loads every desk (the first row for each desk id) with its floor
        'and category, along with the tally of desks carrying each category.
        '
        'Reads the _Desks.Category column - the name of the category, as
        'written by the floor-plan builder's Category dropdown.  Databases
        'without that column are read again without it, so every desk
        'falls into the Uncategorized bucket.

        'First try with the Category column; if the desks cannot be read, try again without it.
        Dim useName As Boolean = True
        For attempt = 1 To 2
            Dim cmd = cn.CreateCommand
            cmd.CommandText = If(useName,
                "SELECT desk_id, floor_id, Category FROM _Desks",
                "SELECT desk_id, floor_id FROM _Desks")
            Try
                Dim dr = cmd.ExecuteReader
                While dr.Read
                    Dim deskId As String = dr("desk_id").ToString

                    'Only the first row for each desk counts; record its floor and category and add to the tally
                    If Not deskFloor.ContainsKey(deskId) Then
                        ' Only spaces are trimmed, matching LTRIM and RTRIM in CatFilterSql.
                        Dim sCatName As String = If(useName, ((dr("Category").ToString) & "").Trim(" "c), "")
                        Dim key As String = CatKey(sCatName)
                        deskFloor(deskId) = dr("floor_id").ToString
                        deskCat(deskId) = key
                        If Not cats.ContainsKey(key) Then
                            ' The display name comes from the first desk seen with that key. Names
                            ' differing only in case or in surrounding spaces share one entry.
                            cats(key) = New CatInfo With {.Key = key, .Name = If(key = "", UNCATEGORIZED_NAME, sCatName)}
                        End If
                        cats(key).Count += 1
                    End If
                End While
                dr.Close()
                cmd.Dispose()
            Catch
                'Category column not available - start over and try again without it.
                cmd.Dispose()
                ' Rows read before the failure are discarded so the retry starts from empty. If
                ' the retry also fails, every desk list stays empty.
                deskFloor.Clear() : deskCat.Clear() : cats.Clear()
                If useName Then
                    useName = False
                    Continue For
                End If
            End Try
            Exit For
        Next
    End Sub

    Private Shared Function CatKey(ByVal s As String) As String
        'Lower-case normalisation used to match categories by id.  The
        'Uncategorized bucket (empty value) returns "".
        s = (s & "").Trim(" "c)
        Dim sb As New System.Text.StringBuilder(s.Length)
        For Each ch In s
            ' Only ASCII A–Z are folded, whatever the culture, and other letters keep their case.
            ' Keys are compared with LOWER(LTRIM(RTRIM(...))) in CatFilterSql, so this
            ' normalisation and that SQL must stay in step.
            If ch >= "A"c AndAlso ch <= "Z"c Then sb.Append(ChrW(AscW(ch) + 32)) Else sb.Append(ch)
        Next
        Return sb.ToString
    End Function

    Private Shared Function CatFilterSql(ByVal cmd As Object, ByVal sAlias As String, ByVal selKeys As HashSet(Of String)) As String
        'When a category filter is applied, return extra WHERE clause SQL plus parameters limiting bookings to desks that carry one of the selected categories (sAlias prefixes a joined table, e.g. "b."); otherwise return "".
        If selKeys Is Nothing Then Return ""

        Dim sPlaceholders As New List(Of String)
        For Each k In selKeys
            ' Parameter names come from the running count (@cat0, @cat1, ...). They are unique
            ' within one call, so call this once per command.
            Dim sParamName As String = "@cat" & sPlaceholders.Count

            cmd.Parameters.AddWithValue(sParamName, k)
            sPlaceholders.Add(sParamName)
        Next

        ' The Uncategorized key "" matches desks whose Category is NULL or blank, through the
        ' COALESCE. Bookings at desks not in _Desks never match once a filter is on.
        Return " AND " & sAlias & "desk_id IN (SELECT desk_id FROM _Desks WHERE LOWER(LTRIM(RTRIM(COALESCE(Category, '')))) IN (" & String.Join(", ", sPlaceholders) & "))"
    End Function

    Private Shared Function OccupancyPct(ByVal s As SpaceStat, ByVal iDays As Integer) As Integer
        'Average daily occupancy for a stat block, capped at 100%.  Occupied
        'days = permanent assignments plus booked desk-days.
        If s.Desks <= 0 OrElse iDays <= 0 Then Return 0
        ' Worked example: Desks 10, Assigned 4, BookedDeskDays 60 over iDays 30 gives (4*30 + 60)
        ' / (10*30) = 180 / 300 = 60%. Assigned desks count as occupied on every day of the range,
        ' while BookedDeskDays only holds days for desks that are not permanently assigned, so no
        ' desk-day is counted twice.
        Dim occ = Math.Min(100, Math.Round((CDbl(s.Assigned) * iDays + s.BookedDeskDays) / (CDbl(s.Desks) * iDays) * 100, 0))
        Return CInt(occ)
    End Function

    Private Shared Function FloorRowHtml(ByVal sNameHtml As String, ByVal s As SpaceStat, ByVal sEmps As String, ByVal bShowToday As Boolean, ByVal iDays As Integer, ByVal sRowClass As String) As String
        'One <tr> for the floor table (and for its per-category sub-rows).
        'The caller supplies the label HTML (so the floor row can carry its
        'expander) and the row class (so the floor rows can toggle their sub-rows).
        Dim occPct = OccupancyPct(s, iDays)
        Dim utilClass = "sa-util-high", badgeClass = "sa-badge sa-badge-green", badgeText = "Healthy"
        ' At 75% or more the row is Healthy, from 50% to 74% it is Moderate, and below 50% it is
        ' Underused.
        If occPct < 50 Then
            utilClass = "sa-util-low" : badgeClass = "sa-badge sa-badge-red" : badgeText = "Underused"
        ElseIf occPct < 75 Then
            utilClass = "sa-util-med" : badgeClass = "sa-badge sa-badge-amber" : badgeText = "Moderate"
        End If

        Dim html As String = "<tr class='" & sRowClass & "'>"
        html += "<td>" & sNameHtml & "</td>"
        html += "<td>" & s.Desks & "</td>"
        html += "<td>" & sEmps & "</td>"
        html += "<td>" & s.Assigned & "</td>"
        html += "<td>" & s.Bookings & "</td>"
        If bShowToday Then
            html += "<td>" & s.OccupiedToday & "</td>"
            html += "<td>" & s.Desks - s.OccupiedToday & "</td>"
        End If
        html += "<td>" & occPct & "%</td>"
        ' occPct is always 0–100, so the bar width stays within its track.
        html += "<td><div class='sa-util-bar-bg'><div class='sa-util-bar-fill " & utilClass & "' style='width:" & occPct & "%'></div></div></td>"
        html += "<td><span class='" & badgeClass & "'>" & badgeText & "</span></td>"
        html += "</tr>"
        Return html
    End Function

    ''' <summary>
    ''' One export row. occ uses the same calculation as the table so the CSV matches the page.
    ''' </summary>
    Private Shared Function FloorRowJson(ByVal sFloor As String, ByVal sCategory As String, ByVal s As SpaceStat, ByVal emps As Object, ByVal iDays As Integer) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        d("floor") = sFloor
        d("category") = sCategory   'empty when shown without a category breakdown
        d("desks") = s.Desks
        d("emps") = If(emps Is Nothing, "", emps.ToString)
        d("assigned") = s.Assigned
        d("bookings") = s.Bookings
        d("occupied") = s.OccupiedToday
        d("available") = s.Desks - s.OccupiedToday
        d("occ") = OccupancyPct(s, iDays)
        Return d
    End Function

    Private Shared Function HtmlAttr(ByVal s As String) As String
        'Encodes a string so that it is safe in a single-quoted HTML attribute
        '(e.g. the data-cat token on a toolbar button)
        Return Web.HttpUtility.HtmlAttributeEncode(s).Replace("'", "&#39;")
    End Function

#End Region

End Class
