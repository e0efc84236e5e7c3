Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO 'for TextWriter
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports Newtonsoft.Json


Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds an HTML fragment for a record's Teams presence: a status row with a colored dot and a
    ''' label and, only when an email address is found, Chat, Call and Video links into Teams. The
    ''' reader is late-bound, so each column read sits in its own Try, and a missing column just
    ''' leaves the default in place. The presence value drives the color and the label through two
    ''' separate Select Case blocks. sCloud changes only the base URL of the links.
    ''' </summary>
    Public Function GetTeamsPresenceSection(ByVal MyReader As Object, Optional ByVal sCloud As String = "") As String
        ' Returns pre-built HTML string for Teams presence status and action buttons
        ' sCloud determines the base Teams URL ("" = commercial, "usgov" = government cloud)

        Dim html As String = ""
        Dim sPresence As String = ""
        Dim sEmail As String = ""
        ' Any sCloud other than exactly "usgov" (the comparison is case-sensitive) keeps the
        ' commercial base.
        Dim sTeamsBase As String = "https://teams.microsoft.com"
        If sCloud = "usgov" Then sTeamsBase = "https://gov.teams.microsoft.us"

        Try
            ' Concatenating with an empty string turns a null column into an empty string, so a
            ' null column and a missing column both reach the fallback below.
            sPresence = "" & MyReader.Item("sys_presence")
        Catch
            ' Column may not exist
        End Try

        ' The fallback matches no Case in either Select. It therefore renders as a gray dot
        ' labeled Unknown, which is Offline's color but not Offline's label.
        If sPresence = "" Then sPresence = "PresenceUnknown"

        ' Find the first field holding an email address
        Dim aEmailFields() As String = {"email", "mail", "userprincipalname", "username", "e-mail", "emailaddress", "work email"}
        For Each sEmailField As String In aEmailFields
            Try
                ' A column missing from the reader throws here, and the Catch moves on to the next
                ' name.
                Dim sTempEmail As String = "" & MyReader.Item(sEmailField)
                If sTempEmail <> "" AndAlso sTempEmail.Contains("@") Then
                    sEmail = sTempEmail
                    Exit For
                End If
            Catch
                'ignore
            End Try
        Next

        ' Map presence value to display color and label
        Dim sColor As String
        ' Matching is exact and case-sensitive, so a lowercase "available" falls through to gray.
        Select Case sPresence
            Case "Available", "AvailableIdle"
                sColor = "#2ecc71"  ' Green
            Case "Busy", "BusyIdle", "DoNotDisturb"
                sColor = "#e74c3c"  ' Red
            Case "Away", "BeRightBack"
                sColor = "#f39c12"  ' Yellow/Amber
            Case Else
                sColor = "#95a5a6"  ' Slate/Gray for unknown/offline
        End Select

        Dim sLabel As String
        Select Case sPresence
            Case "Available" : sLabel = "Available"
            Case "AvailableIdle" : sLabel = "Available (Idle)"
            Case "Busy" : sLabel = "Busy"
            Case "BusyIdle" : sLabel = "Busy (Idle)"
            Case "DoNotDisturb" : sLabel = "Do Not Disturb"
            Case "Away" : sLabel = "Away"
            Case "BeRightBack" : sLabel = "Be Right Back"
            Case "Offline" : sLabel = "Offline"
            Case Else : sLabel = "Unknown"
        End Select

        ' Build the fieldrow HTML
        html &= "<div class=""fieldrow"" style=""border-bottom:1px solid #3D4450;"">"
        html &= "<div class=""fldLabel"">TEAMS STATUS</div>"
        html &= "<div class=""fldValue"" style=""display:flex;align-items:center;gap:8px;"">"
        ' sColor is always one of the four literals above, and it is placed straight into the
        ' inline style.
        html &= "<span style=""display:inline-block;width:10px;height:10px;border-radius:50%;background:" & sColor & ";flex-shrink:0;""></span>"
        html &= "<span>" & sLabel & "</span>"
        html &= "</div></div>"

        ' Action buttons — only render if we have a valid email for deep links
        If sEmail <> "" Then
            Dim sEncodedEmail As String = System.Web.HttpUtility.UrlEncode(sEmail)
            html &= "<div style=""display:flex;gap:8px;padding:10px var(--sm-space-lg, 15px);"">"

            ' Chat button (IM icon)
            html &= "<a href=""" & sTeamsBase & "/l/chat/0/0?users=" & sEncodedEmail & """ target=""_blank"" "
            html &= "class=""sm-teams-btn"" title=""Chat in Teams"">"
            html &= "<svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M21 15a2 2 0 0 1-2 2H7l-4 4V5a2 2 0 0 1 2-2h14a2 2 0 0 1 2 2z""/></svg>"
            html &= "<span>Chat</span></a>"

            ' Audio call button (phone icon)
            html &= "<a href=""" & sTeamsBase & "/l/call/0/0?users=" & sEncodedEmail & """ target=""_blank"" "
            html &= "class=""sm-teams-btn"" title=""Call in Teams"">"
            html &= "<svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M22 16.92v3a2 2 0 0 1-2.18 2 19.79 19.79 0 0 1-8.63-3.07 19.5 19.5 0 0 1-6-6 19.79 19.79 0 0 1-3.07-8.67A2 2 0 0 1 4.11 2h3a2 2 0 0 1 2 1.72c.127.96.361 1.903.7 2.81a2 2 0 0 1-.45 2.11L8.09 9.91a16 16 0 0 0 6 6l1.27-1.27a2 2 0 0 1 2.11-.45c.907.339 1.85.573 2.81.7A2 2 0 0 1 22 16.92z""/></svg>"
            html &= "<span>Call</span></a>"

            ' Video call button (camera icon)
            html &= "<a href=""" & sTeamsBase & "/l/call/0/0?users=" & sEncodedEmail & "&withVideo=true"" target=""_blank"" "
            ' The video link reuses the call path and only adds withVideo=true to the query.
            html &= "class=""sm-teams-btn"" title=""Video call in Teams"">"
            html &= "<svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><polygon points=""23 7 16 12 23 17 23 7""/><rect x=""1"" y=""5"" width=""15"" height=""14"" rx=""2"" ry=""2""/></svg>"
            html &= "<span>Video</span></a>"

            html &= "</div>"
        End If

        ' With no email the result holds only the status row, so it is never empty.
        Return html
    End Function

End Class
