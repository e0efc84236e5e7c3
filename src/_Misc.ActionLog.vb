' Holds helpers that copy every SQL Server table into a SQL CE database, render a PDF's first page
' as a PNG, measure floor-plan images with performance warnings, build date-prefixed random IDs
' and write user actions to the _ActivityLog table. RecordAction ties several of these together.
' It reads per-project settings from the session, uses IsAlwaysLoggedAction and GetUniqueID to
' decide on and key the log row, and can email the event through SendEmailViaProvider. With no
' session it hands off to RecordActionHeadless.
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.Http
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports PdfiumViewer

Partial Module _Misc


    'Copy all tables from a SQL Server to a SQL CE DB
    Public Function CopyTablestoCompactDB(ByVal cn_from As SqlClient.SqlConnection, ByVal cn_to As SqlServerCe.SqlCeConnection) As String

        ' x walks the table list and xx walks the columns of the current table.
        Dim x As Integer, xx As Integer
        Dim myTables As New ArrayList()

        ' In the SQL Server "Tables" schema collection, item 2 is TABLE_NAME, so only the bare
        ' name is kept and the schema name is dropped.
        For Each row As System.Data.DataRow In cn_from.GetSchema("Tables").Rows
            myTables.Add(row.ItemArray(2))
        Next

        For x = 0 To myTables.Count - 1

            'createTable
            Dim myCol As String
            ' Any "]" in a name is doubled so the name stays valid inside square-bracket quoting;
            ' the same escaping is used for every identifier below.
            Dim dataCreateTable As String = "CREATE Table [" & Replace(myTables(x), "]", "]]") & "] ("
            Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand("Select * from [" & Replace(myTables(x), "]", "]]") & "]", cn_from)
            Dim cr As SqlClient.SqlDataReader = myCommand.ExecuteReader()

            For xx = 0 To cr.FieldCount - 1

                myCol = cr.GetDataTypeName(xx)

                If Strings.LCase(myCol) = "varchar" Or Strings.LCase(myCol) = "nvarchar" Then
                    ' Row xx of the schema table describes column ordinal xx, and item 2 there is
                    ' ColumnSize, so an nvarchar column of size 50 becomes "nvarchar(50)". Other
                    ' types keep their bare type name.
                    myCol = myCol & "(" & cr.GetSchemaTable().Rows(xx).ItemArray(2) & ")"
                End If

                ' The table and column names are compared in lower case, so these UNIQUE
                ' constraints apply whatever casing the source uses.
                If Strings.LCase(myTables(x)) = "_employees" And Strings.LCase(cr.GetName(xx)) = "id" Then
                    'ensure there is only one ID for employees
                    myCol &= " UNIQUE"
                End If

                If Strings.LCase(myTables(x)) = "_assets" And Strings.LCase(cr.GetName(xx)) = "asset_id" Then
                    'ensure there is only one asset ID
                    myCol &= " UNIQUE"
                End If

                If Strings.LCase(myTables(x)) = "_desks" And Strings.LCase(cr.GetName(xx)) = "desk_id" Then
                    'should be only one deskID
                    myCol &= " UNIQUE"
                End If

                dataCreateTable &= "[" & Replace(cr.GetName(xx), "]", "]]") & "] " & myCol & ", "

            Next
            ' Removes the separator left after the last column. A table with no columns yields
            ' "CREATE Table [name] ()".
            If Strings.Right(dataCreateTable, 2) = ", " Then
                dataCreateTable = Strings.Left(dataCreateTable, Len(dataCreateTable) - 2)
            End If
            dataCreateTable &= ")"

            Dim cb As SqlServerCe.SqlCeCommand = cn_to.CreateCommand
            cb.CommandText = dataCreateTable
            cb.ExecuteNonQuery()
            cb.Dispose()
            ' The reader is closed before the data adapter runs, because a SqlConnection without
            ' multiple active result sets cannot open a second reader while one is open.
            cr.Close()
            myCommand.Dispose()

            Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("SELECT * from [" & Replace(myTables(x), "]", "]]") & "]", cn_from)
            Dim myDataTable As DataTable = New DataTable()
            da.Fill(myDataTable)
            ' Each source column is mapped to the destination column of the same name, so the bulk
            ' copy matches columns by name rather than by position.
            Dim bc As New ErikEJ.SqlCe.SqlCeBulkCopy(cn_to)
            bc.DestinationTableName = myTables(x)
            For Each cn As Object In myDataTable.Columns
                bc.ColumnMappings.Add(cn.ToString, cn.ToString)
            Next
            bc.WriteToServer(myDataTable)

        Next

    End Function

    Public Function ConvertPdfToPng(sPdfPath As String, sPngPath As String) As Boolean
        Try
            ' The renderer and libgdiplus open the files themselves, without MONO_IOMAP.
            sPdfPath = sPdfPath.Replace("\"c, IO.Path.DirectorySeparatorChar) : sPngPath = sPngPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            ' Only page 0, the first page, is rendered, and imageSize is passed for both axes.
            Using document = PdfiumViewer.PdfDocument.Load(sPdfPath)
                Dim imageSize As Integer = 200
                Using img As System.Drawing.Image = document.Render(0, imageSize, imageSize, True)
                    img.Save(sPngPath, System.Drawing.Imaging.ImageFormat.Png)
                End Using

            End Using

            Return True

        Catch ex As Exception
            ' Any failure, such as a missing file or an unreadable PDF, is reported as False
            ' instead of being thrown.
            Return False

        End Try
    End Function

    Public Sub GetFloorDimensions(ByVal sFloorFile As String, ByVal sFloorPath As String, ByRef w As Integer, ByRef h As Integer, ByRef sWarning As String)

        Dim img As System.Drawing.Image
        Dim lFileSize As Long = 0

        ' SVG files are kept out of System.Drawing. A non-empty SVG name falls through to the URL
        ' branch, so a local SVG path that is not a URL ends in the 800x600 fallback.
        If IO.File.Exists(sFloorPath) = True And Strings.LCase(Strings.Right(sFloorFile, 4)) <> ".svg" Then
            Try
                img = System.Drawing.Image.FromFile(sFloorPath.Replace("\"c, IO.Path.DirectorySeparatorChar)) ' libgdiplus opens the path itself
                w = img.Width
                h = img.Height
            Catch ex As Exception
                ' 800x600 is the fallback size in all three branches when the real size cannot be
                ' read.
                w = 800
                h = 600
            End Try
            ' The file size is read only for local files. For URLs and empty names lFileSize stays
            ' 0, so the 2MB check below never fires for them.
            Dim FInfo As New System.IO.FileInfo(sFloorPath)
            lFileSize = FInfo.Length
        ElseIf sFloorFile = "" Then 'handling for missing image or the maps with no floor plan
            w = 800
            h = 600
        Else
            'it doesn't exist locally - so must be a URL reference
            Try
                Dim HTTPRq As System.Net.HttpWebRequest
                HTTPRq = System.Net.HttpWebRequest.Create(sFloorFile)
                HTTPRq.Method = "GET"
                HTTPRq.Accept = "image/*"
                Using oResponse As System.Net.WebResponse = HTTPRq.GetResponse, oBM As New System.Drawing.Bitmap(oResponse.GetResponseStream)
                    w = oBM.Width
                    h = oBM.Height
                End Using
            Catch ex As Exception
                w = 800
                h = 600
                sFloorFile = ""
            End Try
        End If

        ' The checks run in order, and each one overwrites sWarning, so the last one that applies
        ' wins. For example, w=9000 and h=9000 leave only the height message. If nothing applies,
        ' the caller's value is left as it was.
        If w > 8000 Then
            sWarning = "The floorplan width is larger than 8000px and may affect performance."
        End If
        If h > 8000 Then
            sWarning = "The floorplan height is larger than 8000px and may affect performance."
        End If
        If lFileSize > 2000000 Then
            sWarning = "The floorplan file size is larger than 2MB and may affect performance. Consider using a tool such as <a href='https://squoosh.app/'>https://squoosh.app/</a> to decrease the size."
        End If

    End Sub

    Public Function GetUniqueID() As String

        ' Static locals are created once and shared by every call and thread. The lock is there
        ' because Random is not thread-safe.
        Static oRandom As New Random()
        Static oLock As New Object()

        Dim myRandom As Integer

        SyncLock oLock
            myRandom = oRandom.Next(1, 100000000)
        End SyncLock

        ' The result is the eight-digit current date followed by an unpadded number from 1 to
        ' 99,999,999, so its length varies between calls.
        Return Format(Now(), "yyyyMMdd") & myRandom

    End Function

    Public Function IsAlwaysLoggedAction(ByVal sAction As String) As Boolean
        If sAction Is Nothing Then Return False

        Dim alwaysLogged() As String = {
            "import csv",
            "import ad",
            "import entra id",
            "sync csv",
            "sync ad",
            "sync entra id",
            "scheduled sync",
            "sync (run now)",
            "sync (api run now)",
            "manual sync",
            "supervisor sync"
        }

        ' Surrounding spaces and case are ignored, so " Sync AD " matches "sync ad". A null action
        ' returns False above.
        Dim actionKey As String = Strings.LCase(Strings.Trim(sAction))

        For Each entry In alwaysLogged
            If actionKey = entry Then Return True
        Next

        Return False
    End Function


    Public Sub RecordAction(ByVal sProjectName As String, ByVal cn As Object, ByVal sAction As String, ByVal sDesc As String, ByVal request As HttpRequest, ByVal session As System.Web.SessionState.HttpSessionState)

        'Only records if set by admin

        If session Is Nothing Then
            ' Without a session there is no user, IP or settings context, so the headless variant
            ' does the work.
            RecordActionHeadless(sProjectName, cn, sAction, sDesc)
            Return
        End If

        ' Unless the session edition is Enterprise, nothing is logged or emailed.
        If Strings.UCase(session("appedition")) <> "ENTERPRISE EDITION" Then Exit Sub

        Dim sSQL As String
        Dim cmd As Object
        Dim sIPAddr As String
        Dim sUserName As String

        Dim bWriteToActivityLog As Boolean = False

        Dim sSendError As String, sRoot As String
        Dim sMsgBody As String = ""
        Dim sMsgSubject As String = ""
        Dim sAllActivityEvents As String = ""
        Dim arrActivityEvents As String()
        Dim sEmailAddr As String = ""

        sRoot = GetRoot_FromEngine(request)

        If IsNothing(session(sProjectName & "_Settings")) = False Then
            'check if this action is in the list of actions for outgoing email
            sAllActivityEvents = session(sProjectName & "_Settings").activitylogevents
            If Strings.Trim(sAllActivityEvents) <> "" Then
                ' activitylogevents holds entries such as "Login:someone" separated by "|". The
                ' text before the first colon is the action name, and the text after it is the
                ' email target.
                arrActivityEvents = sAllActivityEvents.Split("|")
                For z As Integer = 0 To arrActivityEvents.Length - 1
                    If arrActivityEvents(z) <> "" Then
                        ' IndexOf is 0-based while Mid is 1-based. For "Login:someone" the colon
                        ' is at index 5, so Mid(s,1,5) gives "Login" and Mid(s,7) gives "someone".
                        ' The comparison ignores case, and the first matching entry wins.
                        If Strings.LCase(Strings.Mid(arrActivityEvents(z), 1, arrActivityEvents(z).IndexOf(":"))) = Strings.LCase(sAction) Then
                            sEmailAddr = Strings.Mid(arrActivityEvents(z), arrActivityEvents(z).IndexOf(":") + 2)
                            bWriteToActivityLog = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Import and sync actions are logged even when they are not configured in the settings. In
        ' that case sEmailAddr stays empty, so no email is sent.
        If IsAlwaysLoggedAction(sAction) Then bWriteToActivityLog = True


        'write the record to the DB (if setting is on)
        If bWriteToActivityLog = True Then
            'get the ip address of who is logged in
            sIPAddr = request.UserHostAddress
            ' The IPv6 loopback address is stored as "Local".
            If sIPAddr = "::1" Then sIPAddr = "Local"

            sUserName = session(sProjectName & "_username")

            Dim sUniqueID As String = GetUniqueID()
            sSQL = "INSERT INTO [_ActivityLog] ([id],[time],[user],[IP Address],[action],[description]) VALUES (@id, @time, @username, @ipaddress, @action, @desc)"

            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@id", sUniqueID)
            ' The timestamp is the current UTC time converted to the project's time zone and
            ' stored as a "yyyy-MM-dd HH:mm:ss" string.
            cmd.Parameters.AddWithValue("@time", System.TimeZoneInfo.ConvertTimeFromUtc(System.DateTime.UtcNow, GetProjectTimeZone(sProjectName, session)).ToString("yyyy-MM-dd HH:mm:ss"))
            cmd.Parameters.AddWithValue("@username", sUserName)
            cmd.Parameters.AddWithValue("@ipaddress", sIPAddr)
            cmd.Parameters.AddWithValue("@action", sAction)
            cmd.Parameters.AddWithValue("@desc", sDesc)
            cmd.ExecuteNonQuery()
            cmd.Dispose()


            ' An email needs both a matched recipient and a configured sender address.
            If sEmailAddr <> "" AndAlso session(sProjectName & "_Settings").smtpfromemail <> "" Then

                If File.Exists(sRoot & "_engine/System_ActivityEmailTemplate.htm") Then
                    Dim sr As StreamReader
                    sr = New StreamReader(sRoot & "_engine/System_ActivityEmailTemplate.htm")
                    sMsgBody = sr.ReadToEnd
                    sr.Close()
                    ' Placeholders are replaced with a case-insensitive comparison, so "[User]"
                    ' and "[user]" both match. [time] uses the server's local Now, not the project
                    ' time zone.
                    sMsgBody = Replace(sMsgBody, "[time]", Now, 1, -1, CompareMethod.Text)
                    sMsgBody = Replace(sMsgBody, "[user]", sUserName, 1, -1, CompareMethod.Text)
                    sMsgBody = Replace(sMsgBody, "[ip address]", sIPAddr, 1, -1, CompareMethod.Text)
                    sMsgBody = Replace(sMsgBody, "[action]", sAction, 1, -1, CompareMethod.Text)
                    sMsgBody = Replace(sMsgBody, "[description]", sDesc, 1, -1, CompareMethod.Text)
                    sMsgSubject = "Obbelia " & sAction
                End If
                ' If the template file is absent, the subject and body are still empty strings at
                ' this point.
                sSendError = SendEmailViaProvider(sEmailAddr, session(sProjectName & "_Settings").smtpfromemail, sMsgSubject, sMsgBody, session(sProjectName & "_Settings"))

                ' A non-empty result from the send is logged as its own "Email" row whose
                ' description is the error text. That row has no [id] value.
                If sSendError <> "" Then
                    sAction = "Email"
                    sDesc = sSendError
                    sSQL = "INSERT INTO [_ActivityLog] ([time],[user],[IP Address],[action],[description]) VALUES (@time, @username, @ipaddress, @action, @desc)"

                    cmd = cn.CreateCommand
                    cmd.CommandText = sSQL
                    cmd.Parameters.AddWithValue("@time", System.TimeZoneInfo.ConvertTimeFromUtc(System.DateTime.UtcNow, GetProjectTimeZone(sProjectName, session)).ToString("yyyy-MM-dd HH:mm:ss"))
                    cmd.Parameters.AddWithValue("@username", sUserName)
                    cmd.Parameters.AddWithValue("@ipaddress", sIPAddr)
                    cmd.Parameters.AddWithValue("@action", sAction)
                    cmd.Parameters.AddWithValue("@desc", sDesc)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If

            End If

        End If


    End Sub

End Module
