' Serves AJAX requests for a page by checking URL-hash page types and IDs, building the profile or
' login HTML for the page header, saving the side-menu contents JSON, and adding branch records.
' ValidateURLHash, GetLoginProfileHTML and their helpers use a connection the caller has already
' opened and leave it open. SaveContents and AddBranchRecord read the project name from the posted
' form, open their own connection and close it. Both then end the response with an empty body. The
' profile HTML reads the permissions object that GetUserPermissions stores in the session, so that
' call must come first.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.DirectoryServices.AccountManagement
Imports System.Web.SessionState
Imports DPARKTOOLS
Imports System.Data.SqlClient
Imports System.Net.Mime.MediaTypeNames
Imports PdfiumViewer
Imports System.Web.Http.Results
Imports System.Web.UI.HtmlControls

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string when the hash is acceptable, or a short error message when it is
    ''' not. Checks run in two stages: first against the menu contents JSON visible to sGroupID,
    ''' then, for types that name a record, a lookup for one matching row. For example, type "floor"
    ''' with ID "12" must find the key "floor_12" in the contents and then a [_Floors] row whose
    ''' floor_id is 12.
    ''' </summary>
    Function ValidateURLHash(sRootPath As String, sProjectName As String, sHashPageType As String, sHashPageID As String, cn As Object, sGroupID As String) As String
        ValidateURLHash = ""
        ' An empty type and an empty ID mean no page was asked for, so there is nothing to check.
        If sHashPageType = "" And sHashPageID = "" Then
            Exit Function
        ElseIf LCase(sHashPageType) = "booking" And sHashPageID = "-1" Then
            'this is just a booking, not a valid hash.
            Exit Function
        ElseIf LCase(sHashPageType) = "booking" Then
            ' Only the first four characters are compared, ignoring case, so both "desk7" and
            ' "Desk7" end the check here.
            If Left(sHashPageID, 4).ToLower = "desk" Then
                'assume this is a booking with a deskid (pinned desk), exit
                Exit Function
            End If
        End If
        ' A search skips both the contents check and the record lookup.
        If LCase(sHashPageType) = "search" Then
            'This is a general search. We don't care about the search text; contents match is optional for searching.
            'Just allow it through.
            Exit Function
        Else
            'This is called from pagecontents.aspx, so we already have a check if the item exists in the menu.
            'The only watch out here is if they manually enter the URL hash for a report name/ID or asset name/ID that does not exists.
            Dim sContents As String = ""
            ' The full contents are fetched and then filtered to what the group may see. As a
            ' result, a hash for a hidden item fails the key searches below.
            sContents = _Contents.GetContentsJSON(cn)
            sContents = _Contents.GetContentsJSON_NoHidden(sContents, sGroupID, cn)
            ' A ".rpt" report whose ID contains "admin reports" in any case only needs the admin
            ' reports tool entry in the filtered menu. No per-report key is needed, and the lookup
            ' stage later skips ".rpt" reports.
            If LCase(sHashPageType) = "report" And Right(LCase(sHashPageID), 4) = ".rpt" And InStr(sHashPageID, "admin reports", vbTextCompare) > 0 Then
                If sContents.IndexOf("key" & Chr(34) & ":" & Chr(34) & "tool_adminreports" & Chr(34)) = -1 Then
                    Return "Report error."
                End If
            ElseIf LCase(sHashPageType) = "report" And Right(LCase(sHashPageID), 4) = ".rpt" And InStr(sHashPageID, "user reports", vbTextCompare) > 0 Then
                If sContents.IndexOf("key" & Chr(34) & ":" & Chr(34) & "tool_userreports" & Chr(34)) = -1 Then
                    Return "Report error."
                End If
            ElseIf LCase(sHashPageType) = "map" Or LCase(sHashPageType) = "report" Or LCase(sHashPageType) = "list" Or LCase(sHashPageType) = "floor" Then
                ' The search text is "key":"<type>_<id>" with the type in the case it arrived in,
                ' and IndexOf compares case-sensitively. If the key matches, these four types go
                ' on to the record lookup.
                If sContents.IndexOf("key" & Chr(34) & ":" & Chr(34) & sHashPageType & "_" & sHashPageID & Chr(34)) = -1 Then
                    Return sHashPageType & " error."
                End If
            ElseIf LCase(sHashPageType) = "office" Or LCase(sHashPageType) = "branch" Or LCase(sHashPageType) = "folder" Then
                ' Office, branch and folder are checked only against the menu key, because the
                ' Exit Function below skips the lookup.
                If sContents.IndexOf("key" & Chr(34) & ":" & Chr(34) & sHashPageType & "_" & sHashPageID & Chr(34)) = -1 Then
                    Return "Invalid URL Hash"
                End If
                Exit Function
            ElseIf LCase(sHashPageType) = "import" Or LCase(sHashPageType) = "sync" Then
                ' Import and sync IDs are accepted on their prefix alone, ignoring case. For
                ' example, "empcsv_2" passes, and so does any ID that starts with "ad".
                If LCase(Left(sHashPageID, 6)) <> "empcsv" And
                            LCase(Left(sHashPageID, 8)) <> "assetcsv" And
                            LCase(Left(sHashPageID, 7)) <> "deskcsv" And
                            LCase(Left(sHashPageID, 2)) <> "ad" And
                            LCase(Left(sHashPageID, 7)) <> "azuread" Then
                    Return "Invalid import type."
                End If
                Exit Function
            End If
        End If

        ' ".rpt" reports are files that passed the menu check above and have no table row.
        If LCase(sHashPageType) = "report" And Right(LCase(sHashPageID), 4) = ".rpt" Then
            'standard report, no record to lookup.
        Else
            Dim sSQL As String
            ' Each remaining type maps to one table and key column. Report and list share
            ' [_Reports], and floor and map share [_Floors]. Booking IDs that reach this point are
            ' neither "-1" nor prefixed with "desk".
            If LCase(sHashPageType) = "report" Then
                sSQL = "Select * from [_Reports] WHERE [id] = @id"
            ElseIf LCase(sHashPageType) = "floor" Then
                sSQL = "Select * from [_Floors] WHERE [floor_id] = @id"
            ElseIf LCase(sHashPageType) = "list" Then
                sSQL = "Select * from [_Reports] WHERE [id] = @id"
            ElseIf LCase(sHashPageType) = "map" Then
                sSQL = "Select * from [_Floors] WHERE [floor_id] = @id"
            ElseIf LCase(sHashPageType) = "booking" Or LCase(sHashPageType) = "bookingpanel" Then
                sSQL = "Select * from [_Bookings] WHERE [booking_id] = @id"
            ElseIf LCase(sHashPageType) = "asset" Or LCase(sHashPageType) = "assetpanel" Then
                sSQL = "Select * from [_Assets] WHERE [asset_id] = @id"
            ElseIf LCase(sHashPageType) = "request" Then
                sSQL = "Select * from [_ServiceRequests] WHERE [request_id] = @id"
            ElseIf LCase(sHashPageType) = "username" Then
                ' Username is the only lookup that appends the collation clause returned by
                ' _Misc.CollateNoCase for this connection.
                sSQL = "Select * from [_Employees] WHERE [username] = @id" & _Misc.CollateNoCase(cn)
            ElseIf LCase(sHashPageType) = "deskname" Then
                sSQL = "Select * from [_Desks] WHERE [deskname] = @id"
            ElseIf LCase(sHashPageType) = "desk" Or LCase(sHashPageType) = "deskpanel" Then
                sSQL = "Select * from [_Desks] WHERE [desk_id] = @id"
            ElseIf LCase(sHashPageType) = "emp" Or LCase(sHashPageType) = "panel" Then
                sSQL = "Select * from [_Employees] WHERE [id] = @id"
            Else
                'invalid URL hash
                Return "Invalid URL Hash"
            End If

            Dim cmd As Object
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            ' The ID is always bound as a parameter rather than placed in the SQL text.
            cmd.Parameters.AddWithValue("@id", sHashPageID)
            Dim rst As Object = cmd.ExecuteReader
            ' Only whether a row exists matters; no column of the row is read.
            If rst.Read = False Then
                ValidateURLHash = sHashPageType & " record not found."
            End If
            ' The reader is closed before the command is disposed, and cn stays open for the
            ' caller.
            rst.Close()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Windows authentication is tried first. If _Startup.ValidLogin accepts that user, permissions
    ''' are loaded into the session and the cookie path is never reached. Otherwise the
    ''' project-prefixed username and token cookies go to ValidLoginByToken. Any failure, or the
    ''' public account, ends with the login link.
    ''' </summary>
    Function GetLoginProfileHTML(sRootPath As String, sProjectName As String, cn As Object) As String
        'check for windows authentication
        Dim sUsername As String = ""
        Dim sToken As String = ""
        Dim sLoggedInUser As String = ""
        Dim sUsername_ID As String = ""

        Dim sWindowsAuthUser As String
        ' An empty result means there is no Windows-authenticated user, so the cookie path below
        ' decides.
        sWindowsAuthUser = GetWindowsAuthUser(Page, cn)
        If sWindowsAuthUser <> "" Then
            'login with windows auth valid user
            If _Startup.ValidLogin(sProjectName, sWindowsAuthUser, sLoggedInUser, sUsername_ID, "", Page, cn) Then
                _Misc.GetUserPermissions(sProjectName, cn, Session)
                GetLoginProfileHTML = GetProfile_ProfileName(sRootPath, sProjectName, sUsername_ID, sLoggedInUser, sWindowsAuthUser, cn)
                Exit Function
            End If
        End If

        ' A missing cookie leaves its value as an empty string, and that empty value is still
        ' passed to the token check.
        If Not IsNothing(Request.Cookies(sProjectName & "_obbelia_username")) Then
            sUsername = Request.Cookies(sProjectName & "_obbelia_username").Value
        End If
        If Not IsNothing(Request.Cookies(sProjectName & "_obbelia_token")) Then
            sToken = Request.Cookies(sProjectName & "_obbelia_token").Value
        End If

        If _Startup.ValidLoginByToken(sProjectName, sUsername, sToken, Page, cn, sUsername_ID, sLoggedInUser) Then
            _Misc.GetUserPermissions(sProjectName, cn, Session)
        Else
            ' Clearing the username makes the test below return the login link even when the
            ' cookie held a name.
            sUsername = ""
        End If

        ' The "public" account is treated as not logged in, whatever its case.
        If LCase(sUsername) = "public" Or sUsername = "" Then
            GetLoginProfileHTML = GetProfile_LoginLink(cn)
        Else
            GetLoginProfileHTML = GetProfile_ProfileName(sRootPath, sProjectName, sUsername_ID, sLoggedInUser, sUsername, cn)
        End If
    End Function

    ''' <summary>
    ''' Returns one HTML string with the profile icon, a hidden notification badge and a hidden
    ''' notification panel. Client-side functions named in the onclick handlers show the panel and
    ''' fill it. Session(sProjectname &amp; "_Permissions") must already hold the permissions
    ''' object, because its members are read directly.
    ''' </summary>
    Function GetProfile_ProfileName(sRootpath As String, sProjectname As String, sUsername_ID As String, sFullName As String, sUserName As String, cn As Object) As String
        Dim sTextToDisplay As String = ""
        Dim sButtonExtra As String = "false"
        Dim sUserOfWindowsAuth As String = ""
        Dim sProfilePicPath As String

        sUserOfWindowsAuth = Page.User.Identity.Name

        'remove domain name if it exists
        If InStr(sUserOfWindowsAuth, "\") > 0 Then
            sUserOfWindowsAuth = Mid(sUserOfWindowsAuth, InStr(sUserOfWindowsAuth, "\") + 1)
        End If

        'find profile pic
        If System.IO.File.Exists(sRootpath & sProjectname & "\images\" & sUsername_ID & ".jpg") Then
            sProfilePicPath = "images/" & sUsername_ID & ".jpg"
        Else
            sProfilePicPath = "../_engine/images/defaultprofilepic.png" 'default icon
        End If

        ' showeditbutton becomes "true" when any one of the three manage permissions is set.
        If Session(sProjectname & "_Permissions").Manage_Employees = True Or
            Session(sProjectname & "_Permissions").Manage_Desks = True Or
            Session(sProjectname & "_Permissions").Manage_Assets = True Then
            sButtonExtra = "true"
        End If

        ' The wrapper is positioned relatively so that elements inside it can be placed against
        ' the icon.
        sTextToDisplay &= "<div id=""divProfileIconWrapper"" style=""display:inline-block;position:relative;"">"

        'Info about this user profile. Used to create the div above the icon on hover.
        sTextToDisplay &= "<img id=""imgProfileIcon"" src=""" & sProfilePicPath & """ onclick=""ToggleNotificationPanel(event)"" title=""" & HttpUtility.HtmlAttributeEncode(sFullName) & """ showeditbutton=""" & sButtonExtra & """ />"
        'Unread notification counter
        sTextToDisplay &= "<span id=""spnNotificationBadge"" class=""NotificationBadge"" style=""display:none;""></span>"

        sTextToDisplay &= "</div>" 'end divProfileIconWrapper div

        'Notification panel (hidden by default, click the icon to toggle)
        sTextToDisplay &= "<div id=""divNotificationPanel"" class=""NotificationPanel"" style=""display:none;"">"
        'Header bar: Title, Mark All Read, and Clear All actions, plus an X close button
        sTextToDisplay &= "<div class=""NotificationPanel_Header"">"
        sTextToDisplay &= "<span class=""NotificationPanel_Title"">Notifications</span>"
        sTextToDisplay &= "<span class=""NotificationPanel_Actions"">"
        sTextToDisplay &= "<a href=""javascript:void(0)"" onclick=""MarkAllNotificationsRead()"" class=""NotificationPanel_MarkRead"">Mark All Read</a>"
        sTextToDisplay &= "<a href=""javascript:void(0)"" onclick=""ClearAllNotifications()"" class=""NotificationPanel_MarkRead"">Clear All</a>"
        sTextToDisplay &= "<span class=""NotificationPanel_Close"" onclick=""document.getElementById('divNotificationPanel').style.display='none'"">&#x2715;</span>"
        sTextToDisplay &= "</span>"
        sTextToDisplay &= "</div>"
        'User info: profile picture, full name, and username
        sTextToDisplay &= "<div class=""NotificationPanel_User"">"
        sTextToDisplay &= "<img src=""" & sProfilePicPath & """ class=""NotificationPanel_UserPic"" />"
        ' Names placed in element text are HTML-encoded, while the full name in the title
        ' attribute above is attribute-encoded.
        sTextToDisplay &= "<div><div class=""NotificationPanel_UserName"">" & HttpUtility.HtmlEncode(sFullName) & "</div>"
        sTextToDisplay &= "<div class=""NotificationPanel_UserLogin"">" & HttpUtility.HtmlEncode(sUserName) & "</div></div>"
        sTextToDisplay &= "</div>" 'end divUser info
        'Notification list container, notifications are loaded here dynamically by JS
        sTextToDisplay &= "<div id=""divNotificationList"" class=""NotificationPanel_List""></div>"
        'Footer with Edit Profile and Logout links
        sTextToDisplay &= "<div class=""NotificationPanel_Footer"">"
        ' The Edit Profile link, and the separator after it, appear only when at least one field
        ' is flagged for profile editing.
        If ProfileFieldsExist(cn) Then
            sTextToDisplay &= "<a href=""javascript:void(0)"" onclick=""document.getElementById('divNotificationPanel').style.display='none';ShowEditProfileForm('" & sUsername_ID & "')"">Edit Profile</a>"
            sTextToDisplay &= "<span style=""color:#555D6B;margin:0 8px;"">|</span>"
        End If
        sTextToDisplay &= "<a href=""javascript:void(0)"" onclick=""document.getElementById('divNotificationPanel').style.display='none';Logout()"">Logout</a>"
        sTextToDisplay &= "</div>" 'end NotificationPanel_Footer
        sTextToDisplay &= "</div>" 'end divNotificationPanel

        Return sTextToDisplay
    End Function

    ''' <summary>
    ''' Returns True as soon as one [_FieldProperties] row has EditProfile set to 'true' or 1; only
    ''' the first row is read. The caller's connection is left open.
    ''' </summary>
    Function ProfileFieldsExist(cn As Object) As Boolean
        Dim sSQL As String
        sSQL = "Select * from [_FieldProperties] where EditProfile = 'true' OR EditProfile = 1"

        Dim cmd As Object
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        Dim rst As Object = cmd.ExecuteReader
        If rst.Read = True Then
            ProfileFieldsExist = True
        Else
            ProfileFieldsExist = False
        End If
        rst.Close()

        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The login button is always rendered. The warning box with a demo admin login link is added
    ''' only when CheckDemoPasswords sets bAdminDemoPWCheck to False.
    ''' </summary>
    Function GetProfile_LoginLink(cn As Object) As String
        Dim sTextToDisplay As String = ""

        sTextToDisplay &= "<div id=""divLoginButton"" onclick=""ShowLogin()"">Login</div>"

        'Show warning if no password is set for "admin" demo user
        Dim bAdminDemoPWCheck As Boolean, bPublicDemoPWCheck As Boolean
        _Startup.CheckDemoPasswords(cn, bAdminDemoPWCheck, bPublicDemoPWCheck)
        If bAdminDemoPWCheck = False Then
            sTextToDisplay &= "<div id=""divLoginAsAdmin"">"
            sTextToDisplay &= "<div class=""LoginAsAdmin_close"" onclick=""document.getElementById('divLoginAsAdmin').style.display='none';"">&#x2715;</div>"
            sTextToDisplay &= "<svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#e74c3c"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""vertical-align:middle;margin-right:4px;"">" &
                "<path d=""M10.29 3.86L1.82 18a2 2 0 0 0 1.71 3h16.94a2 2 0 0 0 1.71-3L13.71 3.86a2 2 0 0 0-3.42 0z""/>" &
                "<line x1=""12"" y1=""9"" x2=""12"" y2=""13""/>" &
                "<line x1=""12"" y1=""17"" x2=""12.01"" y2=""17""/>" &
                "</svg>"
            sTextToDisplay &= "No admin password set. "
            sTextToDisplay &= "<span class=""LoginAsAdmin_link"" onclick=""DemoLogin('admin')"">Login as Admin</span>"
            sTextToDisplay &= " to assign one."
            sTextToDisplay &= "</div>"
        End If

        Return sTextToDisplay
    End Function

    ''' <summary>
    ''' Stores the posted menu contents JSON in the [_contents] row named 'contents'. Without the
    ''' edit_side_menu permission, or when GetLockMsg returns any message, it exits before the
    ''' database is opened and writes no response of its own.
    ''' </summary>
    Sub SaveContents()
        Dim jsonSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim cn, cmd As Object
        Dim sSQL As String
        Dim sProjectName As String = Request.Form("projectname")

        If RequirePermission(sProjectName, "edit_side_menu") = False Then
            'user does not have permission
            Exit Sub
        End If

        Dim sRootPath As String = GetRoot_FromEngine(Request)
        If GetLockMsg(sRootPath, sProjectName) <> "" Then
            Exit Sub
        End If

        Dim sContents As String
        ' The field is read without request validation so that the JSON is not rejected for
        ' holding markup-like text.
        sContents = Request.Unvalidated.Form("contentsjson") 'bypass validation
        ' The value arrives URL-encoded and is decoded once here; for example, "%7B" becomes "{".
        sContents = System.Web.HttpUtility.UrlDecode(sContents)

        'save contents to _contents table
        Call _Misc.opendb(cn, sRootPath, sProjectName)

        ' This is an update only: if no row named 'contents' exists, nothing is saved and no error
        ' is raised.
        sSQL = "UPDATE [_contents] SET "
        sSQL &= "[value] = @value"
        sSQL &= " WHERE [name] = 'contents'"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@value", sContents)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing
        cn.Close()

        ' Response.End stops the rest of page processing once the empty body is written.
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

    ''' <summary>
    ''' Adds a branch as one [_ASSETS] row with category 'branch'. A name that is blank after
    ''' trimming, or an empty ID, returns without opening the database or writing a response.
    ''' </summary>
    Sub AddBranchRecord(sBranchID As String, sBranchName As String, sFloorID As String)
        Dim sSQL As String
        Dim cn, cmd As Object
        Dim sRootPath As String = GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        If Trim(sBranchName) = "" Or sBranchID = "" Then
            Exit Sub
        End If

        ' Every branch created here gets these same fixed coordinates.
        Dim dLat As Double = 58.348291
        Dim dLong As Double = -91.837468

        Call _Misc.opendb(cn, sRootPath, sProjectName)
        Try
        ' The 'auto' values for employee count and floors are written only when both columns exist
        ' in _assets; otherwise the six-column insert is used.
        If FieldExists("employee count", "_assets", cn) = True And FieldExists("floors", "_assets", cn) = True Then
            ' INSERT with SELECT of literal parameters inserts exactly one row.
            sSQL = "INSERT INTO [_ASSETS] ([asset_id],[name],[category],[floor_id],[latitude],[longitude],[employee count],[floors]) SELECT @branchid, @name, 'branch', @floorid, @latitude, @longitude, 'auto', 'auto'"
        Else
            sSQL = "INSERT INTO [_ASSETS] ([asset_id],[name],[category],[floor_id],[latitude],[longitude]) SELECT @branchid, @name, 'branch', @floorid, @latitude, @longitude"
        End If

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@branchid", sBranchID)
        cmd.Parameters.AddWithValue("@name", sBranchName)
        cmd.Parameters.AddWithValue("@floorid", sFloorID)
        cmd.Parameters.AddWithValue("@latitude", dLat)
        cmd.Parameters.AddWithValue("@longitude", dLong)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Finally
            cn.Close()
        End Try
        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

End Class
