Imports System.Text

Public Class Report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes the project and report id from the posted form and turns "%20" in the id back into
    ''' spaces. The report is rendered into the div only when the session check passes.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sRootPath As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sReportID As String = Request.Form("reportid")
        sReportID = Replace(sReportID, "%20", " ")

        If _Misc.SessionOK(sRootPath, sProjectName, Page) = True Then
            divReportRecords.InnerHtml = DisplayReport(sRootPath, sProjectName, sReportID)
        End If

    End Sub

    ''' <summary>
    ''' Loads a report definition from either a ".rpt" file under _engine or a _Reports row, runs
    ''' its SQL and returns an HTML table. As side effects it fills the header, extra-button, style
    ''' and script elements. On refused access it returns a message, and on a failed query it
    ''' returns an error span.
    ''' </summary>
    Public Function DisplayReport(ByVal sRootPath As String, ByVal sProjectName As String, ByVal sReportID As String) As String
        Dim sHTML As String
        Dim oDB As Object
        Dim sSQL As String
        Dim oCMD, oDR As Object
        Dim oSB As New StringBuilder
        Dim iCount As Integer
        Dim sCol As String
        Dim sVal As String
        Dim sReportSQL As String = ""
        Dim sReportStyles As String = ""
        Dim sReportName As String = ""
        Dim sContentsJSON As String = ""


        Call _Misc.opendb(oDB, sRootPath, sProjectName)

        ' An id ending in ".rpt", in any case, selects a file report; any other id is looked up as
        ' a _Reports row id.
        If LCase(Right(sReportID, 4)) = ".rpt" Then

            sContentsJSON = _Contents.GetContentsJSON(oDB)
            ' Access is judged from the contents JSON after entries hidden for the user's security
            ' group are removed. Paths containing "admin reports" or "user reports" need the
            ' matching tool key, and no other path is checked.
            sContentsJSON = _Contents.GetContentsJSON_NoHidden(sContentsJSON, Session(sProjectName & "_securitygroupid"), oDB)
            If InStr(sReportID, "admin reports", CompareMethod.Text) > 0 Then
                If sContentsJSON.IndexOf("key"":""tool_adminreports""") = -1 Then
                    sHTML = "You don't have permission to view this report."
                    GoTo Finished
                End If
            ElseIf InStr(sReportID, "user reports", CompareMethod.Text) > 0 Then
                If sContentsJSON.IndexOf("key"":""tool_userreports""") = -1 Then
                    sHTML = "You don't have permission to view this report."
                    GoTo Finished
                End If
            End If

            ' "~" in the posted id stands for a folder separator, so "user reports~Desks.rpt"
            ' becomes "user reports\Desks.rpt" under _engine\.
            sReportID = sReportID.Replace("~", "\")
            ' The resolved path must stay under _engine\ and exist; otherwise the SQL stays empty
            ' and no table is built.
            If IsInsideFolder(sRootPath & "_engine\", sRootPath & "_engine\" & sReportID) AndAlso System.IO.File.Exists(sRootPath & "_engine\" & sReportID) = True Then
                'Reporting
                Dim rptfile As System.IO.StreamReader
                rptfile = New System.IO.StreamReader(sRootPath & "_engine\" & sReportID)
                ' The file's first line is the SQL and the remainder is style markup. The name is
                ' the file name without folders or ".rpt", e.g. "Desks".
                sReportSQL = rptfile.ReadLine
                sReportStyles = rptfile.ReadToEnd
                sReportName = Left(sReportID, Len(sReportID) - 4)
                If sReportName.IndexOf("\") > -1 Then sReportName = sReportName.Substring(sReportName.LastIndexOf("\") + 1)
                rptfile.Close()
            End If

        Else

            sSQL = "Select * from [_Reports] where [id] = @reportid"
            oCMD = oDB.CreateCommand()
            oCMD.CommandText = sSQL
            oCMD.Parameters.AddWithValue("@reportid", sReportID)
            oDR = oCMD.ExecuteReader
            ' With no matching row, the SQL stays empty and no table is built.
            If oDR.Read = True Then
                sReportSQL = "" & oDR.Item("SQL")
                sReportStyles = "" & oDR.Item("styles")
                sReportName = "" & oDR.Item("name")
            End If

        End If

        If sReportSQL <> "" Then

            ' {username} becomes the session user name with single quotes doubled so it fits
            ' inside a quoted SQL literal. {empid} becomes that user's employee id. Both
            ' placeholders match case-insensitively.
            sReportSQL = Replace(sReportSQL, "{username}", Replace(Session(sProjectName & "_username"), "'", "''"), , , CompareMethod.Text)
            sReportSQL = Replace(sReportSQL, "{empid}", _Employee.GetEmpIDFromUsername(Session(sProjectName & "_username"), oDB), , , CompareMethod.Text)
            sReportSQL = _Misc.NormalizeSQLForSQLite(sReportSQL, oDB)
            sReportSQL = _Misc.NormalizeSQLForSQLServer(sReportSQL, oDB)

            'Execute the SQL
            Try
                oCMD = oDB.CreateCommand()
                oCMD.CommandText = sReportSQL
                oDR = oCMD.ExecuteReader
            Catch ex As Exception
                ' A failing query returns its message in red instead of a table.
                sHTML = "<br/><span style='color:#e74c3c'>Error: " & ex.Message & "</span>"
                GoTo Finished
            End Try

            spanReportHeader.InnerHtml = sReportName

            ' The name comparison ignores case. The Activity Log report gets Settings and Clear
            ' Log buttons, plus a notice when the session edition is not Enterprise.
            If LCase(sReportName) = "activity log" Then
                spanExtraReportButtons.InnerHtml = "<button type=""button"" class=""btn btn-primary"" style=""margin-left:30px;"" onclick=""ShowActivityLogSettings()"">Settings</button>" & _
                    "<button type=""button"" class=""btn btn-primary"" style=""margin-left:5px;"" onclick=""ClearActivityLog(this)"">Clear Log</button>"
                If UCase(Page.Session("appedition")) <> "ENTERPRISE EDITION" Then
                    spanExtraReportButtons.InnerHtml = spanExtraReportButtons.InnerHtml & "&nbsp;&nbsp;<span style='color:#e74c3c'>The Activity Log is not enabled. This feature is only included in the Enterprise edition.</span>"
                End If
            End If

            'Apply report styles
            reportStyles.InnerHtml = sReportStyles

            ' A fresh id per table lets the client script address this table.
            Dim sTblID As String = _Misc.GetUniqueID()

            'Build the Table header
            oSB.Append("<table id=""tblReport_" & sTblID & """ Class=""row-border compact"" cellspacing=""0"" style=""width:100%;"">")
            oSB.Append("<thead>")
            oSB.Append("<tr>")
            ' Header text drops the {floordesk} and {empfullname} markers. Any column named "id"
            ' is skipped, but the class keeps the original index, so with id first the first
            ' header is col2.
            For iCount = 0 To oDR.FieldCount - 1 Step 1
                sCol = oDR.GetName(iCount)
                sCol = Replace(sCol, "{floordesk}", "")
                sCol = Replace(sCol, "{empfullname}", "")
                If LCase(oDR.GetName(iCount)) <> "id" Then oSB.Append("<th class=""col" & iCount + 1 & """>" & Server.HtmlEncode(sCol) & "</th>")
            Next
            oSB.Append("</tr>")
            oSB.Append("</thead>")

            'Output the records:
            oSB.Append("<tbody>")
            Do While oDR.Read = True
                oSB.Append("<tr>")
                For iCount = 0 To oDR.FieldCount - 1 Step 1
                    sCol = LCase(oDR.GetName(iCount))
                    If sCol <> "id" Then
                        ' Concatenating with "" turns a null value into an empty string. Marker
                        ' columns hold ids that are replaced by floor/desk text or an employee
                        ' name before HTML-encoding.
                        sVal = "" & oDR.Item(sCol)
                        If InStr(sCol, "{floordesk}", CompareMethod.Text) > 0 Then
                            sVal = _Asset.GetFloorAndDeskFromID(oDB, sVal)
                        End If
                        If InStr(sCol, "{empfullname}", CompareMethod.Text) > 0 Then
                            sVal = _Employee.GetEmpNameFromID(sVal, oDB)
                        End If
                        oSB.Append("<td>" & Server.HtmlEncode(sVal) & "</td>")
                    End If
                Next
                oSB.Append("</tr>")
            Loop
            oDR.Close()
            oCMD.Dispose()

            ' The view is logged before the connection is closed because RecordAction uses oDB.
            Call _Misc.RecordAction(sProjectName, oDB, "View Report", "Viewed Report: '" & sReportName & "'", Request, Session)

            'Close the Database
            oDB.Close()

            oSB.Append("</tbody>")
            oSB.Append("</table>")
            sHTML = oSB.ToString

            ' Any "order by" in the report SQL, in any case, passes false to EnableReport; without
            ' one it passes true.
            If LCase(sReportSQL).IndexOf("order by") > -1 Then
                EnableReportScript.InnerHtml = "<script>EnableReport(false, '" & sTblID & "')</script>"
            Else
                EnableReportScript.InnerHtml = "<script>EnableReport(true, '" & sTblID & "')</script>"
            End If
        End If

Finished:
        If oDB IsNot Nothing Then oDB.Close()
        Return sHTML

    End Function

    ''' <summary>
    ''' Both paths are expanded to full form and compared by prefix, ignoring case. The base gets a
    ''' trailing separator so a sibling such as "_engine2" does not match "_engine". A path that
    ''' cannot be resolved returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Try
            Dim sFullBase As String = System.IO.Path.GetFullPath(sBase)
            If Not sFullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then sFullBase &= System.IO.Path.DirectorySeparatorChar
            Dim sFullPath As String = System.IO.Path.GetFullPath(sPath)
            Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
