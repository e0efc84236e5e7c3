Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Web
Imports System.Web.UI
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

Partial Module _Misc

    ''' <summary>
    ''' cn is late-bound, so any connection whose CreateCommand returns a command with
    ''' Parameters.AddWithValue will work.
    ''' </summary>
    Public Sub RecordActionHeadless(ByVal sProjectName As String, ByVal cn As Object, ByVal sAction As String, ByVal sDesc As String)
        ' Like RecordAction but works without a web page context (no cookies/session).
        ' Used for system/automated actions like password resets.
        ' Only logs events that are in the configured Activity Log Events list.

        Dim bLogEvent As Boolean = False

        ' Check if this action is in the configured activity log events
        Dim sActivityLogEvents As String = ""
        ' Any failure reading the setting is swallowed. The list then stays empty, so only actions
        ' forced by IsAlwaysLoggedAction get logged.
        Try
            Dim sql = "SELECT [value] FROM [_Properties] WHERE [property] = @prop"
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@prop", "activitylogevents")
            Dim result = cmd.ExecuteScalar
            cmd.Dispose()
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the value is null.
            ' Both leave the setting empty.
            If Not result Is Nothing AndAlso Not TypeOf result Is DBNull Then
                sActivityLogEvents = "" & result
            End If
        Catch : End Try

        If Trim(sActivityLogEvents) <> "" Then
            Dim aEvents As String() = sActivityLogEvents.Split("|")
            For i As Integer = 0 To aEvents.Length - 1
                ' Empty segments and segments without a colon are skipped, so stray or trailing
                ' pipes are harmless.
                If aEvents(i) <> "" AndAlso aEvents(i).IndexOf(":") > -1 Then
                    ' Mid is 1-based and IndexOf is 0-based, so this takes the text before the
                    ' first colon as the event name. For example, "login:User logged in" has its
                    ' colon at index 5, and Mid(s, 1, 5) gives "login". The match ignores case.
                    If LCase(Mid(aEvents(i), 1, aEvents(i).IndexOf(":"))) = LCase(sAction) Then
                        bLogEvent = True
                        Exit For
                    End If
                End If
            Next
        End If

        ' Force certain actions to always be logged (regulatory/recording required)
        If IsAlwaysLoggedAction(sAction) Then bLogEvent = True

        If bLogEvent Then
            ' Get the currently configured timezone
            Dim timeZone As TimeZoneInfo = TimeZoneInfo.Local
            ' An unknown zone id makes FindSystemTimeZoneById throw. The catch then keeps the
            ' server's local zone.
            Try
                Dim sTimeZone As String = ""
                Dim tzCmd = cn.CreateCommand
                tzCmd.CommandText = "SELECT [value] FROM [_Properties] WHERE [property] = 'timezone'"
                Dim result = tzCmd.ExecuteScalar
                tzCmd.Dispose()
                If Not result Is Nothing AndAlso Not TypeOf result Is DBNull Then
                    sTimeZone = Trim("" & result)
                End If
                If sTimeZone <> "" Then
                    timeZone = TimeZoneInfo.FindSystemTimeZoneById(sTimeZone)
                End If
            Catch : End Try

            Dim sID As String = GetUniqueID()

            ' Errors from this insert are not caught and reach the caller.
            Dim sql = "INSERT INTO [_ActivityLog] ([id],[time],[user],[IP Address],[action],[description]) VALUES (@id, @time, @username, @ipaddress, @action, @desc)"
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@id", sID)
            ' The time is stored as text in the configured zone. For example, 13:05:00 UTC in a
            ' UTC+02:00 zone is written as 15:05:00. This yyyy-MM-dd HH:mm:ss layout sorts
            ' correctly as a string.
            cmd.Parameters.AddWithValue("@time", TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, timeZone).ToString("yyyy-MM-dd HH:mm:ss"))
            cmd.Parameters.AddWithValue("@username", "System")
            cmd.Parameters.AddWithValue("@ipaddress", "Local")
            cmd.Parameters.AddWithValue("@action", sAction)
            cmd.Parameters.AddWithValue("@desc", sDesc)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If
    End Sub

    Public Sub RecordAPIAction(ByVal sProjectName As String, ByVal cn As Object, ByVal sAction As String, ByVal sDesc As String, ByVal request As System.Web.HttpRequest)
        ' Record actions in v2/v3 of the API
        ' At present all API v2/v3 connections are Admin-priviledge connections

        Dim sUserName As String = "API:admin"

        ' The configured timezone, or the server's when none is set or it is unknown
        Dim timeZone As TimeZoneInfo = SyncScheduler.GetSyncTimeZone(cn)

        Dim sID As String = GetUniqueID()

        Dim sql = "INSERT INTO [_ActivityLog] ([id],[time],[user],[action],[description]) VALUES (@id, @time, @username, @action, @desc)"
        Dim cmd = cn.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@id", sID)
        cmd.Parameters.AddWithValue("@time", TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, timeZone).ToString("yyyy-MM-dd HH:mm:ss"))
        cmd.Parameters.AddWithValue("@username", sUserName)
        cmd.Parameters.AddWithValue("@action", sAction)
        cmd.Parameters.AddWithValue("@desc", sDesc)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    Public Function SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal SMTPServer As String,
                              ByVal SMTPUserName As String, ByVal SMTPPassword As String, ByVal SMTPEnableSSL As String, ByVal SMTPPort As String) As String

        ' Any runtime error jumps to Error_Handler, so this function returns a message instead of
        ' throwing. Callers treat only "" as success.
        On Error GoTo Error_Handler

        Dim smtp As New SmtpClient(SMTPServer)
        If SMTPUserName <> "" And SMTPPassword <> "" Then
            smtp.Credentials = New System.Net.NetworkCredential(SMTPUserName, SMTPPassword)
        End If
        If UCase(SMTPEnableSSL) = "TRUE" Then
            smtp.EnableSsl = True
        End If
        smtp.DeliveryMethod = SmtpDeliveryMethod.Network
        If SMTPPort <> "" Then
            ' The port is converted from text implicitly. A non-numeric value raises an error that
            ' the handler turns into a message.
            smtp.Port = SMTPPort
        End If

        If SMTPServer = "" Then
            smtp.Dispose()
            Return "SMTP Server field cannot be blank"
        End If

        If Trim(sTo) = "" Then
            smtp.Dispose()
            Return "Error: To field cannot be blank"
        End If

        If Trim(sFrom) = "" Then
            ' When no sender is given, the recipient address is also used as the sender.
            sFrom = sTo
        End If

        sFrom = Trim(sFrom)
        sTo = Trim(sTo)

        Dim mailMessage As New MailMessage
        mailMessage.[To].Add(sTo)
        mailMessage.From = New MailAddress(sFrom)
        mailMessage.Subject = sSubject
        mailMessage.IsBodyHtml = True
        mailMessage.Body = sBody
        smtp.Send(mailMessage)
        mailMessage.Dispose()
        smtp.Dispose()

        Return ""

