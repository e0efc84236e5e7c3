' Reads a project's sync settings from its database and turns them into a JavaScript snippet, held
' in SyncSettingsScript, that restores the import page's sync controls. Page_Load opens the
' project connection, reads each setting through GetPropertyValue, and for the two directory sync
' types compares the saved Username mapping with the one the last manual sync used. It closes the
' connection before building the script. Each value placed in a quoted script string goes through
' EscapeJS, and stored run times are treated as UTC and shown in the project's sync time zone.
Imports System.Web.UI

Public Class ImportOptions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Stays empty when Page_Load throws before its final assignment, so no control values are set
    ''' in that case.
    ''' </summary>
    Protected SyncSettingsScript As String = ""

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim projectname As String = Request.Form("projectname")
        ' A missing form field also lands here, because a Nothing string equals "" in VB; the
        ' response is ended with an empty body.
        If projectname = "" Then
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub
        End If
        Dim sDataRoot As String = GetRoot_FromEngine(Request)
        Dim cn As Object = Nothing
        Try
            opendb(cn, sDataRoot, projectname)

            ' Type and schedule are lower-cased so the later checks against "syncad",
            ' "syncazuread" and "off" ignore case; the other settings keep their stored case.
            Dim sSyncType As String = LCase(GetPropertyValue(cn, "SyncType"))
            Dim sSyncSchedule As String = LCase(GetPropertyValue(cn, "SyncSchedule"))
            Dim sSyncLastRun As String = GetPropertyValue(cn, "SyncLastRun") & ""
            Dim sSyncLastResult As String = GetPropertyValue(cn, "SyncLastResult") & ""
            Dim sSyncTime1 As String = GetPropertyValue(cn, "SyncTime1") & ""
            Dim sSyncTime2 As String = GetPropertyValue(cn, "SyncTime2") & ""
            Dim sSyncDay As String = GetPropertyValue(cn, "SyncDay") & ""
            Dim sSyncNextRun As String = GetPropertyValue(cn, "SyncNextRun") & ""
            Dim tzSync As TimeZoneInfo = SyncScheduler.GetSyncTimeZone(cn)

            ' Check for a field-mapping mismatch that has been silently breaking
            ' scheduled syncs — e.g. the scheduled mapping's Username points at a
            ' column that does not match anyone (names, UPNs, emails), so nobody
            ' ever matches on subsequent runs and every employee gets re-created.
            Dim sSyncConfigWarning As String = ""
            If sSyncType = "syncad" OrElse sSyncType = "syncazuread" Then
                Try
                    Dim sLastUsernameAttr As String = GetPropertyValue(cn, "LastManualUsernameAttr_" & sSyncType) & ""
                    If sLastUsernameAttr <> "" Then
                        Dim tClass As New List(Of String)
                        Dim tCol As New List(Of String)
                        ' An empty return is taken as success; the two lists are read as parallel,
                        ' so the same index pairs a field name in tClass with its mapped column in
                        ' tCol.
                        If GetImportMapArray(cn, sSyncType, tClass, tCol, "") = "" Then
                            Dim iUserIdx As Integer = tClass.IndexOf("username")
                            If iUserIdx > -1 AndAlso iUserIdx < tCol.Count Then
                                Dim sMapped As String = tCol(iUserIdx) & ""
                                ' The comparison ignores case, so "Mail" against "mail" gives no
                                ' warning, and an empty mapping never warns.
                                If sMapped <> "" AndAlso LCase(sMapped) <> LCase(sLastUsernameAttr) Then
                                    ' The text is later injected with .html(), so both column
                                    ' names are HTML-encoded here.
                                    sSyncConfigWarning = "&#9888; The saved field mapping used by the scheduled sync maps Username to '" & Server.HtmlEncode(sMapped) & "', but the last manual sync used '" & Server.HtmlEncode(sLastUsernameAttr) & "'. Mismatched Username mappings stop records matching and can re-create every employee as a new record. Review the sync field mapping before the next scheduled run."
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

            ' Closed before the script is built; a later exception reaches the outer Catch, which
            ' closes again inside its own Try.
            cn.Close()

            ' Build JS to populate controls after page loads
            Dim sb As New System.Text.StringBuilder
            If sSyncType <> "" Then
                sb.AppendLine("$('#selSyncType').val('" & EscapeJS(sSyncType) & "');")
            End If
            If sSyncSchedule <> "" Then
                sb.AppendLine("$('#selSyncSchedule').val('" & EscapeJS(sSyncSchedule) & "');")
            End If
            If sSyncTime1 <> "" Then
                sb.AppendLine("$('#selSyncTime1').val('" & EscapeJS(sSyncTime1) & "');")
            End If
            If sSyncTime2 <> "" Then
                sb.AppendLine("$('#selSyncTime2').val('" & EscapeJS(sSyncTime2) & "');")
            End If
            If sSyncDay <> "" Then
                sb.AppendLine("$('#selSyncDay').val('" & EscapeJS(sSyncDay) & "');")
            End If

            ' Set timezone display
            sb.AppendLine("$('#spnSyncTimeZone').text('" & EscapeJS(tzSync.DisplayName) & "');")
            ' Called after the selects are filled, so it acts on the restored values.
            sb.AppendLine("OnSyncScheduleChange();")

            ' Show save button if schedule is active
            Dim bHasSchedule As Boolean = sSyncType <> "" AndAlso sSyncSchedule <> "" AndAlso sSyncSchedule <> "off"
            ' For example, type "syncad" with schedule "daily" enables the button, while "off" or
            ' an empty schedule leaves it alone.
            If bHasSchedule Then
                sb.AppendLine("SetSyncButtonState(true);")
            End If

            ' Show next run and last sync results with project-local timestamps
            If bHasSchedule AndAlso sSyncNextRun <> "" Then
                Try
                    Dim dtNext As DateTime
                    dtNext = DateTime.Parse(sSyncNextRun)
                    ' The parsed value is marked as UTC before conversion, so with a zone at UTC-5
                    ' a stored 14:00 shows as 9:00 AM; an unparseable value skips the next-run
                    ' line.
                    Dim dtNextLocal As DateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(dtNext, DateTimeKind.Utc), tzSync)
                    sb.AppendLine("$('#divSyncNextRun').text('" & EscapeJS("Next sync: " & dtNextLocal.ToString("ddd, MMM d, yyyy h:mm tt")) & "');")
                Catch
                End Try
            End If
            If sSyncLastRun <> "" Then
                Dim sLastDisplay As String = ""
                Try
                    Dim dtLast As DateTime = DateTime.Parse(sSyncLastRun)
                    ' The last-run time uses the same sync zone as the next run and the
                    ' displayed zone label.
                    dtLast = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(dtLast, DateTimeKind.Utc), tzSync)
                    sLastDisplay = "Last sync: " & dtLast.ToString("MMM d, yyyy h:mm tt")
                Catch
                    ' On a parse failure the raw stored text is shown without zone conversion.
                    sLastDisplay = "Last sync: " & sSyncLastRun
                End Try
                If sSyncLastResult <> "" Then
                    sLastDisplay &= " — " & Server.HtmlEncode(sSyncLastResult)
                End If
                sb.AppendLine("$('#divSyncLastResult').html('" & EscapeJS(sLastDisplay) & "');")
            End If
            If sSyncConfigWarning <> "" Then
                sb.AppendLine("$('#divSyncMappingWarning').html('" & EscapeJS(sSyncConfigWarning) & "').show();")
            End If

            ' Assigned last, so an exception in any earlier step leaves the field empty.
            SyncSettingsScript = sb.ToString

        Catch ex As Exception
            ' Errors are swallowed, and the page renders without a settings script.
            If cn IsNot Nothing Then
                Try
                    cn.Close()
                Catch
                End Try
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs a parameterised scalar lookup on the _Properties table. A missing row or a NULL value
    ''' yields "", and any other value is converted to a string. Each call creates and disposes its
    ''' own command.
    ''' </summary>
    Private Function GetPropertyValue(cn As Object, sProperty As String) As String
        Dim cmdX As Object = cn.CreateCommand
        cmdX.CommandText = "SELECT [value] FROM [_Properties] WHERE [property] = @prop"
        cmdX.Parameters.AddWithValue("@prop", sProperty)
        Dim result As Object = cmdX.ExecuteScalar
        cmdX.Dispose()
        If result Is Nothing OrElse TypeOf result Is DBNull Then Return ""
        Return "" & result
    End Function

    Private Function EscapeJS(s As String) As String
        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again; CR and LF are dropped because they would break a single-quoted
        ' literal, so it's becomes it\'s.
        Return s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "").Replace(vbLf, "")
    End Function

End Class
