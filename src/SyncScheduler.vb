Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' Runs each project's directory sync on its schedule, kept in _Properties: SyncType (syncad,
''' syncazuread), SyncSchedule (off, hourly, daily, twicedaily, weekly), SyncTime1 and SyncTime2
''' (hour of day, e.g. "7" or "07:30", in the project time zone), SyncDay (weekly: a day name or
''' 0-6 from Sunday), SyncNextRun, SyncLastRun (UTC "yyyy-MM-dd HH:mm:ss") and SyncLastResult.
''' One timer started with the application looks at every project once a minute.
''' </summary>
Public Class SyncScheduler

    Private Const CHECK_INTERVAL_SECONDS As Integer = 60
    Private Const FIRST_CHECK_SECONDS As Integer = 10
    Private Const UTC_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

    Private Shared CheckTimer As Timer
    Private Shared SchedulerRoot As String = ""
    Private Shared CheckRunning As Integer = 0
    Private Shared ReadOnly ProjectsSyncing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub InitializeAllProjects(rootPath As String)
        SchedulerRoot = rootPath
        If CheckTimer Is Nothing Then
            CheckTimer = New Timer(AddressOf CheckAllProjects, Nothing, TimeSpan.FromSeconds(FIRST_CHECK_SECONDS), TimeSpan.FromSeconds(CHECK_INTERVAL_SECONDS))
        End If
    End Sub

    Private Shared Sub CheckAllProjects(state As Object)
        ' A slow sync must not be started twice by the next tick.
        If Interlocked.Exchange(CheckRunning, 1) = 1 Then Return
        Try
            For Each sDir In Directory.GetDirectories(SchedulerRoot)
                Dim sProject As String = Path.GetFileName(sDir)
                If LCase(sProject).StartsWith("template_") Then Continue For
                If Not (File.Exists(SchedulerRoot & sProject & "\data\project.db") OrElse File.Exists(SchedulerRoot & sProject & "\data\sqlserver.txt")) Then Continue For
                Try
                    CheckProject(sProject)
                Catch
                    ' One project's failure does not stop the others.
                End Try
            Next
        Catch
        Finally
            CheckRunning = 0
        End Try
    End Sub

    Private Shared Sub CheckProject(sProjectName As String)
        Dim cn As Object = Nothing
        Dim sNextRun As String
        Dim dNextRun As Nullable(Of DateTime)
        opendb(cn, SchedulerRoot, sProjectName)
        Try
            If _Azure.GetAzureSetting(cn, "SyncType") = "" Then Return
            sNextRun = _Azure.GetAzureSetting(cn, "SyncNextRun")
            dNextRun = GetNextRunUtc(cn, DateTime.UtcNow)
        Finally
            cn.Close()
        End Try
        If Not dNextRun.HasValue Then Return

        Dim dDue As DateTime
        If Not DateTime.TryParseExact(sNextRun, UTC_FORMAT, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDue) Then
            ' A new schedule: the first run is the next scheduled time.
            SaveProperty(SchedulerRoot, sProjectName, "SyncNextRun", dNextRun.Value.ToString(UTC_FORMAT))
        ElseIf dDue <= DateTime.UtcNow Then
            RunSync(SchedulerRoot, sProjectName, "Scheduled Sync")
        End If
    End Sub

    ''' <summary>
    ''' Reads the records from the project's SyncType source and syncs the employees with them as
    ''' API_Sync does, then writes SyncLastRun, SyncLastResult and SyncNextRun and logs the result
    ''' under sActionLabel.
    ''' </summary>
    Public Shared Sub RunSync(rootPath As String, sProjectName As String, sActionLabel As String)
        Dim sResult As String
        Try
            sResult = SyncFromSource(rootPath, sProjectName)
        Catch ex As Exception
            sResult = "Error: " & ex.Message
        End Try

        SaveProperty(rootPath, sProjectName, "SyncLastRun", DateTime.UtcNow.ToString(UTC_FORMAT))
        SaveProperty(rootPath, sProjectName, "SyncLastResult", sResult)

        Dim cn As Object = Nothing
        opendb(cn, rootPath, sProjectName)
        Try
            Dim dNextRun As Nullable(Of DateTime) = GetNextRunUtc(cn, DateTime.UtcNow)
            If dNextRun.HasValue Then SaveProperty(rootPath, sProjectName, "SyncNextRun", dNextRun.Value.ToString(UTC_FORMAT))
            RecordAction(sProjectName, cn, sActionLabel, sResult, Nothing, Nothing)
        Finally
            cn.Close()
        End Try
    End Sub

    Private Shared Function SyncFromSource(rootPath As String, sProjectName As String) As String
        Dim cn As Object = Nothing
        Dim sJson As String
        opendb(cn, rootPath, sProjectName)
        Try
            Dim sSyncType As String = LCase(_Azure.GetAzureSetting(cn, "SyncType"))
            Select Case sSyncType
                Case "syncad"
                    sJson = _Import2.GetImportJson_FromAD(cn, sSyncType, Nothing, rootPath, sProjectName)
                Case "syncazuread"
                    ' Without a signed-in user the token comes from the app's client credentials.
                    Dim sClientID As String = "", sSecret As String = "", sTenant As String = "", sFilter As String = "", sGroup As String = "", sNested As String = "", sUsername As String = ""
                    GetAzureSettings(sClientID, sSecret, sTenant, sFilter, sGroup, sNested, sUsername, cn)
                    Dim sToken As String = ""
                    If sClientID <> "" AndAlso sSecret <> "" AndAlso sTenant <> "" Then sToken = AzureAcquireTokenClientCredentials(sClientID, sSecret, sTenant, GetAzureCloud(cn))
                    If sToken = "" Then Return "Error: No Entra ID token could be acquired. Check the Entra ID client ID, secret and tenant in the settings."
                    sJson = _Import2.GetImportJson_FromAzureAD(cn, sSyncType, Nothing, rootPath, sProjectName, TokenSession(sToken))
                Case Else
                    Return "Error: No sync source is configured for this project."
            End Select
        Finally
            cn.Close()
        End Try

        If sJson Is Nothing OrElse Not sJson.StartsWith("[") Then Return If(sJson, "Error: The sync source returned nothing.")

        Dim request As New HttpRequest("", "http://127.0.0.1/" & sProjectName & "/api/sync/run", "jsonrecords=" & HttpUtility.UrlEncode(sJson))
        Dim oSync As Object = _Import2.API_Sync(sProjectName, "_Employees", "id", "Employees", request, False, rootPath)
        If oSync Is Nothing Then Return "Error: " & GetLockMsg(rootPath, sProjectName)
        If TypeOf oSync Is Newtonsoft.Json.Linq.JArray Then Return "" & oSync(0)("error").ToString()

        ' Photos staged by the AD import are copied to the employees that changed.
        _Import2.GenerateImagesFromStagedAD(JsonConvert.SerializeObject(oSync(2)("adimgupdates")), rootPath, sProjectName, True)
        Return "" & oSync(0)("result")
    End Function

    ''' <summary>GetImportJson_FromAzureAD reads the token from a session.</summary>
    Private Shared Function TokenSession(sToken As String) As HttpSessionState
        Dim items As New SessionStateItemCollection()
        items("AzureToken") = sToken
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(TextWriter.Null))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("sync", items, New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.Custom, False))
        Return context.Session
    End Function

    ''' <summary>The next scheduled time after dFromUtc, or Nothing when no schedule is set.</summary>
    Private Shared Function GetNextRunUtc(cn As Object, dFromUtc As DateTime) As Nullable(Of DateTime)
        Dim sSchedule As String = LCase(_Azure.GetAzureSetting(cn, "SyncSchedule"))
        If sSchedule = "hourly" Then Return dFromUtc.Date.AddHours(dFromUtc.Hour + 1)

        Dim times As New List(Of String) From {_Azure.GetAzureSetting(cn, "SyncTime1")}
        If sSchedule = "twicedaily" Then times.Add(_Azure.GetAzureSetting(cn, "SyncTime2"))
        If sSchedule <> "daily" AndAlso sSchedule <> "twicedaily" AndAlso sSchedule <> "weekly" Then Return Nothing

        Dim sDay As String = Trim(_Azure.GetAzureSetting(cn, "SyncDay"))
        Dim tz As TimeZoneInfo = GetSyncTimeZone(cn)
        Dim dLocalToday As DateTime = TimeZoneInfo.ConvertTimeFromUtc(dFromUtc, tz).Date
        Dim dNext As Nullable(Of DateTime) = Nothing
        For iDay As Integer = 0 To 7
            Dim dDate As DateTime = dLocalToday.AddDays(iDay)
            If sSchedule = "weekly" AndAlso Not IsSyncDay(dDate.DayOfWeek, sDay) Then Continue For
            For Each sTime In times
                Dim tTime As TimeSpan
                If Not ReadSyncTime(sTime, tTime) Then Continue For
                Dim dRun As DateTime
                Try
                    dRun = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dDate.Add(tTime), DateTimeKind.Unspecified), tz)
                Catch
                    Continue For ' a local time skipped by a clock change
                End Try
                If dRun > dFromUtc AndAlso (Not dNext.HasValue OrElse dRun < dNext.Value) Then dNext = dRun
            Next
        Next
        Return dNext
    End Function

    Private Shared Function ReadSyncTime(sTime As String, ByRef tTime As TimeSpan) As Boolean
        Dim iHour As Integer
        Dim dTime As DateTime
        If Integer.TryParse(Trim(sTime & ""), iHour) AndAlso iHour >= 0 AndAlso iHour < 24 Then
            tTime = TimeSpan.FromHours(iHour)
            Return True
        End If
        If Trim(sTime & "") <> "" AndAlso DateTime.TryParse("2000-01-01 " & sTime, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dTime) Then
            tTime = dTime.TimeOfDay
            Return True
        End If
        Return False
    End Function

    Private Shared Function IsSyncDay(dayOfWeek As DayOfWeek, sDay As String) As Boolean
        Dim iDay As Integer
        If Integer.TryParse(sDay, iDay) Then Return iDay = CInt(dayOfWeek)
        Return sDay.Length >= 2 AndAlso dayOfWeek.ToString().StartsWith(sDay, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Replaces the _Properties row sKey (delete, then insert).</summary>
    Public Shared Sub SaveProperty(rootPath As String, sProjectName As String, sKey As String, sValue As String)
        Dim cn As Object = Nothing
        opendb(cn, rootPath, sProjectName)
        Try
            SaveProperty(cn, sKey, sValue)
        Finally
            cn.Close()
        End Try
    End Sub

    Public Shared Sub SaveProperty(cn As Object, sKey As String, sValue As String)
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "DELETE FROM [_Properties] WHERE [property] = @prop"
        cmd.Parameters.AddWithValue("@prop", sKey)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        cmd = cn.CreateCommand
        cmd.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES (@prop, @val)"
        cmd.Parameters.AddWithValue("@prop", sKey)
        cmd.Parameters.AddWithValue("@val", sValue)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>The project's "timezone" setting, else the server's zone.</summary>
    Public Shared Function GetSyncTimeZone(cn As Object) As TimeZoneInfo
        Try
            Dim sTimeZone As String = Trim(_Azure.GetAzureSetting(cn, "timezone"))
            If sTimeZone <> "" Then Return TimeZoneInfo.FindSystemTimeZoneById(sTimeZone)
        Catch
        End Try
        Return TimeZoneInfo.Local
    End Function

    ''' <summary>Takes the project's sync lock without waiting; False when a sync holds it.</summary>
    Public Shared Function TryEnterProjectSyncLock(sProjectName As String) As Boolean
        SyncLock ProjectsSyncing
            Return ProjectsSyncing.Add(sProjectName)
        End SyncLock
    End Function

    Public Shared Sub ExitProjectSyncLock(sProjectName As String)
        SyncLock ProjectsSyncing
            ProjectsSyncing.Remove(sProjectName)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Before API_Sync deletes the rows it renamed to "&lt;prefix&gt;_&lt;id&gt;", each one whose
    ''' id was not written again goes to the recycle bin under its own id (with its dependants and
    ''' images, as MoveToRecycleBin does for a deleted record).
    ''' </summary>
    Public Shared Sub RecycleSyncDeletes(cn As Object, sTable As String, sIDField As String, sSyncPrefix As String, sRoot As String, sProjectName As String)
        Dim sEntityType As String
        Select Case LCase(sTable)
            Case "_employees" : sEntityType = "employee"
            Case "_desks" : sEntityType = "desk"
            Case "_assets" : sEntityType = "asset"
            Case Else : Return
        End Select
        EnsureRecycleBinTable(cn)

        Dim ids As New List(Of String)
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "SELECT [" & sIDField & "] FROM [" & sTable & "] WHERE [" & sIDField & "] LIKE @pattern ESCAPE '\'"
        cmd.Parameters.AddWithValue("@pattern", sSyncPrefix & "\_%")
        Dim rd As Object = cmd.ExecuteReader
        Do While rd.Read
            Dim sFullID As String = "" & rd(0)
            If sFullID.StartsWith(sSyncPrefix & "_") Then ids.Add(sFullID.Substring(sSyncPrefix.Length + 1))
        Loop
        rd.Close()
        cmd.Dispose()

        For Each sID In ids
            If _RecycleBin.RecordExists(cn, sTable, sIDField, sID) Then Continue For
            ' The row gets its own id back while it is snapshotted, then the prefix again.
            RenameSyncRow(cn, sTable, sIDField, sSyncPrefix & "_" & sID, sID)
            Try
                _RecycleBin.MoveToRecycleBin(sRoot, sProjectName, sEntityType, sID, cn, Nothing, Nothing)
            Finally
                RenameSyncRow(cn, sTable, sIDField, sID, sSyncPrefix & "_" & sID)
            End Try
        Next
    End Sub

    Private Shared Sub RenameSyncRow(cn As Object, sTable As String, sIDField As String, sFromID As String, sToID As String)
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = "UPDATE [" & sTable & "] SET [" & sIDField & "] = @toid WHERE [" & sIDField & "] = @fromid"
        cmd.Parameters.AddWithValue("@toid", sToID)
        cmd.Parameters.AddWithValue("@fromid", sFromID)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

End Class