Error_Handler:
        If mailMessage IsNot Nothing Then mailMessage.Dispose()
        If smtp IsNot Nothing Then smtp.Dispose()
        ' Error 5 adds the inner exception's message and a settings hint. The hint includes HTML
        ' line breaks, so this text is meant for display on a page.
        If Err.Number = 5 Then
            Dim sError = "Error: " & Err.GetException.Message.ToString
            If Not IsNothing(Err.GetException.InnerException) Then sError = sError & " " & Err.GetException.InnerException.Message
            Return sError & "<br/><br/>Confirm that the server name, username, password and port are correct."
        Else
            Return "Error: " & Err.Description & " (" & Err.Number & ")."
        End If

    End Function

    Public Function SendEmailViaProvider(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal settings As ProjectSettings) As String
        ' Routes email sending based on the configured email provider.
        Try
            ' The provider name ignores case and surrounding spaces. A blank or unrecognised value
            ' falls through to SMTP.
            Dim provider As String = LCase(Trim(settings.emailprovider & ""))
            If provider = "" Then provider = "smtp"

            If provider = "sendgrid" Then
                Dim apiKey As String = settings.emailapikey & ""
                If apiKey <> "" Then
                    Try
                        ' If decryption throws, the stored value is used unchanged.
                        apiKey = Crypto.DecryptSecure(apiKey)
                    Catch
                    End Try
                End If
                If Trim(apiKey) = "" Then
                    Return "Error: SendGrid API key is not configured"
                End If
                Return SendEmailViaSendGrid(sTo, sFrom, sSubject, sBody, apiKey)
            ElseIf provider = "mailgun" Then
                Dim apiKey As String = settings.emailapikey & ""
                If apiKey <> "" Then
                    Try
                        apiKey = Crypto.DecryptSecure(apiKey)
                    Catch
                    End Try
                End If
                If Trim(apiKey) = "" Then
                    Return "Error: Mailgun API key is not configured"
                End If
                Dim domain As String = Trim(settings.emaildomain & "")
                If domain = "" Then
                    Return "Error: Mailgun domain is not configured"
                End If
                Return SendEmailViaMailgun(sTo, sFrom, sSubject, sBody, apiKey, domain)
            Else
                ' Default: SMTP
                Dim smtpPassword As String = settings.smtppassword & ""
                If smtpPassword <> "" Then
                    Try
                        ' If decryption throws, the stored password is used unchanged.
                        smtpPassword = Crypto.DecryptSecure(smtpPassword)
                    Catch
                    End Try
                End If
                Return SendEmail(sTo, sFrom, sSubject, sBody,
                    settings.smtpserver & "", settings.smtpusername & "", smtpPassword,
                    settings.smtpenablessl & "", settings.smtpport & "")
            End If
        Catch ex As Exception
            ' This catch means the function always returns a string and never throws. "" means the
            ' message was sent.
            Return "Error: " & ex.Message
        End Try
    End Function

    Public Function SendEmailViaSendGrid(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal sApiKey As String) As String
        ' Send an email via the SendGrid v3 Web API.
        ' Returns "" on success or an error message string on failure.
        Try
            ' Ensure TLS 1.2 is used (SendGrid requirement). Setting this property on
            ' every call is harmless once set, but applying it here guarantees correctness.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            ' Create the http request helper
            Using client As New HttpClient

                ' Set authorization
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", sApiKey)

                ' Add body and subject line to the request. Special characters must be escaped
                ' as they can break the json request format.
                Dim sjsoncontent As String = sBody
                ' Order matters here. For a"b, escaping backslashes first gives a\"b. Escaping
                ' quotes first would give a\\"b, and that quote would end the JSON string.
                sjsoncontent = sjsoncontent.Replace("\", "\\")       ' Escape backslashes first
                sjsoncontent = sjsoncontent.Replace("""", "\""")     ' Escape double-quote characters
                ' Carriage returns are dropped before line feeds are escaped, so a CRLF pair
                ' becomes a single \n and a lone CR is lost.
                sjsoncontent = sjsoncontent.Replace(vbCr, "")        ' Remove carriage-return
                sjsoncontent = sjsoncontent.Replace(vbLf, "\n")      ' Escape line-feed
                sjsoncontent = sjsoncontent.Replace(vbTab, "\t")     ' Escape tab

                Dim subject As String = sSubject
                subject = subject.Replace("\", "\\")                 ' Escape backslashes first
                subject = subject.Replace("""", "\""")               ' Escape double-quote characters

                ' Build the SendGrid v3 JSON payload
                Dim sJson As String
                ' The payload names one recipient and one sender, and sends the body as text/html.
                sJson = "{""personalizations"":[{""to"":[{""email"":""" & Trim(sTo) & """}]}],"
                sJson = sJson & """from"":{""email"":""" & Trim(sFrom) & ""","
                sJson = sJson & """subject"":""" & subject & ""","
                sJson = sJson & """content"":[{""type"":""text/html"",""value"":""" & sjsoncontent & """}]}"

                ' Build the request content
                Dim request As StringContent =
                    New StringContent(sJson, Encoding.UTF8, "application/json")

                ' Send the request
                Dim response As HttpResponseMessage =
                    client.PostAsync("https://api.sendgrid.com/v3/mail/send", request).Result

                ' SendGrid returns 202 Accepted with no content on success
                If response.IsSuccessStatusCode Then
                    Return ""
                Else
                    Dim sError As String = response.Content.ReadAsStringAsync().Result
                    ' CInt gives the numeric status, such as 401. It is shown together with
                    ' SendGrid's response body.
                    Return "SendGrid Error (" & CInt(response.StatusCode) & "): " & sError
                End If

            End Using

        Catch ex As Exception
            Return "SendGrid Error: " & ex.Message
        End Try
    End Function

    Public Function SendEmailViaMailgun(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal sApiKey As String, ByVal sDomain As String) As String
        ' Send an email via the Mailgun Web API.
        ' Returns "" on success or an error message string on failure.
        Try
            ' Ensure TLS 1.2 is used (Mailgun requirement)
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            ' A new client is created and disposed on every send, so no headers carry over between
            ' calls.
            Using client As New HttpClient
                ' Mailgun uses Basic authentication with "api" as the username
                Dim credentials As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("api:" & sApiKey))
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credentials)

                ' Build form-encoded content (Mailgun uses form parameters, not JSON)
                Dim formContent As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                    {"from", Trim(sFrom)},
                    {"to", Trim(sTo)},
                    {"subject", sSubject},
                    {"html", sBody}
                })

                ' Send the request to the domain's messages endpoint
                Dim response As HttpResponseMessage =
                    client.PostAsync("https://api.mailgun.net/v3/" & sDomain & "/messages", formContent).Result

                ' Mailgun returns 200 OK on success
                If response.IsSuccessStatusCode Then
                    Return ""
                Else
                    Dim sError As String = response.Content.ReadAsStringAsync().Result
                    ' The status code and response body are returned so the caller can show why
                    ' Mailgun rejected the message.
                    Return "Mailgun Error (" & CInt(response.StatusCode) & "): " & sError
                End If

            End Using

        Catch ex As Exception
            Return "Mailgun Error: " & ex.Message
        End Try
    End Function

    Public Sub SendBookingNotification(ByVal sProjectName As String, ByVal cn As Object, ByVal page As Page, ByVal jsonObj As Object)
        ' A backslash is appended so the overload receives the application root as a directory
        ' path ending in a separator.
        SendBookingNotification(sProjectName, cn, page.Session, page.Request, page.Server.MapPath("~") & "\", jsonObj)
    End Sub

End Module
