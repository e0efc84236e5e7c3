Imports System.IO
Imports System.Web

Partial Public Class Tools_Settings
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Every request is routed by the posted "action" field, lower-cased so the match ignores case.
    ''' Nothing runs when _Misc.SessionOK returns False. A missing or unknown action falls through
    ''' to LoadSettings, so a plain page load renders the settings form, while the other actions
    ''' answer an AJAX post and end the response themselves.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If Not _Misc.SessionOK(sRoot, sProjectname, Page) Then Return
        Dim sAction As String = LCase(Request.Form("action"))

        Select Case sAction
            Case "savesettings"
                SaveSettings()
            Case "showlogsettings"
                ShowLogSettings(Request.Form("projectname"))
            Case "savelogevents"
                SaveLogEvents()
            Case "sendtestemail"
                SendTestEmail()
            Case "clearactivitylog"
                ClearActivityLog()
            Case "createapikey"
                CreateAPIKey()
            Case "deleteapikey"
                DeleteAPIKey()
            Case "savessosettings"
                SaveSSOSettings()
            Case "resetsidemenu"
                ResetSideMenu()
            ' Writes the scheduled sync keys that SyncScheduler reads once a minute. They take
            ' effect on the next timer tick, with no restart needed.
            Case "savesyncschedule"
                SaveSyncSchedule()
            Case "saveazuresettingstest"
                SaveAzureSettingsTest()
            Case Else
                LoadSettings()
        End Select
    End Sub

    ''' <summary>
    ''' Reads every _Properties row in a single pass and either fills a server control at once or
    ''' keeps the value in a local. It then builds the timezone, date format, retention, desk icon,
    ''' email and notification markup from those locals, because several of these blocks depend on
    ''' more than one property. The category checkboxes reuse the same open connection, so
    ''' ShowCatCheckboxes must run before the connection is closed.
    ''' </summary>
    Public Sub LoadSettings()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        ' Edit_Side_Menu is the permission that guards every action on this page. Response.End
        ' ends the request (in ASP.NET it throws to stop the page), so the Return is only a
        ' fallback.
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        ' The whole property table is read in one query. Each row is matched by name below, and
        ' rows whose names are not listed are ignored.
        Dim cn As Object = Nothing
        _Misc.opendb(cn, sRoot, sProjectname)
        Dim cmd, dr
        Dim sSQL As String = ""
        sSQL &= "SELECT * from [_Properties]"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        dr = cmd.ExecuteReader

        Dim sProp, sPropvalue As String
        Dim sEnableicalFor As String = ""
        Dim sTimezone As String = ""
        Dim sDateFormat As String = ""
        Dim sDeskIcon As String = ""
        Dim sBookingRetention As String = ""
        Dim sDatabaseType As String
        Dim sServer As String = ""
        Dim sDatabase As String = ""
        Dim sUsername As String = ""
        Dim sPassword As String = ""
        Dim sSQLIntegrated As String = ""
        Dim sEmailProvider As String = ""
        Dim sMailGunAPIKey As String = ""
        Dim sMailGunDomain As String = ""
        Dim sSMTPServer As String = ""
        Dim sSMTPUsername As String = ""
        Dim sSMTPPassword As String = ""
        Dim sSMTPEnableSSL As String = ""
        Dim sSMTPPort As String = ""
        Dim sSMTPFromEmail As String = ""
        Dim sBookingnotifications As String = ""
        ' Separates "email events never saved" (no emailnotificationevents row at all) from "saved
        ' as an empty list". Only the first case gets the move_requested default further down.
        Dim bEmailEventsSaved As Boolean = False
        Dim sNotificationEvents As String = ""
        Dim sEmailNotificationEvents As String = ""
        ' Property names are lower-cased before they are compared. Rows saved as "AzureClientID"
        ' or "SSOEnabled" by SaveSetting are therefore found as "azureclientid" and "ssoenabled".
        ' Because SaveSetting deletes before it inserts, each name normally has a single row. If a
        ' name did have two rows, the one read last would win.
        Do While dr.Read
            sProp = LCase("" & dr("property"))
            sPropvalue = "" & dr("value")

            ' The flag properties are normalised before use. A value equal to "true" in any case
            ' becomes "true", and every other value, including an empty one, becomes "false". The
            ' checkbox assignments that follow depend on this.
            If sProp = "restricted" Or sProp = "allowfieldhtml" Or sProp = "showsidemenu" Or sProp = "autorefresh" Or sProp = "deleteoldbookings" Or sProp = "ssoenabled" Or sProp = "ssofallbackenabled" Or sProp = "ssoautoprovision" Or sProp = "teamspresence" Or sProp = "teamapprovals" Then
                If LCase(sPropvalue) = "true" Then
                    sPropvalue = "true"
                Else
                    sPropvalue = "false"
                End If
            End If

            'oddball ones
            If sProp = "theme" Then btnSettings_Theme.InnerText = sPropvalue

            ' Checked is set from the string, so VB's string-to-Boolean conversion runs here. That
            ' conversion only succeeds because the value was already forced to "true" or "false"
            ' above. Any other text would throw.
            If sProp = "restricted" Then chkSettings_Restricted.Checked = sPropvalue
            If sProp = "allowfieldhtml" Then chkSettings_AllowFieldHTML.Checked = sPropvalue
            If sProp = "showsidemenu" Then chkSettings_ShowSideMenu.Checked = sPropvalue
            If sProp = "autorefresh" Then chkSettings_AutoRefresh.Checked = sPropvalue

            ' The stored value is a maximum booking count. Older true/false values are mapped
            ' first: "true" becomes 1 and "false" becomes 0. For example, "3" checks the box and
            ' adds data-maxbookings="3". A value of "0", or any text that does not parse (TryParse
            ' leaves 0), leaves the box unchecked with no attribute.
            If sProp = "restrictbookings" Then
                If LCase(sPropvalue) = "true" Then sPropvalue = "1" ' migrate unlimited
                If LCase(sPropvalue) = "false" Then sPropvalue = "0"
                Dim nMaxBookings As Integer = 0
                Integer.TryParse(sPropvalue, nMaxBookings)
                chkSettings_RestrictBookings.Checked = (nMaxBookings > 0)
                If nMaxBookings > 0 Then chkSettings_RestrictBookings.Attributes("data-maxbookings") = nMaxBookings.ToString()
            End If

            If sProp = "mapkey" Then txtSettings_MapKey.Value = sPropvalue
            If sProp = "maxsearchrows" Then txtSettings_MaxSearchRows.Value = sPropvalue
            If sProp = "customheader" Then txtSettings_CustomHeader.Value = sPropvalue
            If sProp = "browsertitle" Then txtSettings_BrowserTitle.Value = sPropvalue

            ' These values are only needed once the loop has finished, to mark the selected option
            ' in the generated dropdowns and pickers.
            If sProp = "enableicalfor" Then sEnableicalFor = sPropvalue
            If sProp = "timezone" Then sTimezone = sPropvalue
            If sProp = "dateformat" Then sDateFormat = sPropvalue
            If sProp = "deskicon" Then sDeskIcon = sPropvalue

            If sProp = "bookingretention" Then sBookingRetention = sPropvalue

            If sProp = "azureclientid" Then txtSettings_AzureClientID.Value = sPropvalue
            If sProp = "azuretenant" Then txtSettings_AzureTenant.Value = sPropvalue
            ' Lower-cased to match SaveSettings and SaveSSOSettings, which both store AzureCloud
            ' in lower case.
            If sProp = "azurecloud" Then selSettings_AzureCloud.Value = LCase(sPropvalue)
            ' The client secret is never sent back to the browser. The field stays empty, and a
            ' placeholder plus data-hassecret="true" show that a value is stored. Both save
            ' methods leave the stored secret unchanged when this field is posted blank, so an
            ' untouched field keeps it.
            If sProp = "azureclientsecret" Then
                txtSettings_AzureClientSecret.Value = ""
                If sPropvalue <> "" Then
                    txtSettings_AzureClientSecret.Attributes("placeholder") = "Secret saved — enter new value to change"
                    txtSettings_AzureClientSecret.Attributes("data-hassecret") = "true"
                End If
            End If
            ' A plain comparison with "true" is enough here because these flags were normalised at
            ' the top of the loop.
            If sProp = "ssoenabled" Then chkSettings_SSOEnabled.Checked = (sPropvalue = "true")
            If sProp = "ssofallbackenabled" Then chkSettings_SSOFallback.Checked = (sPropvalue = "true")
            If sProp = "ssoautoprovision" Then chkSettings_SSOAutoProvision.Checked = (sPropvalue = "true")
            If sProp = "ssoemailfield" Then txtSettings_SSOEmailField.Value = sPropvalue
            If sProp = "teamspresence" Then chkSettings_TeamsPresence.Checked = (sPropvalue = "true")
            If sProp = "teamapprovals" Then chkSettings_TeamApprovals.Checked = (sPropvalue = "true")

            'email settings
            If sProp = "emailprovider" Then sEmailProvider = LCase(sPropvalue)
            ' SaveSettings stores the API key encrypted with EncryptSecure, so it is decrypted
            ' here to prefill the password input. If decryption throws, the stored text is kept as
            ' it is rather than stopping the page.
            If sProp = "emailapikey" Then
                sMailGunAPIKey = sPropvalue
                If sMailGunAPIKey <> "" Then
                    Try
                        sMailGunAPIKey = _Misc.Crypto.DecryptSecure(sMailGunAPIKey)
                    Catch
                    End Try
                End If
            End If
            If sProp = "emaildomain" Then sMailGunDomain = sPropvalue

            If sProp = "smtpserver" Then sSMTPServer = sPropvalue
            If sProp = "smtpusername" Then sSMTPUsername = sPropvalue
            ' Same decrypt-or-keep handling as the API key. The decrypted password is prefilled so
            ' that saving an untouched form re-encrypts the same password instead of clearing it.
            If sProp = "smtppassword" Then
                sSMTPPassword = sPropvalue
                If sSMTPPassword <> "" Then
                    Try
                        sSMTPPassword = _Misc.Crypto.DecryptSecure(sSMTPPassword)
                    Catch
                    End Try
                End If
            End If
            If sProp = "smtpenablessl" Then sSMTPEnableSSL = sPropvalue
            If sProp = "smtpport" Then sSMTPPort = sPropvalue
            If sProp = "smtpfromemail" Then sSMTPFromEmail = sPropvalue

            If sProp = "bookingnotifications" Then sBookingnotifications = sPropvalue
            ' A pipe-separated list of event keys. It is lower-cased so it matches the lower-case
            ' keys in the notification table built later.
            If sProp = "notificationevents" Then sNotificationEvents = LCase(sPropvalue)
            ' The flag is set even when the stored value is empty. A list that was saved empty
            ' therefore stays empty, and the default is not added back.
            If sProp = "emailnotificationevents" Then
                sEmailNotificationEvents = LCase(sPropvalue)
                bEmailEventsSaved = True
            End If

            ' The key is shown in plain text, and the create button is swapped for the delete
            ' icon. When no apikey row exists these controls keep their markup defaults.
            If sProp = "apikey" Then
                divSettings_APIKey.InnerHtml = sPropvalue
                btnSettings_CreateAPIKey.Style("display") = "none"
                imgSettings_DeleteApiKey.Style("display") = ""
            End If
        Loop
        dr.Close()
        cmd.Dispose()

        'determine if it is sql or not
        If System.IO.File.Exists(sRoot & sProjectname & "\data\sqlserver.txt") Then
            _Misc.GetSQLSettings(sRoot, sProjectname, sServer, sDatabase, sUsername, sPassword, sSQLIntegrated)
            sDatabaseType = "SQL Server"
            sDatabaseType &= "<br/>" & sServer
            sDatabaseType &= "<br/>DB: " & sDatabase
            If LCase(sSQLIntegrated) = "false" Then
                sDatabaseType &= "<br/>User: " & sUsername
            End If
            divDatabaseType.InnerHtml = sDatabaseType
            btnConvertToSQL.InnerHtml = "Edit"
        End If

        ' Build timezone dropdown — "Server Default" option + system timezones
        Dim sbTz As New Text.StringBuilder
        ' The first option has an empty value, meaning the server's own zone. This matches
        ' SyncScheduler.GetSyncTimeZone, which falls back to TimeZoneInfo.Local when the timezone
        ' setting is empty or cannot be found.
        Dim localTz = System.TimeZoneInfo.Local
        sbTz.Append("<select id=""selSettings_Timezone"" onchange=""SettingsChange('timezone')"">")

        ' Server default option — shows default timezone name as title tooltip
        Dim shortTzName As String = localTz.DisplayName
        ' Shortens a display name to its offset part. For example, "(UTC-05:00) Eastern Time (US &
        ' Canada)" becomes "(UTC-05:00)". Names that do not start with "(" are shown whole.
        If shortTzName.StartsWith("(") AndAlso shortTzName.IndexOf(")") > 0 Then
            shortTzName = shortTzName.Substring(0, shortTzName.IndexOf(")") + 1)
        End If
        sbTz.Append("<option value="""" title=""" & HttpUtility.HtmlEncode(localTz.DisplayName) & """>Server default " & HttpUtility.HtmlEncode(shortTzName) & "</option>")

        For Each tz In System.TimeZoneInfo.GetSystemTimeZones()
            ' Matching is an exact, case-sensitive comparison with the system zone Id. A stored Id
            ' that is not among this server's zones selects nothing, so the browser shows the
            ' first option, Server default.
            Dim sSelected As String = If(tz.Id = sTimezone, " selected", "")
            sbTz.Append("<option value=""" & HttpUtility.HtmlEncode(tz.Id) & """" & sSelected & ">" & HttpUtility.HtmlEncode(tz.DisplayName) & "</option>")
        Next
        sbTz.Append("</select>")
        divTimezoneSelect.InnerHtml = sbTz.ToString()

        ' Build date format dropdown
        Dim sbDf As New Text.StringBuilder
        sbDf.Append("<select id=""selSettings_DateFormat"" onchange=""SettingsChange('dateformat')"">")
        ' Each row holds the stored code and its label. An empty code means the browser's own
        ' format, and it is selected when no dateformat has been saved.
        Dim dateFormats As String(,) = {
            {"", "(Browser Default)"},
            {"MDY12", "12-hour  M/D/YYYY  (1/31/2025 2:30pm)"},
            {"DMY12", "12-hour  D/M/YYYY  (31/1/2025 2:30pm)"},
            {"MDY24", "24-hour  M/D/YYYY  (1/31/2025 14:30)"},
            {"DMY24", "24-hour  DD/MM/YYYY  (31/01/2025 14:30)"},
            {"ISO24", "24-hour  YYYY-MM-DD  (2025-01-31 14:30)"}
        }
        For i = 0 To dateFormats.GetLength(0) - 1
            Dim sSel As String = If(dateFormats(i, 0) = sDateFormat, " selected", "")
            sbDf.Append("<option value=""" & dateFormats(i, 0) & """" & sSel & ">" & dateFormats(i, 1) & "</option>")
        Next
        sbDf.Append("</select>")
        divDateFormatSelect.InnerHtml = sbDf.ToString()

        ' Build booking retention month selector.
        ' Storage format: "Nm"/"Ny" = N months/years, "never" = no auto-delete.
        Dim nRetentionMonths As Integer = _Asset.ParseBookingRetentionMonths(sBookingRetention)
        ' Decompose to (N, unit) for the inputs.
        Dim sRetentionUnit As String
        Dim nRetentionN As Integer
        ' The stored retention is converted back to a number and a unit. For example, 24 months
        ' gives 2 years, 18 gives 18 months and 12 gives 1 year. A result of 0 shows Never and
        ' puts 1 in the hidden number box, so switching the unit back starts from a valid value.
        If nRetentionMonths = 0 Then
            sRetentionUnit = "never"
            nRetentionN = 1
        ElseIf nRetentionMonths Mod 12 = 0 Then
            sRetentionUnit = "y"
            nRetentionN = nRetentionMonths \ 12
        Else
            sRetentionUnit = "m"
            nRetentionN = nRetentionMonths
        End If
        Dim sbBr As New Text.StringBuilder
        ' The number box is hidden while the unit is Never. The min of 1 and max of 99 are limits
        ' enforced only by the browser. SaveSettings re-parses whatever is posted.
        sbBr.Append("<input id=""txtSettings_BookingRetentionNum"" type=""number"" min=""1"" max=""99"" value=""" & nRetentionN & """" & " style=""width:50px; margin-right:8px; border:1px solid var(--sm-border); border-radius:var(--sm-radius-sm); padding:2px 6px; font-size:13px; text-align:center;" & If(sRetentionUnit = "never", " display:none;", "") & """" & " oninput=""SettingsChange('bookingretention')"" />")
        sbBr.Append("<select id=""selSettings_BookingRetentionUnit"" style=""width:auto"" onchange=""OnBookingRetentionUnitChange()"">")
        sbBr.Append("<option value=""m""" & If(sRetentionUnit = "m", " selected", "") & ">Months</option>")
        sbBr.Append("<option value=""y""" & If(sRetentionUnit = "y", " selected", "") & ">Years</option>")
        sbBr.Append("<option value=""never""" & If(sRetentionUnit = "never", " selected", "") & ">Never</option>")
        sbBr.Append("</select>")
        sbBr.Append("<span class=""settings_hint"">One-time bookings older than this are deleted automatically. Recurring bookings are kept.</span>")
        divBookingRetention.InnerHtml = sbBr.ToString()

        ' Build desk icon picker
        Dim sbIc As New Text.StringBuilder
        ' Each entry holds the stored code, a letter, the image file under _engine/images and the
        ' label. The selected code lives in the hidden input, which PickDeskIcon updates on the
        ' client.
        Dim deskIcons As String()() = {
            New String() {"a", "A", "desk.svg", "Desk + Chair"},
            New String() {"f", "F", "desk-f.svg", "Outline"},
            New String() {"g", "G", "desk-g.svg", "Chair"},
            New String() {"h", "H", "desk-h.svg", "Monitor"},
            New String() {"i", "I", "desk-i.svg", "Person"},
            New String() {"j", "J", "desk-j.svg", "Minimal"}
        }
        sbIc.Append("<input type=""hidden"" id=""selSettings_DeskIcon"" value=""" & HttpUtility.HtmlEncode(sDeskIcon) & """ onchange=""SettingsChange('deskicon')"" />")
        sbIc.Append("<div class=""sm-icon-picker"">")
        For Each ic In deskIcons
            ' An item is highlighted when its code equals the stored value in lower case. When
            ' nothing is stored, the first icon ("a") is highlighted, so there is always a visible
            ' default.
            Dim sSel = If(ic(0) = LCase(sDeskIcon) OrElse (ic(0) = "a" AndAlso sDeskIcon = ""), " sm-icon-picker-sel", "")
            sbIc.Append("<div class=""sm-icon-picker-item" & sSel & """ onclick=""PickDeskIcon('" & ic(0) & "',this)"" title=""" & ic(3) & """>")
            sbIc.Append("<img src=""../_engine/images/" & ic(2) & """ style=""width:24px;height:24px;"" />")
            sbIc.Append("<div class=""sm-icon-picker-label"">" & ic(3) & "</div>")
            sbIc.Append("</div>")
        Next
        sbIc.Append("</div>")
        divDeskIconPicker.InnerHtml = sbIc.ToString()


        ' Build email settings rows
        Dim sbEmail As New Text.StringBuilder
        ' Visibility rules for the groups below. An empty or "smtp" provider shows the SMTP
        ' fields. "sendgrid" or "mailgun" shows the API key. Only "mailgun" also shows the domain.
        ' For example, mailgun shows the key and domain rows and hides the SMTP rows.
        Dim sChecked As String = If(LCase(sSMTPEnableSSL) = "true", " checked ", "")
        Dim sChecked2 As String = If(LCase(sBookingnotifications) = "true", " checked ", "")
        Dim sSMTPVis As String = If(sEmailProvider = "" OrElse sEmailProvider = "smtp", "", "display:none;")
        Dim sAPIVis As String = If(sEmailProvider = "sendgrid" OrElse sEmailProvider = "mailgun", "", "display:none;")
        Dim sMGVis As String = If(sEmailProvider = "mailgun", "", "display:none;")

        ' Provider dropdown
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">Provider</div><div class=""fldvalue"">")
        sbEmail.Append("<select id=""selEmailProvider"" onchange=""OnEmailProviderChange()"">")
        ' An empty provider is treated as SMTP, the same default SendTestEmail uses.
        sbEmail.Append("<option value=""smtp""" & If(sEmailProvider = "" OrElse sEmailProvider = "smtp", " selected", "") & ">SMTP</option>")
        sbEmail.Append("<option value=""sendgrid""" & If(sEmailProvider = "sendgrid", " selected", "") & ">SendGrid</option>")
        sbEmail.Append("<option value=""mailgun""" & If(sEmailProvider = "mailgun", " selected", "") & ">Mailgun</option>")
        sbEmail.Append("</select></div></div>")

        ' From Email
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">From Email</div><div class=""fldvalue""><input id=""txtSMTPFromEmail"" type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sSMTPFromEmail) & """ placeholder=""admin@acme.com""/></div></div>")

        ' SMTP fields
        sbEmail.Append("<div id=""divSMTPFields"" style=""" & sSMTPVis & """>")
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">SMTP Server</div><div class=""fldvalue""><input id=""txtSMTPServer"" type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sSMTPServer) & """ placeholder=""smtp.acme.com""/></div></div>")
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">SMTP Username</div><div class=""fldvalue""><input id=""txtSMTPUsername"" type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sSMTPUsername) & """ placeholder=""admin@acme.com""/></div></div>")
        ' The decrypted password is put into the field so that an unchanged form posts it back.
        ' SaveSettings stores an empty value when this field arrives blank.
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">SMTP Password</div><div class=""fldvalue""><input id=""txtSMTPPassword"" type=""password"" value=""" & HttpUtility.HtmlAttributeEncode(sSMTPPassword) & """/></div></div>")
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">SMTP Port</div><div class=""fldvalue""><input id=""txtSMTPPort"" type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sSMTPPort) & """ placeholder=""587""/></div></div>")
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">Enable SSL</div><div class=""fldvalue""><div class=""custom-control custom-switch""><input id=""chkSMTPEnableSSL"" type=""checkbox"" class=""custom-control-input"" " & sChecked & "/><label class=""custom-control-label"" for=""chkSMTPEnableSSL""></label></div></div></div>")
        sbEmail.Append("</div>")

        ' API fields (SendGrid / Mailgun)
        sbEmail.Append("<div id=""divAPIFields"" style=""" & sAPIVis & """>")
        ' Prefilled with the decrypted key for the same round trip as the SMTP password. A blank
        ' field saves an empty key.
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">API Key</div><div class=""fldvalue""><input id=""txtEmailAPIKey"" type=""password"" value=""" & HttpUtility.HtmlAttributeEncode(sMailGunAPIKey) & """/></div></div>")
        sbEmail.Append("</div>")

        ' Mailgun-only fields
        sbEmail.Append("<div id=""divMailgunFields"" style=""" & sMGVis & """>")
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">Mailgun Domain</div><div class=""fldvalue""><input id=""txtEmailDomain"" type=""text"" value=""" & HttpUtility.HtmlAttributeEncode(sMailGunDomain) & """ placeholder=""mg.example.com""/></div></div>")
        sbEmail.Append("</div>")

        ' Test email
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"">Test</div><div class=""fldvalue"">" &
            "<button type=""button"" class=""settings_action_btn"" style=""float:none"" onclick=""SendTestEmail()"">Send Test Email</button>" &
            "<div id=""smtpemailmsg"" style=""margin-top:4px;""></div></div></div>")

        ' Notifications
        Dim aNotifEvents As String() = If(sNotificationEvents <> "", sNotificationEvents.Split("|"c), New String() {})
        ' An empty string would split into one blank item, so empty lists become empty arrays
        ' instead.
        Dim aEmailEvents As String() = If(sEmailNotificationEvents <> "", sEmailNotificationEvents.Split("|"c), New String() {})
        ' Migration path: if bookingnotifications was true but no explicit email events saved yet,
        ' default to the two existing email events
        If LCase(sBookingnotifications) = "true" AndAlso sEmailNotificationEvents = "" Then
            ' Legacy projects had only the bookingnotifications flag. With that flag on and no
            ' email events stored, the two booking events are checked instead.
            aEmailEvents = {"booking_created", "booking_cancelled"}
        End If
        ' Email events never saved: move_requested is on by default
        If Not bEmailEventsSaved AndAlso Not aEmailEvents.Contains("move_requested") Then
            ' Traced example: a project with bookingnotifications "true" and no
            ' emailnotificationevents row ends up with booking_created, booking_cancelled and
            ' move_requested checked. Once SaveSettings has run, the row exists and
            ' bookingnotifications mirrors it, so neither default applies again.
            aEmailEvents = aEmailEvents.Concat({"move_requested"}).ToArray()
        End If
        ' Notification event table: In-App notifications and Email notifications columns.
        sbEmail.Append("<div class=""settings_fieldrow""><div class=""fldlabel"" style=""vertical-align:top"">Notifications</div><div class=""fldvalue"">")
        sbEmail.Append("<table style=""width:100%;font-size:13px;border-collapse:collapse;"">")
        sbEmail.Append("<tr style=""border-bottom:1px solid #3c3c42;"">" &
            "<th style=""text-align:left;padding:4px 0;color:#b0c4d4;font-weight:600;font-size:12px;"">Event</th>" &
            "<th style=""width:55px;text-align:center;padding:4px 0;color:#b0c4d4;font-weight:600;font-size:12px;"">In-App</th>" &
            "<th style=""width:55px;text-align:center;padding:4px 0;color:#b0c4d4;font-weight:600;font-size:12px;"">Email</th></tr>")
        ' Event keys must match the lower-cased stored lists. The two checkbox classes keep the
        ' In-App and Email columns apart when the client collects them.
        Dim notifEventTypes As String()() = {
            New String() {"booking_created", "Booking Created"},
            New String() {"booking_cancelled", "Booking Cancelled"},
            New String() {"request_assigned", "Service Request Assigned"},
            New String() {"move_requested", "Move Requested (to the employee's supervisor)"},
            New String() {"move_approved", "Move Approved"},
            New String() {"move_denied", "Move Denied"},
            New String() {"desk_changed", "Desk Assignment Changed"}
        }
        For Each ev In notifEventTypes
            Dim sIA = If(aNotifEvents.Contains(ev(0)), " checked", "")
            Dim sEm = If(aEmailEvents.Contains(ev(0)), " checked", "")
            sbEmail.Append("<tr style=""border-bottom:1px solid #3c3c42;"">")
            sbEmail.Append("<td style=""padding:6px 0;color:#e2e2e8;"">" & ev(1) & "</td>")
            sbEmail.Append("<td style=""text-align:center;""><input type=""checkbox"" class=""notif-event-chk"" value=""" & ev(0) & """" & sIA & " style=""accent-color:var(--sm-primary);""/></td>")
            sbEmail.Append("<td style=""text-align:center;""><input type=""checkbox"" class=""email-event-chk"" value=""" & ev(0) & """" & sEm & " style=""accent-color:var(--sm-primary);""/></td>")
            sbEmail.Append("</tr>")
        Next
        sbEmail.Append("</table>")
        sbEmail.Append("<span class=""settings_hint"" style=""font-size:11px;margin-top:6px"">Email notifications require a configured email provider above.</span>")
        sbEmail.Append("</div></div>")

        divEmailSettings.InnerHtml = sbEmail.ToString()

        ' Uses the still-open connection, so it must come before cn.Close.
        ShowCatCheckboxes(sEnableicalFor, cn)

        ' Hide Entra ID / SSO section for Standard edition
        If UCase("" & Page.Session("appedition")) = "STANDARD EDITION" Then divSSOSection.Visible = False

        cn.Close()
    End Sub

    ''' <summary>
    ''' The stored value is a comma-separated list of enabled desk categories. The choices come from
    ''' the listitems of the first _FieldProperties row for the desk form's category field. A
    ''' category is checked only on an exact, case-sensitive match. For example, listitems
    ''' "Hot,Quiet" with a stored "Quiet" checks only Quiet.
    ''' </summary>
    Public Sub ShowCatCheckboxes(sPropvalue As String, cn As Object)
        Dim sEnabledCats() As String = sPropvalue.Split(",")
        Dim sSQL As String
        sSQL = "SELECT * FROM _FieldProperties WHERE (LOWER(fieldname) = 'category') AND (formtype = 'desk')"
        Dim cmd, dr
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        dr = cmd.ExecuteReader
        Dim sCats As String = ""
        If dr.Read = True Then
            sCats = "" & dr("listitems")
        End If
        dr.Close()
        cmd.Dispose()

        Dim i As Integer
        Dim sCat() As String = sCats.Split(",")
        Dim sTable As String = ""
        Dim sChecked As String = ""

        For i = 0 To sCat.Count - 1
            sChecked = ""
            ' Array.IndexOf compares whole strings, so text around the commas must match exactly,
            ' spaces included.
            If Array.IndexOf(sEnabledCats, sCat(i)) > -1 Then sChecked = " checked "
            sTable &= "<input type=""checkbox"" " & sChecked & " cat=""" & sCat(i) & """ style=""margin-right:6px;vertical-align: middle;"" class=""iCalCatList"" onclick=""SettingsChange('enableicalfor')"" />" & "<div style=""display:inline-block;vertical-align:middle"">" & sCat(i) & "</div><br/>"
        Next
        diviCalList.InnerHtml = sTable
    End Sub


    ''' <summary>
    ''' Saves the whole settings form. Nothing is written when _Misc.GetLockMsg returns any text.
    ''' The theme is resolved to a stylesheet path for the client: a project-folder CSS file is used
    ''' first, then the engine's themes folder. For example, "dark" with only the engine file gives
    ''' "../_engine/themes/dark.css". If neither file exists, the path is empty while the theme name
    ''' is still saved.
    ''' </summary>
    Public Sub SaveSettings()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        Dim sToken As String = ""
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If

        Dim cn As Object = Nothing
        _Misc.opendb(cn, sRoot, sProjectname)
        Dim sTheme As String = Request.Form("theme")
        ' The literal "&nbsp;" posted as the theme is treated as no theme.
        If sTheme = "&nbsp;" Then sTheme = ""
        If sTheme <> "" Then
            If System.IO.File.Exists(sRoot & sProjectname & "\" & sTheme & ".css") Then
                sToken = sTheme & ".css"
            ElseIf System.IO.File.Exists(sRoot & "_engine\themes\" & sTheme & ".css") Then
                sToken = "../_engine/themes/" & sTheme & ".css"
            End If
        End If

        Dim sAutoRefresh As String = Request.Form("autorefresh")
        ' SaveSetting trims every value. It stores an absent form field as an empty value, because
        ' Trim turns Nothing into an empty string.
        SaveSetting("theme", sTheme, cn)
        SaveSetting("restricted", Request.Form("restricted"), cn)
        SaveSetting("allowfieldhtml", Request.Form("allowfieldhtml"), cn)
        SaveSetting("showsidemenu", Request.Form("showsidemenu"), cn)
        SaveSetting("autorefresh", Request.Form("autorefresh"), cn)
        SaveSetting("restrictbookings", Request.Form("restrictbookings"), cn)
        ' The posted retention is parsed to months and re-encoded in its shortest form. For
        ' example, "24m" is stored as "2y", "18m" stays "18m", and 0 is stored as "never".
        ' LoadSettings applies the same split.
        Dim nRetentionMonthsSave As Integer = _Asset.ParseBookingRetentionMonths(Request.Form("bookingretention"))
        SaveSetting("bookingretention", If(nRetentionMonthsSave = 0, "never", If(nRetentionMonthsSave Mod 12 = 0, CStr(nRetentionMonthsSave \ 12) & "y", CStr(nRetentionMonthsSave) & "m")), cn)
        SaveSetting("mapkey", Request.Form("mapkey"), cn)
        SaveSetting("maxsearchrows", Request.Form("maxsearchrows"), cn)
        ' Read through Request.Unvalidated so markup in the header passes ASP.NET request
        ' validation. It is then URL-decoded once more before it is stored.
        SaveSetting("customheader", HttpUtility.UrlDecode(Request.Unvalidated.Form("customheader")), cn)
        SaveSetting("browsertitle", Request.Form("browsertitle"), cn)
        SaveSetting("enableicalfor", Request.Form("enableicalfor"), cn)
        SaveSetting("timezone", Request.Form("timezone"), cn)
        SaveSetting("dateformat", Request.Form("dateformat"), cn)
        SaveSetting("deskicon", Request.Form("deskicon"), cn)

        ' Entra ID / Azure settings
        SaveSetting("AzureClientID", Request.Form("azureclientid"), cn)
        SaveSetting("AzureTenant", Request.Form("azuretenant"), cn)
        SaveSetting("AzureCloud", LCase(Request.Form("azurecloud") & ""), cn)
        ' A blank secret keeps the stored encrypted one, because nothing is written. A non-blank
        ' value replaces it, encrypted with EncryptSecure.
        Dim sAzureClientSecret As String = Trim(Request.Form("azureclientsecret") & "")
        If sAzureClientSecret <> "" Then
            SaveSetting("AzureClientSecret", _Misc.Crypto.EncryptSecure(sAzureClientSecret), cn)
        End If
        SaveSetting("SSOEnabled", Request.Form("ssoenabled"), cn)
        SaveSetting("SSOFallbackEnabled", Request.Form("ssofallbackenabled"), cn)
        SaveSetting("SSOAutoProvision", Request.Form("ssoautoprovision"), cn)
        SaveSetting("SSOEmailField", Request.Form("ssoemailfield"), cn)
        SaveSetting("teamspresence", Request.Form("teamspresence"), cn)
        SaveSetting("teamapprovals", LCase(Request.Form("teamapprovals") & ""), cn)

        ' Email settings
        SaveSetting("emailprovider", Request.Form("emailprovider"), cn)
        SaveSetting("smtpfromemail", Request.Form("smtpfromemail"), cn)
        SaveSetting("smtpserver", Request.Form("smtpserver"), cn)
        SaveSetting("smtpusername", Request.Form("smtpusername"), cn)
        ' Unlike the Azure secret, a blank SMTP password is written as an empty value.
        ' LoadSettings prefills the field so that an untouched form keeps the password.
        Dim sSMTPPassword As String = ""
        If Trim(Request.Form("smtppassword") & "") <> "" Then
            sSMTPPassword = _Misc.Crypto.EncryptSecure(Request.Form("smtppassword"))
        End If
        SaveSetting("smtppassword", sSMTPPassword, cn)
        SaveSetting("smtpenablessl", Request.Form("smtpenablessl"), cn)
        SaveSetting("smtpport", Request.Form("smtpport"), cn)
        ' API key: encrypt
        Dim sNewAPIKey As String = ""
        ' Same rule as the SMTP password: encrypted when given, stored empty when blank.
        If Trim(Request.Form("emailapikey") & "") <> "" Then
            sNewAPIKey = _Misc.Crypto.EncryptSecure(Request.Form("emailapikey"))
        End If
        SaveSetting("emailapikey", sNewAPIKey, cn)
        SaveSetting("emaildomain", Request.Form("emaildomain"), cn)
        SaveSetting("notificationevents", Request.Form("notificationevents"), cn)
        ' bookingnotifications is derived, not posted. It is "true" when any email event is chosen
        ' and empty otherwise. An emptied list therefore does not bring back the booking_created
        ' and booking_cancelled defaults in LoadSettings.
        Dim sEmailEvents As String = Request.Form("emailnotificationevents") & ""
        SaveSetting("emailnotificationevents", sEmailEvents, cn)
        ' Keep bookingnotifications in sync with the email events
        SaveSetting("bookingnotifications", If(sEmailEvents <> "", "true", ""), cn)


        ' Returns the theme exactly as posted and the resolved stylesheet path. The array has
        ' three slots (upper bound 2), and the third stays Nothing, so it serialises as null.
        Dim aToken(2) As Object
        aToken(0) = New With {.value = Request.Form("theme")}
        aToken(1) = New With {.value = sToken}

        Dim oSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()

        ' Called after all writes and before the connection closes, so whatever it reads into
        ' Session already sees the new values.
        _Misc.GetProjectSettings(sProjectname, cn, Session)
        _Misc.RecordAction(sProjectname, cn, "Edit Project Settings", "Edited Project Settings", Request, Session)

        cn.Close()

        Response.Clear()
        Response.ContentType = "application/jsonp"
        Response.Write(oSerializer.Serialize(aToken))
        Response.End()
    End Sub
    ''' <summary>
    ''' Delete-then-insert keeps one row per property name, which LoadSettings' single pass relies
    ''' on. Unlike SyncScheduler.SaveProperty, this version trims the value first.
    ''' </summary>
    Public Sub SaveSetting(sName As String, sValue As String, cn As Object)
        sValue = Trim(sValue)
        Dim cmd = cn.CreateCommand
        Dim sSQL As String = "DELETE FROM [_properties] WHERE [property] = @propname"
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@propname", sName)
        cmd.ExecuteNonQuery()

        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT @propname, @value"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@propname", sName)
        cmd.Parameters.AddWithValue("@value", sValue)
        cmd.ExecuteNonQuery()

        cmd.Dispose()
    End Sub

    Public Sub PopulateLists(cn As Object, sProjectName As String, sRootPath As String)
        Dim aCurrent As New ArrayList
    End Sub

    ''' <summary>
    ''' Returns the body of the activity log dialog as an HTML fragment: a header with close and
    ''' save buttons, then the rows from GetLogSettingsRows.
    ''' </summary>
    Public Sub ShowLogSettings(sProjectName As String)
        Dim sHTML As String = ""
        If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        sHTML &= "<div Class=""modal-header"">"
        sHTML &= "<div class=""w-100"">"
        sHTML &= "<button type=""button"" class=""close ml-auto"" onclick=""$('#divPopupDialog').modal('hide');"" style=""float:right"">&times;</button>"
        sHTML &= "<button type=""button"" class=""btn btn-success"" onclick=""SaveLogSettings()"" style=""margin-left:40px;float:right"">&nbsp;&nbsp;Save&nbsp;&nbsp;</button>"
        sHTML &= "<h4 Class=""modal-title"">Activity Log Settings</h4>"
        sHTML &= "</div>"
        sHTML &= "</div>"
        sHTML &= "<div class=""modal-body"" style=""height:calc(100vh - 120px);overflow-y:auto"">"
        sHTML &= GetLogSettingsRows()
        sHTML &= "</div>"

        Response.Clear()
        Response.Write(sHTML)
        Response.End()
    End Sub

    ''' <summary>
    ''' The flagged events come from the session's project settings, not the database, so they
    ''' reflect the last GetProjectSettings call. SaveLogEvents refreshes them. Each stored entry
    ''' has the form "Event:recipient", and entries are separated by "|".
    ''' </summary>
    Public Function GetLogSettingsRows() As String
        Dim eventTypes As New ArrayList()
        Dim i As Integer
        Dim sRow As String
        Dim sHTML As String = ""
        Dim sChecked As String = "", sMailTo As String = ""
        Dim sFlagdEvents() As String
        Dim aFlaggedEvents As New ArrayList
        Dim aMailTo As New ArrayList

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")

        ' Get the event list, then the flagged events from the session settings
        GetEventArray(eventTypes)
        Dim sFlaggedEvents As String = Page.Session(sProjectname & "_Settings").activitylogevents
        If Trim(sFlaggedEvents) <> "" Then
            sFlagdEvents = sFlaggedEvents.Split("|")
            For i = 0 To sFlagdEvents.Length - 1
                If sFlagdEvents(i).IndexOf(":") > -1 Then
                    ' Mid is 1-based while IndexOf is 0-based. For "Delete Desk:x" the colon is at
                    ' index 11: Mid(s, 1, 11) gives "Delete Desk" and Mid(s, 13) gives "x". An
                    ' entry with no colon is skipped and never shows as checked.
                    Dim sEventName As String = Mid(sFlagdEvents(i), 1, sFlagdEvents(i).IndexOf(":"))
                    Dim sEmailAdr As String = Mid(sFlagdEvents(i), sFlagdEvents(i).IndexOf(":") + 2)
                    aFlaggedEvents.Add(sEventName)
                    aMailTo.Add(sEmailAdr)
                End If
            Next
        End If

        sHTML &= "<div class=""LogTableMsg"">Select the events below to include in the Activity Log, and enter an email address to notify when events occurs.</div>"
        sHTML &= "<div class=""LogContainer"">"

        sHTML &= "<table class=""LogTable"">"
        sHTML &= "<tr style=""font-weight:bold""><td>Event</td><td>Log</td><td>&nbsp;&nbsp;Email</td></tr>"
        For i = 0 To eventTypes.Count - 1
            ' ArrayList.IndexOf compares whole strings with case. Stored names must match
            ' GetEventArray exactly, including "Delete floorplan" with its lower-case f.
            Dim nIndex As Integer = aFlaggedEvents.IndexOf(eventTypes(i))
            If nIndex > -1 Then
                sChecked = "checked"
                sMailTo = aMailTo(nIndex)
            Else
                sChecked = ""
                sMailTo = ""
            End If
            ' Always-logged events (sync/imports) cannot be disabled
            Dim sDisabled As String = ""
            Dim sTitle As String = ""
            ' Events that _Misc.IsAlwaysLoggedAction reports are shown checked and disabled,
            ' whatever is stored for them.
            If _Misc.IsAlwaysLoggedAction(eventTypes(i).ToString) Then
                sChecked = "checked"
                sDisabled = " disabled"
                sTitle = " title=""Sync and import events are always logged"""
            End If
            sRow = ""
            sRow &= "<tr>"
            sRow &= "<td" & sTitle & ">" & eventTypes(i) & "</td>"
            sRow &= "<td><input type=""checkbox"" " & sChecked & sDisabled & sTitle & "/></td>"
            sRow &= "<td><input type=""text"" title=""Send email to"" value=""" & HttpUtility.HtmlAttributeEncode(sMailTo) & """/></td>"
            sRow &= "</tr>"
            sHTML &= sRow
        Next
        sHTML &= "</table>"

        sHTML &= "<div class=""LogSMTPSettings"" style=""margin-top:15px;"">"
        sHTML &= "<span class=""settings_hint"">To configure email settings (SMTP, SendGrid, Mailgun) and booking notifications, go to <b>Project Settings</b>.</span>"
        sHTML &= "</div>"

        sHTML &= "</div>"

        Return sHTML
    End Function

    ''' <summary>
    ''' The fixed list of event names, in the order the dialog shows them. Each name must equal,
    ''' character for character, the label passed to RecordAction for that event. Adding a new
    ''' logged event means adding its exact label here.
    ''' </summary>
    Public Sub GetEventArray(ByRef sEventList As ArrayList)
        sEventList.Add("Add Security Group")
        sEventList.Add("Edit Security Group")
        sEventList.Add("Delete Security Group")
        sEventList.Add("Request Move")
        sEventList.Add("Edit Move")
        sEventList.Add("Approve Move")
        sEventList.Add("Deny Move")
        sEventList.Add("Customize Move Form")
        sEventList.Add("Add List")
        sEventList.Add("Edit List")
        sEventList.Add("Delete List")
        sEventList.Add("View Report")
        sEventList.Add("Add Report")
        sEventList.Add("Edit Report")
        sEventList.Add("Delete Report")
        sEventList.Add("Add Floorplan")
        sEventList.Add("Edit Floorplan")
        sEventList.Add("Delete floorplan")
        sEventList.Add("Add Layer")
        sEventList.Add("Edit Layer")
        sEventList.Add("Delete Layer")
        sEventList.Add("Add Map")
        sEventList.Add("Edit Map")
        sEventList.Add("Delete Map")
        sEventList.Add("Add Booking")
        sEventList.Add("Edit Booking")
        sEventList.Add("Delete Booking")
        sEventList.Add("Customize Booking Form")

        sEventList.Add("Add Service Request")
        sEventList.Add("Edit Service Request")
        sEventList.Add("Delete Service Request")
        sEventList.Add("Customize Request Form")

        sEventList.Add("Add Asset")
        sEventList.Add("Edit Asset")
        sEventList.Add("Delete Asset")
        sEventList.Add("Customize Asset Form")
        sEventList.Add("Asset Moved")

        sEventList.Add("Add Desk")
        sEventList.Add("Edit Desk")
        sEventList.Add("Delete Desk")
        sEventList.Add("Customize Desk Form")
        sEventList.Add("Desk Moved")

        sEventList.Add("Add Employee")
        sEventList.Add("Edit Employee")
        sEventList.Add("Delete Employee")
        sEventList.Add("Customize Employee form")
        sEventList.Add("Employee Moved")
        sEventList.Add("Employee Desk Change")

        sEventList.Add("Import CSV")
        sEventList.Add("Import AD")
        sEventList.Add("Import Entra ID")
        sEventList.Add("Sync CSV")
        sEventList.Add("Sync AD")
        sEventList.Add("Sync Entra ID")
        ' "Scheduled Sync" is the label SyncScheduler.CheckProject passes to RunSync, which logs
        ' the result under it.
        sEventList.Add("Scheduled Sync")
        sEventList.Add("Edit Project Settings")
        sEventList.Add("Create Backup")
        sEventList.Add("Clear Activity Log")
    End Sub

    ''' <summary>
    ''' The posted events string replaces activitylogevents as a whole, untrimmed. The session
    ''' settings are then refreshed so the next dialog shows it. No response body is written.
    ''' </summary>
    Public Sub SaveLogEvents()
        Dim sEvents As String = Request.Form("events")
        Dim cn As Object = Nothing
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If

        _Misc.opendb(cn, sRoot, sProjectname)
        DeleteLogProperty("activitylogevents", cn)
        SaveLogProperty("activitylogevents", sEvents, cn)
        _Misc.GetProjectSettings(sProjectname, cn, Session)
        cn.Close()
    End Sub


    ''' <summary>
    ''' Sends a test message using the values currently in the form, not the saved ones, so settings
    ''' can be tried before saving. Keys and passwords arrive in plain text because LoadSettings
    ''' prefills them decrypted. The recipient comes from the separate smtptoemail field.
    ''' </summary>
    Public Sub SendTestEmail()
        Dim sResult As String
        Dim sFrom As String = Request.Form("smtpfromemail")
        Dim sTo As String = Request.Form("smtptoemail")
        ' Read form values directly — same data the UI shows, so test is consistent
        Dim sProvider As String = LCase(Trim(Request.Form("emailprovider") & ""))
        ' Any provider other than "sendgrid" or "mailgun", including an empty one, goes through
        ' SMTP.
        If sProvider = "" Then sProvider = "smtp"

        ' Build settings from raw form values (no DB round-trip for encrypted fields)
        Dim s As New ProjectSettings
        s.emailprovider = sProvider
        s.smtpfromemail = sFrom
        s.smtpserver = Request.Form("smtpserver")
        s.smtpusername = Request.Form("smtpusername")
        s.smtppassword = ""  ' password not needed; we'll pass it directly below
        s.smtpenablessl = Request.Form("smtpenablessl")
        s.smtpport = Request.Form("smtpport")
        s.emailapikey = ""
        s.emaildomain = Request.Form("emaildomain")

        ' For SendGrid/Mailgun: pass the plain-text API key directly
        If sProvider = "sendgrid" Then
            ' A blank key returns an error string without contacting the service.
            Dim sAPIKey As String = Trim(Request.Form("emailapikey") & "")
            If sAPIKey = "" Then
                sResult = "Error: SendGrid API key is required"
            Else
                sResult = _Misc.SendEmailViaSendGrid(sTo, sFrom, "Obbelia Test Email", "Obbelia Test Email", sAPIKey)
            End If
        ElseIf sProvider = "mailgun" Then
            Dim sAPIKey As String = Trim(Request.Form("emailapikey") & "")
            Dim sDomain As String = Trim(Request.Form("emaildomain") & "")
            ' Mailgun needs both values. The key is checked first, so with both missing only the
            ' key error is returned.
            If sAPIKey = "" Then
                sResult = "Error: Mailgun API key is required"
            ElseIf sDomain = "" Then
                sResult = "Error: Mailgun domain is required"
            Else
                sResult = _Misc.SendEmailViaMailgun(sTo, sFrom, "Obbelia Test Email", "Obbelia Test Email", sAPIKey, sDomain)
            End If
        Else
            ' SMTP: pass password from form directly
            sResult = _Misc.SendEmail(sTo, sFrom, "Obbelia Test Email", "Obbelia Test Email",
                Request.Form("smtpserver"), Request.Form("smtpusername"), Request.Form("smtppassword"),
                Request.Form("smtpenablessl"), Request.Form("smtpport"))
        End If

        ' The text from the send helper or the check above is written back as the raw response
        ' body.
        Response.Clear()
        Response.Write(sResult)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes every row of _ActivityLog. RecordAction runs after the DELETE, so anything it writes
    ''' is not removed by it.
    ''' </summary>
    Public Sub ClearActivityLog()
        Dim sSQL As String
        Dim cmd
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        Dim cn As Object = Nothing
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If

        _Misc.opendb(cn, sRoot, sProjectname)
        sSQL = "Delete from [_ActivityLog]"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()
        _Misc.RecordAction(sProjectname, cn, "Clear Activity Log", "Deleted all entries in activity log", Request, Session)
        cn.Close()

        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub
    ''' <summary>
    ''' Unlike the other handlers, a denial here returns plain text starting with "Error:" rather
    ''' than HTML.
    ''' </summary>
    Public Sub ResetSideMenu()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        Dim cn As Object = Nothing
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("Error: Access Denied. User must have Edit Side Menu permission.")
            Response.End()
            Return
        End If
        _Misc.opendb(cn, sRoot, sProjectname)
        _Misc.ResetSideMenuContents(cn)
        _Misc.RecordAction(sProjectname, cn, "Edit Project Settings", "Reset side menu — restored missing default items", Request, Session)
        cn.Close()
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub
    ''' <summary>
    ''' Used together with SaveLogProperty as a delete-then-insert pair. Unlike SaveSetting, neither
    ''' one trims the value.
    ''' </summary>
    Public Sub DeleteLogProperty(sProp As String, cn As Object)
        Dim sSQL As String
        Dim cmd
        sSQL = "Delete from [_properties] where [property]=@prop"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@prop", sProp)
        cmd.ExecuteNonQuery()
    End Sub
    Public Sub SaveLogProperty(sProp As String, sValue As String, cn As Object)
        Dim sSQL As String
        Dim cmd
        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT @prop, @value"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@prop", sProp)
        cmd.Parameters.AddWithValue("@value", sValue)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Generates a new API key and replaces the previous one. 18 random bytes encode to exactly 24
    ''' base64 characters, because 18 is divisible by 3 and so no padding is added. Replacing "+"
    ''' and "/" makes the key URL-safe, and the "=" trim has nothing to remove. The key is returned
    ''' as the response body.
    ''' </summary>
    Public Sub CreateAPIKey()
        Dim sSQL As String, cmd, cn
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return
        Dim sKey As String
        Dim aBytes(17) As Byte
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        rng.GetBytes(aBytes)
        rng.Dispose()
        sKey = Convert.ToBase64String(aBytes)
        sKey = sKey.Replace("+", "-").Replace("/", "_").TrimEnd("="c)
        _Misc.opendb(cn, sRoot, sProjectname)

        ' Delete the old key before storing the new one
        sSQL = "Delete from [_properties] where [property]='apikey'"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()

        sSQL = "INSERT INTO [_properties] ([property],[value]) SELECT 'apikey', @value"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sKey)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cn.Close()
        Response.Clear()
        Response.Write(sKey)
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves only the Entra ID and SSO fields, with the same rules as SaveSettings, and answers in
    ''' JSON. Nothing is written when a lock message exists. A blank secret leaves the stored one
    ''' unchanged.
    ''' </summary>
    Public Sub SaveSSOSettings()
        Dim cn As Object = Nothing
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("{""ok"":false,""msg"":""Access Denied""}")
            Response.End()
            Return
        End If
        If _Misc.GetLockMsg(sRoot, sProjectname) <> "" Then Return

        _Misc.opendb(cn, sRoot, sProjectname)
        SaveSetting("AzureClientID", Request.Form("azureclientid"), cn)
        SaveSetting("AzureTenant", Request.Form("azuretenant"), cn)
        SaveSetting("AzureCloud", LCase(Request.Form("azurecloud") & ""), cn)
        Dim sSecret As String = Trim(Request.Form("azureclientsecret") & "")
        If sSecret <> "" Then
            SaveSetting("AzureClientSecret", _Misc.Crypto.EncryptSecure(sSecret), cn)
        End If
        SaveSetting("SSOEnabled", Request.Form("ssoenabled"), cn)
        SaveSetting("SSOFallbackEnabled", Request.Form("ssofallbackenabled"), cn)
        SaveSetting("SSOAutoProvision", Request.Form("ssoautoprovision"), cn)
        SaveSetting("SSOEmailField", Request.Form("ssoemailfield"), cn)
        _Misc.GetProjectSettings(sProjectname, cn, Session)
        _Misc.RecordAction(sProjectname, cn, "Edit Project Settings", "Edited Entra ID / SSO settings", Request, Session)
        cn.Close()

        Response.Clear()
        Response.ContentType = "application/json"
        Response.Write("{""ok"":true}")
        Response.End()
    End Sub

    ''' <summary>
    ''' Removes the key row. On the next load LoadSettings leaves the create button visible, because
    ''' it only hides that button when an apikey row exists.
    ''' </summary>
    Public Sub DeleteAPIKey()
        Dim sSQL As String, cmd, cn
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        _Misc.opendb(cn, sRoot, sProjectname)
        sSQL = "Delete from [_properties] where [property]='apikey'"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()
        cn.Close()
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

    ''' <summary>
    ''' The scheduled sync form of ImportOptions: its five keys, and SyncNextRun emptied so the
    ''' scheduler computes the next run from them.
    ''' </summary>
    Public Sub SaveSyncSchedule()
        ' Form fields are the lower-case forms of the keys, for example "syncschedule". A missing
        ' field is stored as "" (SyncScheduler.SaveProperty does not trim). An empty SyncType
        ' makes CheckProject skip the project. An empty or unknown schedule makes GetNextRunUtc
        ' return Nothing, so no run is set.
        Dim cn As Object = Nothing
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectname As String = Request.Form("projectname")
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        _Misc.opendb(cn, sRoot, sProjectname)
        For Each sKey In {"SyncType", "SyncSchedule", "SyncTime1", "SyncTime2", "SyncDay"}
            SyncScheduler.SaveProperty(cn, sKey, Request.Form(LCase(sKey)) & "")
        Next
        ' An empty SyncNextRun fails CheckProject's parse, so the next tick stores the next
        ' scheduled time instead of running at once. For example, a daily SyncTime1 of "7" saved
        ' at 09:00 local time first runs at 07:00 the next day. An hourly schedule saved at 09:20
        ' UTC first runs at 10:00 UTC.
        SyncScheduler.SaveProperty(cn, "SyncNextRun", "")
        cn.Close()
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

    ''' <summary>The Entra ID settings that TestAzure_Step1 (Test_AzureAuth.aspx) tests.</summary>
    Public Sub SaveAzureSettingsTest()
        Dim sProjectname As String = Request.Form("projectname")
        If Session(sProjectname & "_Permissions").Edit_Side_Menu = False Then
            Response.Clear()
            Response.Write("<p>Access Denied. User must have EditSideMenu permission.</p>")
            Response.End()
            Return
        End If
        ' Values are passed as posted, neither trimmed nor encrypted here, together with the page
        ' itself.
        _Import2.SaveAzureSettings_Test(sProjectname, Request.Form("azureclientid"), Request.Form("azureclientsecret"), Request.Form("azuretenant"), Request.Form("azureusername"),
                                        Request.Form("azurefilter"), Request.Form("azuregroup"), Request.Form("azurenested"), Me, Request.Form("azurecloud"))
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub


End Class
