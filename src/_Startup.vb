Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.IO
Imports System.IO.Compression
Imports System.Data.SQLite

Module _Startup

    ''' <summary>
    ''' Loads the application-wide settings from [_ApplicationProperties] into Application state. It
    ''' then resolves the hosted account for this request and, when one is found, sets its edition
    ''' in the session. The caller opens and owns the connection; this sub uses it but does not
    ''' close it.
    ''' </summary>
    Public Sub GetAppVariables(ByVal sRootPath As String, Application As HttpApplicationState,
                               ByVal cn_Application As Object, ByVal page As Page)

        ' called by Page_Load in default.aspx

        Dim sSQL As String
        Dim cmd As Object
        Dim gread As Object
        Dim sName As String

        Dim sHostedEdition As String = ""

        ' These four values are reset before the read, so a row missing from the table leaves an
        ' empty string instead of a value stored by an earlier call. The SSO values are not reset
        ' and keep whatever was last stored.
        Application("AppName") = "ObbeLia"
        Application("key") = ""
        Application("Eval_Start") = ""
        Application("ManageProjectsPassword") = ""
        sSQL = "Select * from [_ApplicationProperties]"

        cmd = cn_Application.CreateCommand
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        Do While gread.Read
            ' Row names are upper-cased, so matching ignores case: a row named "Eval Start" still
            ' lands in Eval_Start. Rows with any other name are ignored. Prefixing "" to each
            ' value turns a DBNull into an empty string.
            sName = UCase(gread.Item("name"))
            Select Case sName

                Case "KEY"
                    Application("key") = "" & gread.Item("value")

                Case "EVAL START"
                    Application("Eval_Start") = "" & gread.Item("value")

                Case "MANAGE PROJECTS PASSWORD"
                    Application("ManageProjectsPassword") = "" & gread.Item("value")

                    ' SSO variables
                Case "MANAGESSOENABLED"
                    Application("ManageSSOEnabled") = "" & gread.Item("value")
                Case "MANAGESSOCLIENTID"
                    Application("ManageSSOClientID") = "" & gread.Item("value")
                Case "MANAGESSOCLIENTSECRET"
                    Application("ManageSSOClientSecret") = "" & gread.Item("value")
                Case "MANAGESSOTENANT"
                    Application("ManageSSOTenant") = "" & gread.Item("value")
                Case "MANAGESSOGROUP"
                    Application("ManageSSOGroup") = "" & gread.Item("value")
                Case "MANAGESSOFALLBACK"
                    Application("ManageSSOFallback") = "" & gread.Item("value")
                Case "MANAGESSOCLOUD"
                    Application("ManageSSOCloud") = "" & gread.Item("value")

            End Select

        Loop
        gread.Close()
        cmd.Dispose()

        ' This call must come first, because it is what fills Session("hostedaccountid"), which
        ' the next line tests. While that value is empty, no account lookup runs and
        ' Session("appedition") keeps whatever it held before.
        _Hosted.GetHostedAccountFromCookie(sRootPath, page)
        If page.Session("hostedaccountid") <> "" Then
            sSQL = "Select * from [_accounts] where [id] = @hostedaccountid"
            cmd = cn_Application.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@hostedaccountid", page.Session("hostedaccountid"))
            gread = cmd.ExecuteReader
            If gread.Read = True Then
                ' An account row with a blank edition is treated as Enterprise Edition. When no
                ' row matches the id, the session edition is not touched at all.
                sHostedEdition = "" & gread.Item("hosted edition")
                ' Default to enterprise edition if none specified
                If sHostedEdition = "" Then sHostedEdition = "Enterprise Edition"
                page.Session("appedition") = sHostedEdition
            End If
            gread.Close()
            cmd.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Checks an activation key typed by the user. When the key yields a recognised edition, the
    ''' user limit and the edition are stored in the session and True is returned. The word RESET,
    ''' in any case, is accepted without writing anything to the session.
    ''' </summary>
    Public Function ValidateKey(ByVal sKey As String, Session As HttpSessionState) As Boolean
        Dim bValidKey As Boolean = False
        Dim sNumber As String
        Dim lResult As Long

        ' sKey is the key typed by the user

        If UCase(sKey) = "RESET" Then
            bValidKey = True

        Else

            ' Only numeric keys of at most 18 characters go on; anything else jumps straight to
            ' Skip_This and returns False.
            If IsNumeric(sKey) = False Then GoTo Skip_This
            If Len(sKey) > 18 Then GoTo Skip_This

            ' The key is divided by 1319 and CLng rounds the quotient to a whole number. Str puts
            ' a leading space before positive numbers, and Trim removes it before the digits are
            ' counted.
            lResult = CLng(Val(sKey) / 1319)
            sNumber = Trim(Str(lResult))
            ' The quotient must have exactly 12 digits. Mid applied to the Long works on its
            ' decimal text, so positions count from its leftmost digit. Digit 6 must be "5", and
            ' digits 2 to 4 are stored as text in MaxUsers with any leading zeros kept.
            If Len(sNumber) <> 12 Then GoTo Skip_This

            ' ensure the sixth digit of the code is 5
            If Mid(lResult, 6, 1) <> "5" Then GoTo Skip_This

            ' Get the maximum # of users for this key
            Session("MaxUsers") = Mid(lResult, 2, 3)

            ' Get the application edition encoded in this key
            Select Case Mid(lResult, 5, 1)
                ' Digit 5 selects the edition. A digit outside 1 to 4 leaves bValidKey False, even
                ' though MaxUsers has already been written to the session by then.
                Case "1" : Session("appedition") = "Lite Edition" : bValidKey = True
                Case "2" : Session("appedition") = "Standard Edition" : bValidKey = True
                Case "3" : Session("appedition") = "Professional Edition" : bValidKey = True
                Case "4" : Session("appedition") = "Enterprise Edition" : bValidKey = True
            End Select

        End If

Skip_This:

        ValidateKey = bValidKey

    End Function

    ''' <summary>
    ''' Reads the key-prompt HTML template and fills in the evaluation days left. The count is based
    ''' on Application("Eval_Start"), which GetAppVariables loads.
    ''' </summary>
    Public Function GetKeyPrompt(ByVal sRootPath As String, ByVal Application As HttpApplicationState) As String

        Dim s As StreamReader
        Dim s1 As String
        Dim iDaysLeft As Integer
        Dim dEvalStart As Date

        ' called by Page_Load

        s = New StreamReader(sRootPath & "\_engine\system_keyprompt.htm")
        ' The template is read whole and then closed. A missing file throws here; nothing catches
        ' it in this function.
        s1 = s.ReadToEnd
        s.Close()

        ' Example: an Eval_Start ten days ago gives 30 − 10 = 20. A start date in the future would
        ' give more than 30, so it is capped at 30. A start more than 30 days ago is floored at 0.
        ' A missing or unreadable start counts as a full 30 days.
        If IsDate(Application("Eval_Start")) = False Then
            iDaysLeft = 30
        Else
            dEvalStart = CDate(Application("Eval_Start"))
            iDaysLeft = 30 - DateDiff(DateInterval.Day, dEvalStart, Now)
            If iDaysLeft > 30 Then iDaysLeft = 30
            If iDaysLeft < 0 Then iDaysLeft = 0
        End If

        ' if the user has already evaluated, remove the block of text describing how many days are remaining
        If iDaysLeft = 0 Then
            ' These replacements only take effect if the template holds these exact phrases,
            ' compared without regard to case. The third one hides the evaluation edition list by
            ' swapping its opening span tag for a hidden span.
            s1 = Replace(s1, "Please enter your activation key. If you click 'Evaluate', you'll have [daysleft] days remaining to evaluate Obbelia. ", "<br/>", , , CompareMethod.Text)
            s1 = Replace(s1, "Please Enter Your Activation Key", "<span style='color:red'>30-Day Evaluation Has Expired</span>", , , CompareMethod.Text)
            s1 = Replace(s1, "<span id=""spanEvalEditionList"">", "<span style=""display:none"">", , , CompareMethod.Text)

        Else
            s1 = Replace(s1, "[daysleft]", CStr(iDaysLeft), , , CompareMethod.Text)

        End If

        GetKeyPrompt = s1

    End Function

    ''' <summary>
    ''' Checks a user's credentials against the project's [_employees] table. On success it fills
    ''' the project-scoped session keys (username, department, security group) and the ByRef full
    ''' name and id. Session keys carry the sProjectName prefix so that several projects can share
    ''' one session.
    ''' </summary>
    Public Function ValidLogin(ByVal sProjectName As String, ByVal sUserName As String, ByRef sFullname As String,
          ByRef sUsername_ID As String, ByVal sPassword As String, ByVal page As Page, ByRef cn As Object) As Boolean

        Dim sSQL As String
        Dim sDecryptedPwd As String
        Dim sTempPass As String
        Dim cmd As Object
        Dim gread As Object
        Dim bValidPassword As Boolean = False
        Dim sUserId As String = ""
        Dim sUserLogin As String = ""

        ValidLogin = False

        ' called by Page Load

        page.Session(sProjectName & "_AdminHasPassword") = "true"

        '''' Do we have a password?
        sSQL = "Select * from [_employees] where [username]='admin'"
        ' The flag starts as "true" and becomes "false" if any admin row has an empty password. It
        ' is set before every other check, so it is written even when the login fails.
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        Do While gread.Read
            If "" & gread.Item("password") = "" Then
                page.Session(sProjectName & "_AdminHasPassword") = "false"
            End If
        Loop
        gread.Close()
        cmd.Dispose()

        ' An empty user name means a public login. It succeeds without any database lookup; the
        ' public identity is written straight into the session and the ByRef outputs.
        If sUserName = "" Then
            ' sUserName = "" is set in the sub login of the default.aspx code-behind page
            ' if user clicks 'Public' from the login page
            sUserName = "public"
            page.Session(sProjectName & "_username") = "public"
            sFullname = "Public"
            sUsername_ID = "public"
            page.Session(sProjectName & "_securitygroupid") = "public"
            ValidLogin = True
            GoTo Skip_This
        End If

        ' Look up the user
        cmd = cn.CreateCommand
        ' CollateNoCase appends the connection's case-insensitive collation, so a typed "Admin"
        ' still finds the row "admin".
        cmd.CommandText = "Select * from [_employees] where [username] = @username" & _Misc.CollateNoCase(cn)
        cmd.Parameters.AddWithValue("@username", sUserName)
        gread = cmd.ExecuteReader
        If gread.Read() = True Then

            ' sTempPass holds the password as stored in _Employees
            sTempPass = "" & gread.Item("password")
            sDecryptedPwd = sTempPass

            ' A Windows identity such as "CORP\jsmith" is split into the domain "corp" and the
            ' user "jsmith". A name without a backslash is used whole, with an empty domain.
            Dim sDomainUser As String = page.User.Identity.Name
            Dim sDomain As String = ""

            If InStr(sDomainUser, "\") > 0 Then
                sDomain = LCase(Left(sDomainUser, InStr(sDomainUser, "\") - 1))
                sDomainUser = Mid(sDomainUser, InStr(sDomainUser, "\") + 1)
            End If

            ' If the windows domain user matches the username, no password is required
            If sDomainUser <> "" Then

                ' When the Windows user matches, the expected password is cleared, which skips
                ' every password check below. The login then succeeds only if the entered password
                ' is also empty, because of the comparison further down.
                If LCase(sDomainUser) = LCase(sUserName) Then
                    sDecryptedPwd = ""
                Else
                    ' Domain is optional when setting up usernames now (Jan/23) so it's possible we need to also strip the @domain.com off of it
                    ' in case they added the user as implicit@domain.com
                    If sDomain <> "" Then
                        If LCase(sDomainUser + "@" + sDomain + ".com") = LCase(sUserName) Then
                            sDecryptedPwd = ""
                        End If
                    End If
                End If

            End If

            If sDecryptedPwd <> "" Then

                ' Route on the stored password prefix.
                If sDecryptedPwd.StartsWith("~PB~") Then
                    ' Stored values starting with ~PB~ are hashes, checked by VerifyPassword. Both
                    ' values are then rewritten so that the comparison below succeeds only on a
                    ' match. The entered password becomes empty, and the stored value becomes
                    ' either empty or a marker that never equals an empty string.
                    If _Misc.Crypto.VerifyPassword(sPassword, sDecryptedPwd) Then
                        sDecryptedPwd = ""
                        sPassword = ""
                    Else
                        ' a value that cannot match any entered password
                        sDecryptedPwd = "<<hash_mismatch>>"
                        sPassword = ""
                    End If
                Else
                    ' Try Crypto v2 first, then legacy. An empty result means neither succeeded.
                    sDecryptedPwd = If(_Misc.Crypto.DecryptSecure(sTempPass), "")
                    ' Any other stored value goes through decryption. If(..., "") turns a Nothing
                    ' result into an empty string, so the legacy fallback and the later checks see
                    ' "".
                    If sDecryptedPwd = "" Then sDecryptedPwd = If(_Misc.LegacyCrypto.LegacyDecrypt(sTempPass), "")

                    'The password will begin with # if it was set by a site (not from the client PC)
                    'If so - remove the # and decrypt the password
                    If sDecryptedPwd <> "" AndAlso Left(sDecryptedPwd, 1) = "#" Then
                        ' A leading "#" is removed, and the rest goes through PassDecode as a
                        ' second decoding step.
                        sDecryptedPwd = Mid(sDecryptedPwd, 2)
                        sDecryptedPwd = PassDecode(sDecryptedPwd)
                    End If

                    ' Case-insensitive password comparison (UCase on both sides)
                    If sDecryptedPwd <> "" AndAlso UCase(sPassword) = UCase(sDecryptedPwd) Then
                        ' bValidPassword records a match on a stored password that is not a hash.
                        ' The stored value can then be rehashed once the reader has been closed.
                        bValidPassword = True
                        sUserId = "" & gread.Item("id")
                        sUserLogin = sPassword
                    End If
                End If

            End If

            ' This one comparison decides the login on every path: both values empty (a
            ' Windows-user match or a verified hash), or the entered password equal to the
            ' decrypted one, ignoring case.
            If UCase(sPassword) = UCase(sDecryptedPwd) Then

                ' At this point sPassword is non-empty only on the decryption path, so only that
                ' path clears and rebuilds the session. Errors while loading the project settings
                ' are swallowed, so the login still completes.
                If sPassword <> "" Then
                    ' temporarily save status of AdminHasPassword
                    ' clear all sessions
                    ' restore status of AdminHasPassword
                    ' this prevents the next statement (from clearing AdminHasPassword) from causeing the login page to redisplay
                    Dim sAdminHasPassword As String = "" & page.Session(sProjectName & "_AdminHasPassword")
                    page.Session.Clear()
                    Try
                        _Misc.GetProjectSettings(sProjectName, cn, page.Session)
                    Catch
                    End Try
                    ' The AdminHasPassword flag was saved before Session.Clear, which removes it,
                    ' and is put back here. The CSRF token is written after the clear so that it
                    ' survives.
                    page.Session(sProjectName & "_AdminHasPassword") = sAdminHasPassword

                    ' Stamp a fresh CSRF token now that the session is rebuilt.
                    _Misc.EnsureCSRFToken(page.Session, page.Request, page.Response, sProjectName & "_CSRFToken")

                End If

                'get security parameters for the user
                page.Session(sProjectName & "_username") = "" & gread.Item("username")
                ' A blank department is stored as "[none]".
                If "" & gread.Item("department") = "" Then
                    page.Session(sProjectName & "_userdepartment") = "[none]"
                Else
                    page.Session(sProjectName & "_userdepartment") = "" & gread.Item("department")
                End If

                ' Get the employee's full name and userid
                sFullname = gread.Item("firstname") & " " & gread.Item("lastname")
                sUsername_ID = "" & gread.Item("id")

                ' The stored group id is passed through ResolveSecurityGroupID before it goes into
                ' the session.
                page.Session(sProjectName & "_securitygroupid") = _Misc.ResolveSecurityGroupID("" & gread.Item("SecurityGroup_id"), cn)

                ValidLogin = True

            End If
        End If
        gread.Close()
        cmd.Dispose()

        ' If the user entered a valid legacy password, upgrade the stored password to the current hash
        If bValidPassword Then
            ' The update runs only after the reader has been closed, because it uses the same
            ' connection. It replaces the stored password with HashPassword of the entered one, so
            ' the next login takes the ~PB~ path. Any failure is ignored, and the login result
            ' stays True.
            If ValidLogin Then
                Try
                    Dim cmdUpdate As Object = cn.CreateCommand
                    cmdUpdate.CommandText = "UPDATE [_Employees] SET [password] = @pwd WHERE [id] = @id"
                    cmdUpdate.Parameters.AddWithValue("@pwd", _Misc.Crypto.HashPassword(sUserLogin))
                    cmdUpdate.Parameters.AddWithValue("@id", sUserId)
                    cmdUpdate.ExecuteNonQuery()
                    cmdUpdate.Dispose()
                Catch
                End Try
            End If
        End If

' The public-login path jumps here and skips the rehash.
Skip_This:

    End Function

    ''' <summary>
    ''' Logs a user in from a row in [_AuthTokens]. The token must exist, belong to sUsername
    ''' (ignoring case) and not be past its expiry. The employee row then fills the same session
    ''' keys as ValidLogin.
    ''' </summary>
    Public Function ValidLoginByToken(ByVal sProjectName As String, ByVal sUsername As String, ByVal sToken As String, page As Page, ByRef cn As Object, Optional ByRef sUsername_ID As String = "", Optional ByRef sFullName As String = "") As Boolean

        Dim bValidLogin As Boolean = False
        Dim sInDb As String = ""
        Dim runQuery As Object
        Dim sQuery As String
        Dim token As Object
        Dim employee As Object

        Dim expirationTimeString As String = ""
        Dim expirationTime As DateTime


        ' A missing token or user name sets the public identity and fails. An unknown token or a
        ' name mismatch further down returns False without changing the session.
        If sToken = "" OrElse sUsername = "" Then
            page.Session(sProjectName & "_username") = "public"
            page.Session(sProjectName & "_securitygroupid") = "public"
            Return False
        End If

        runQuery = cn.CreateCommand

        sQuery = "SELECT username, expires FROM [_AuthTokens] WHERE token_id = @token"
        runQuery.CommandText = sQuery
        runQuery.Parameters.AddWithValue("@token", sToken)
        token = runQuery.ExecuteReader()

        If token.Read Then
            sInDb = "" & token.Item("username")
            expirationTimeString = "" & token.Item("expires")
        End If

        token.Close()
        runQuery.Dispose()

        If sInDb = "" Then
            Return False
        End If

        If LCase(sInDb) <> LCase(sUsername) Then
            Return False
        End If

        ' Expiry text that DateTime.TryParse cannot read is treated as expired. In either case the
        ' token row is deleted, so that token can never succeed again.
        If Not DateTime.TryParse(expirationTimeString, expirationTime) OrElse DateTime.Now > expirationTime Then
            ' Token invalid or expired, clean it up and leave.
            runQuery = cn.CreateCommand
            runQuery.CommandText = "DELETE FROM [_AuthTokens] WHERE token_id = @token"
            runQuery.Parameters.AddWithValue("@token", sToken)
            runQuery.ExecuteNonQuery()
            runQuery.Dispose()
            Return False
        End If

        employee = cn.CreateCommand

        sQuery = "SELECT * FROM [_employees] WHERE [username] = @username" & _Misc.CollateNoCase(cn)
        employee.CommandText = sQuery
        ' The lookup uses the user name stored with the token, not the one passed in. The two can
        ' differ only in case.
        employee.Parameters.AddWithValue("@username", sInDb)
        token = employee.ExecuteReader()

        If token.Read Then
            page.Session(sProjectName & "_username") = "" & token.Item("username")
            If "" & token.Item("department") = "" Then
                page.Session(sProjectName & "_userdepartment") = "[none]"
            Else
                page.Session(sProjectName & "_userdepartment") = "" & token.Item("department")
            End If

            page.Session(sProjectName & "_securitygroupid") = _Misc.ResolveSecurityGroupID("" & token.Item("SecurityGroup_id"), cn)
            sUsername_ID = "" & token.Item("id")
            sFullName = "" & token.Item("firstname") & " " & token.Item("lastname")

            bValidLogin = True
        Else
            page.Session(sProjectName & "_username") = "public"
            page.Session(sProjectName & "_securitygroupid") = "public"
        End If
        token.Close()
        employee.Dispose()
        Return bValidLogin
    End Function

    ''' <summary>
    ''' Reverses a Base64 layer: the input text is decoded to bytes, and those bytes are read as
    ''' UTF-8 characters. Invalid Base64 throws FormatException, and ValidLogin does not catch it.
    ''' </summary>
    Public Function PassDecode(ByVal sData As String) As String
        ' PassEncode converts a base64 string to UTF8 before encrypting.
        ' ...so before decrypting we have to convert the string to base64 before converting it back from UTF8.

        ' get an instance of the UTF8 decoder
        Dim decoder As System.Text.Decoder = New System.Text.UTF8Encoding().GetDecoder

        ' convert the input Base64 String to a byte() which contains a UTF8 encoded string
        Dim utf8ByteInput() As Byte = Convert.FromBase64String(sData)

        ' convert the UTF8 encoded byte() to characters
        Dim base64Charinput(decoder.GetCharCount(utf8ByteInput, 0, utf8ByteInput.Length) - 1) As Char
        ' The array is sized from GetCharCount beforehand, so GetChars fills it exactly, with no
        ' trailing empty characters.
        decoder.GetChars(utf8ByteInput, 0, utf8ByteInput.Length, base64Charinput, 0)

        ' since the original data was not UTF-8 encoded, convert the string back to ordinary string
        Dim s As String = New String(base64Charinput)

        ' return the decoded value
        Return s

    End Function

    ''' <summary>
    ''' Returns "" for a missing cookie or one whose value is only whitespace. Any other value is
    ''' returned untrimmed.
    ''' </summary>
    Public Function GetCookieValue(ByVal sCookieName As String, ByVal Request As HttpRequest) As String

        GetCookieValue = ""
        If IsNothing(Request.Cookies(sCookieName)) = False Then
            If Trim(Request.Cookies(sCookieName).Value) <> "" Then
                GetCookieValue = Request.Cookies(sCookieName).Value
            End If
        End If

    End Function


    ''' <summary>
    ''' Builds the project-list HTML by scanning the direct subfolders of sRootPath. Paths here are
    ''' built by plain concatenation, so sRootPath must end with a backslash. In hosted mode it also
    ''' filters the projects by account and appends account details and limit notices.
    ''' </summary>
    Public Function GetProjectList(ByVal sRootPath As String, ByVal page As Page) As String

        ' Returns an html string containing a project listing for the project selection page (default.aspx)
        ' If the system is deployed in Hosted mode, additional hosted info will be added

        Dim bIsProject, bIsProjectLocked As Boolean
        Dim sProject, sHtml, sIcon As String
        Dim iProjectCount As Integer
        Dim sProjectAccountID As String
        Dim sHostedAccountID As String = ""
        Dim sProjectAccountName As String
        Dim iTotalStorageUsed, iFolderSize As Single
        Dim cn_Application As SQLiteConnection = Nothing
        Dim bHostedMode As Boolean = False
        Dim sResult As String = ""
        Dim sProjectAccountEmail As String = ""
        Dim iFileCount As Integer
        Dim bAtLeastOneExpired As Boolean = False

        ' Hosted mode depends only on whether _engine\hosted.txt exists. Only then is the
        ' application database opened and GetAppVariables run, which loads the hosted account and
        ' its edition into the session.
        If File.Exists(sRootPath & "_engine\hosted.txt") = True Then
            bHostedMode = True
        End If

        If bHostedMode = True Then
            cn_Application = _Misc.OpenAppDb(sRootPath)
            GetAppVariables(sRootPath, page.Application, cn_Application, page)
        End If

        Dim di As New IO.DirectoryInfo(sRootPath)
        Dim diar1 As IO.DirectoryInfo() = di.GetDirectories
        Dim dra As IO.DirectoryInfo

        For Each dra In diar1

            sProject = dra.Name

            bIsProject = False
            ' A folder counts as a project when its name does not start with TEMPLATE_ (in any
            ' case) and its data folder holds project.sdf, project.db or sqlserver.txt. In hosted
            ' mode CanShowHostedProject must also approve it, and any exception there hides the
            ' project.
            If UCase(Left(sProject, 9)) <> "TEMPLATE_" Then
                If File.Exists(sRootPath & sProject & "\data\project.sdf") = True _
                        Or File.Exists(sRootPath & sProject & "\data\project.db") = True _
                        Or File.Exists(sRootPath & sProject & "\data\sqlserver.txt") = True Then
                    bIsProject = True
                    Try
                        If bHostedMode = True Then
                            ' sProjectAccountEmail receives the account status text through
                            ' CanShowHostedProject's ByRef sStatus, and that text fills the first
                            ' admin column below.
                            bIsProject = CanShowHostedProject(sRootPath, sProject, cn_Application, page, sProjectAccountEmail, sProjectAccountName)
                        End If
                    Catch ex As Exception
                        bIsProject = False
                    End Try
                End If
            End If

            If bIsProject = True Then

                sProjectAccountID = _Hosted.GetProjectAccountID(sRootPath, sProject)
                ' Sizes are always measured for non-admin accounts, to feed the storage total, and
                ' for admin only when hosted_showsizes is "true". Example: 5,242,880 bytes gives
                ' 5242880 / 1024 / 1024 = 5, shown in the Size (MB) column.
                If page.Session("hosted_showsizes") = "true" Or page.Session("hostedaccountid") <> "admin" Then
                    iFolderSize = _Hosted.GetFolderSize(sRootPath & sProject)
                    iTotalStorageUsed = iTotalStorageUsed + iFolderSize
                End If
                If page.Session("hostedaccountid") = "admin" And page.Session("hosted_showsizes") = "true" Then
                    iFileCount = GetHostedEmpCount(sRootPath, sProject, page)
                End If

                bIsProjectLocked = File.Exists(sRootPath & sProject & "\data\locked.txt")

                ' The icon is chosen in this order: locked (data\locked.txt) first, then the
                ' version marker file, otherwise the upgrade icon. Any spaces in the path are
                ' encoded as %20.
                If bIsProjectLocked = True Then
                    sIcon = "images/pagelock.png"
                ElseIf File.Exists(sRootPath & sProject & "\data\Obbelia5.txt") Then
                    sIcon = "images/SM5Logo.png"
                Else
                    sIcon = "images/upgradeproject.png"
                End If
                sIcon = Replace(sIcon, " ", "%20")

                sHtml = sHtml & "<tr>"
                sHtml = sHtml & "<td class=""ProjectListIcon""><img src=""" & sIcon & """/></td>"
                sHtml = sHtml & "<td class=""ProjectListItem""><a href=""../" & sProject & "/"" target=""_top"">" & sProject & "</a>"
                ' LCase of the Boolean gives "true" or "false", which the onclick handler receives
                ' as a JavaScript literal.
                sHtml = sHtml & " <img class=""ProjectListSettings"" src=""images/settings.png"" onclick=""MenuSetup('" & sProject & "',this," & LCase(bIsProjectLocked) & ")""/></td>"

                ' Each optional cell here must appear under the same condition as its header
                ' further down; otherwise the columns no longer line up.
                If bHostedMode = True And page.Session("hostedaccountid") = "admin" Then
                    sHtml = sHtml & "<td class=""ProjectListDetail"">" & sProjectAccountEmail & "</td>"
                End If

                If bHostedMode = True And page.Session("hostedaccountid") = "admin" Then
                    sHtml = sHtml & "<td class=""ProjectListDetail"">"
                    If InStr(sProjectAccountEmail, "no account", CompareMethod.Text) = 0 Then
                        sHtml = sHtml & "<span onclick=""ShowHostedAccountDetail('" & sProjectAccountID & "')"">" & sProjectAccountName & "</span>"
                    End If
                    sHtml = sHtml & "</td>"
                End If

                If bHostedMode = True And page.Session("hostedaccountid") = "admin" And page.Session("hosted_showsizes") = "true" Then
                    sHtml = sHtml & "<td class=""ProjectListDetail"">" & CStr(Math.Round(iFolderSize / 1024 / 1024, 1)) & "</td>"
                End If

                If bHostedMode = True And page.Session("hostedaccountid") = "admin" And page.Session("hosted_showsizes") = "true" Then
                    sHtml = sHtml & "<td class=""ProjectListDetail"">" & CStr(iFileCount) & "</td>"
                End If

                sHtml = sHtml & "<td class=""ProjectListMore"">"

                If System.IO.File.Exists(sRootPath & sProject & "\data\sqlserver.txt") Then
                    sHtml = sHtml + "<img src=""images/sqlserver.png"" border=""0""/>"
                End If

                sHtml = sHtml & "</td>"

                iProjectCount += 1

                sHtml = sHtml & "</tr>"

            End If

        Next

        ' With no projects, a placeholder message is returned instead of a table, and none of the
        ' header code runs.
        If iProjectCount = 0 Then
            sResult = "<div class=""sm-empty-projects"">"
            sResult &= "<svg class=""sm-empty-icon"" xmlns=""http://www.w3.org/2000/svg"" width=""48"" height=""48"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#4A7FA5"" stroke-width=""1.5"" stroke-linecap=""round"" stroke-linejoin=""round""><path d=""M22 19a2 2 0 0 1-2 2H4a2 2 0 0 1-2-2V5a2 2 0 0 1 2-2h5l2 3h9a2 2 0 0 1 2 2z""/><line x1=""12"" y1=""11"" x2=""12"" y2=""17""/><line x1=""9"" y1=""14"" x2=""15"" y2=""14""/></svg>"
            sResult &= "<div class=""sm-empty-text"">No projects yet. Click <strong>Add Project</strong> to get started.</div>"
            sResult &= "</div>"
        Else
            ' generate table if there is at least one project
            sResult = sResult & "<table id=""tblProjectList"" class=""row-border"" cellspacing=""0"" width=""100%"" atleastoneexpired=""" & bAtLeastOneExpired & """ >"
            sResult = sResult & "<thead>"
            sResult = sResult & "<tr>"
            sResult = sResult & "<th> </th>"
            sResult = sResult & "<th>Project</th>"

            ' These header conditions mirror the cell conditions in the loop, one header per
            ' optional column and in the same order.
            If bHostedMode = True And page.Session("hostedaccountid") = "admin" Then
                sResult = sResult & "<th>Status</th>"
            End If

            If bHostedMode = True And page.Session("hostedaccountid") = "admin" Then
                sResult = sResult & "<th>Account</th>"
            End If

            If bHostedMode = True And page.Session("hostedaccountid") = "admin" And page.Session("hosted_showsizes") = "true" Then
                sResult = sResult & "<th>Size (MB)</th>"
            End If

            If bHostedMode = True And page.Session("hostedaccountid") = "admin" And page.Session("hosted_showsizes") = "true" Then
                sResult = sResult & "<th>#Emp</th>"
            End If

            sResult = sResult & "<th> </th>"
            sResult = sResult & "</tr>"
            sResult = sResult & "</thead>"
            sResult = sResult & "<tbody>"
            sResult = sResult & sHtml
            sResult = sResult & "</tbody>"
            sResult = sResult & "</table>"
        End If

        ' The Standard-edition notice appears in every mode once two or more projects are listed.
        ' The Professional and Enterprise notices below appear only in hosted mode.
        If UCase(page.Session("appedition")) = "STANDARD EDITION" And iProjectCount >= 2 Then
            sResult = sResult & "<div class=""ProjectLimitReached"">Project limit reached. The Standard edition allows 2 projects to be added.</div>"
        End If

        If bHostedMode = True Then
            ' ShowHostedAccountInfo receives the status text left from the last project scanned,
            ' together with the storage total added up in the loop.
            sResult = sResult & ShowHostedAccountInfo(sRootPath, page, sProjectAccountEmail, iTotalStorageUsed, cn_Application)
            If LCase(sHostedAccountID) <> "admin" Then
                If UCase(page.Session("appedition")) = "PROFESSIONAL EDITION" And iProjectCount >= 5 Then
                    sResult = sResult & "<div class=""ProjectLimitReached"">Project limit reached. The Professional edition allows 5 projects to be added.</div>"
                End If
                If UCase(page.Session("appedition")) = "ENTERPRISE EDITION" And iProjectCount >= 10 And page.Session("hostedaccountid") <> "admin" Then
                    sResult = sResult & "<div class=""ProjectLimitReached"">Project limit reached. The Enterprise edition allows 10 projects to be added.</div>"
                End If
            End If

        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Decides whether a project folder appears in the hosted list. The admin account sees projects
    ''' filtered by the status of the owning account. Any other account sees only projects whose
    ''' recorded account id equals its own, ignoring case, and its sStatus is left unchanged.
    ''' </summary>
    Public Function CanShowHostedProject(ByVal sRootPath As String, ByVal sProjectName As String, ByVal cn_Application As Object, page As Page, ByRef sStatus As String, ByRef sProjectAccountName As String) As Boolean

        Dim sProjectAccountID As String = ""
        Dim bCanShow As Boolean = False

        ' hosted_showactive defaults to "true" when unset. Trial and expired projects show only
        ' when their own flags are explicitly "true".
        If page.Session("hosted_showactive") = "" Then page.Session("hosted_showactive") = "true"
        sProjectAccountID = _Hosted.GetProjectAccountID(sRootPath, sProjectName)

        If LCase(page.Session("hostedaccountid")) = "admin" Then
            sStatus = GetHostedAccountStatus(sProjectAccountID, cn_Application, "", sProjectAccountName)
            ' Status prefixes from GetHostedAccountStatus decide the match. "active sta" and
            ' "active (no account)" both match "active", "trial 12 days left" matches "trial", and
            ' "expired -3" matches "expired". An empty status matches nothing and hides the
            ' project.
            If page.Session("hosted_showactive") = "true" And Left(sStatus, 6) = "active" Then bCanShow = True
            If page.Session("hosted_showtrials") = "true" And Left(sStatus, 5) = "trial" Then bCanShow = True
            If page.Session("hosted_showexpired") = "true" And Left(sStatus, 7) = "expired" Then bCanShow = True
            Return bCanShow
        Else
            If LCase(sProjectAccountID) = LCase(page.Session("hostedaccountid")) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Opens the project's own database, counts the rows in [_Employees] and closes the connection
    ''' again. GetProjectList calls it once per project, so each listed project costs a separate
    ''' open.
    ''' </summary>
    Public Function GetHostedEmpCount(ByVal sRootPath As String, ByVal sProjectName As String, page As Page) As Single
        Dim sCount As Single
        Dim sSQL As String
        Dim cmd As Object
        Dim gread As Object
        Dim cn As Object

        _Misc.opendb(cn, sRootPath, sProjectName)

        sSQL = "SELECT COUNT(Id) AS empcount FROM  [_Employees]"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        If gread.Read() = True Then
            sCount = gread.Item("empcount")
        End If
        gread.Close()
        cmd.Dispose()
        cn.Close()

        Return sCount

    End Function


    ''' <summary>
    ''' Returns a status string for a hosted account and fills the ByRef payment and account name.
    ''' The caller filters on the leading word of this string: "active", "trial" or "expired".
    ''' </summary>
    Public Function GetHostedAccountStatus(ByVal sProjectAccountID As String, ByVal cn_Application As Object,
                                           ByRef sHostedPayment As String, ByRef sProjectAccountName As String) As String

        Dim sHostedEdition As String = ""
        Dim dTrialStart As Date
        Dim iDaysLeft As Integer
        Dim sStatus As String = ""
        Dim sSQL As String
        Dim cmd As Object
        Dim gread As Object

        ' A blank account id counts as expired, and no query is run.
        If Trim(sProjectAccountID) = "" Then Return "expired"

        ' When the row has no trial start, today is used instead, which gives a full 30 days.
        dTrialStart = Now()

        sSQL = "Select * from [_Accounts] where [id] = @projectaccountid"

        cmd = cn_Application.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@projectaccountid", sProjectAccountID)
        gread = cmd.ExecuteReader
        If gread.Read = True Then
            sHostedEdition = "" & gread.Item("hosted edition")
            sHostedPayment = "" & gread.Item("payment")
            sProjectAccountName = "" & gread.Item("accountname")
            If IsDBNull(gread.Item("hosted trial start")) = False Then
                dTrialStart = gread.Item("hosted trial start")
            End If
            gread.Close()
            cmd.Dispose()
        Else
            gread.Close()
            Return "active (no account)"
        End If

        ' if the account has a trial start date save it, otherwise save today
        iDaysLeft = 0

        ' A recorded payment marks the account as active. A payment with an edition other than the
        ' three named leaves the status empty.
        If Trim(sHostedPayment) <> "" Then
            ' indicates there is one or more payments
            If LCase(sHostedEdition) = "standard edition" Then
                sStatus = "active sta"
            End If
            If LCase(sHostedEdition) = "professional edition" Then
                sStatus = "active pro"
            End If
            If LCase(sHostedEdition) = "enterprise edition" Then
                sStatus = "active ent"
            End If

        Else

            ' Example: a trial started 35 days ago gives 30 − 35 = −5 and "expired -5". A trial
            ' started exactly 30 days ago gives 0, which also counts as expired.
            iDaysLeft = 30 - DateDiff(DateInterval.Day, dTrialStart, Now)
            If iDaysLeft > 30 Then iDaysLeft = 30
            sStatus = "trial " & CStr(iDaysLeft) & " days left"
            If iDaysLeft <= 0 Then sStatus = "expired " & CStr(iDaysLeft)

        End If

        Return sStatus

    End Function

    ''' <summary>
    ''' Builds the account summary box under the project list. For admin it shows totals and fixed
    ''' notes. For any other account it shows status, an edition picker and storage used. The
    ''' sHostedAccountStatus argument is replaced in the account branch and not read at all in the
    ''' admin branch.
    ''' </summary>
    Public Function ShowHostedAccountInfo(ByVal sRootPath As String, ByVal page As Page, ByVal sHostedAccountStatus As String,
                              ByVal iTotalStorageUsed As Single, cn_Application As Object) As String

        Dim sHtml As String = ""
        Dim sSQL As String
        Dim cmd As Object
        Dim gread As Object
        Dim sHostedAccountCode, sHostedEdition, sHostedPayment As String
        Dim sSelected_Professional, sSelected_Standard, sSelected_Enterprise As String
        Dim dTrialStart As Date
        Dim iDaysLeft As Integer
        Dim iFileCount As Integer = 0
        Dim bAccountIsActive As Boolean = False      ' is the status of the account currently active?

        sSelected_Professional = ""
        sSelected_Standard = ""
        sSelected_Enterprise = ""

        If page.Session("hosted_showsizes") = "true" Then
            ' Counts every file under sRootPath, recursively. This runs only when sizes have been
            ' requested.
            iFileCount = Directory.GetFiles(sRootPath, "*.*", SearchOption.AllDirectories).Length
        End If

        If page.Session("hostedaccountid") <> "" Then

            If LCase(page.Session("hostedaccountid")) = "admin" Then

                sHtml = sHtml & "<div class=""HostedAccountInfo"">"
                If page.Session("hosted_showsizes") = "true" Then
                    sHtml = sHtml & "Storage Used: " & CStr(Math.Round(iTotalStorageUsed / 1024 / 1024, 1)) & "MB<br/>"
                    sHtml = sHtml & "File Count: " & CStr(iFileCount) & "<br/>"
                End If
                sHtml = sHtml & "<br/><br/>Notes:<br/> "
                sHtml = sHtml & "- Account is active if the payment field has a value<br/>"
                sHtml = sHtml & "- Trial accounts are 'expired' after 30 days<br/>"
                sHtml = sHtml & "- Trial accounts & projects are automatically deleted after 60 days (triggered by AddProject)<br/>"
                sHtml = sHtml & "</div>"


            Else
                sSQL = "Select * from [_Accounts] where [id] = @hostedaccountid"
                cmd = cn_Application.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@hostedaccountid", page.Session("hostedaccountid"))
                gread = cmd.ExecuteReader
                If gread.Read = True Then
                    sHostedAccountCode = "" & gread.Item("code")
                    sHostedEdition = "" & gread.Item("hosted edition")
                    sHostedPayment = "" & gread.Item("payment")
                    If IsDBNull(gread.Item("hosted trial start")) = True Then
                        dTrialStart = Now()
                    Else
                        dTrialStart = gread.Item("hosted trial start")
                    End If
                    gread.Close()
                    cmd.Dispose()
                End If

                ' Unlike GetHostedAccountStatus, day 0 here still reads "Trial 0 days left"; only
                ' negative days show Trial Expired.
                If sHostedPayment <> "" Then
                    ' indicates there is one or more payments
                    sHostedAccountStatus = "Active - " & sHostedEdition
                    bAccountIsActive = True
                Else
                    iDaysLeft = 30 - DateDiff(DateInterval.Day, dTrialStart, Now)
                    If iDaysLeft > 30 Then iDaysLeft = 30
                    If iDaysLeft < 0 Then
                        sHostedAccountStatus = "<span id=""spanHostedTrialExpired"" style=""color:red"">Trial Expired</span>"
                    Else
                        sHostedAccountStatus = "Trial " & CStr(iDaysLeft) & " days left"

                    End If

                End If

                ' Enterprise is preselected for any edition other than Standard or Professional,
                ' including an empty one.
                If LCase(sHostedEdition) = "standard edition" Then
                    sSelected_Standard = "selected"
                ElseIf LCase(sHostedEdition) = "professional edition" Then
                    sSelected_Professional = "selected"
                Else
                    sSelected_Enterprise = "selected"
                End If

                sHtml = sHtml & "<div class=""HostedAccountInfo"">"
                sHtml = sHtml & "Account Status: " & sHostedAccountStatus & "<br/>"

                ' The edition picker appears only for accounts without a recorded payment.
                If bAccountIsActive = False Then
                    sHtml = sHtml & "Edition: <select id=""lstSelectHostedEdition"" style=""border:none"" onchange=""SelectHostedEdition()"">"
                    sHtml = sHtml & "<option " & sSelected_Enterprise & ">Enterprise Edition</option>"
                    sHtml = sHtml & "<option " & sSelected_Professional & ">Professional Edition</option>"
                    sHtml = sHtml & "<option " & sSelected_Standard & ">Standard Edition</option>"
                    sHtml = sHtml & "</select><br/>"
                End If

                sHtml = sHtml & "Storge Used: " & CStr(Math.Round(iTotalStorageUsed / 1024 / 1024, 1)) & "MB<br/>"

                ' The search ignores case, so it also matches "Trial Expired". The Subscribe
                ' button therefore shows for expired trials as well as running ones.
                If InStr(sHostedAccountStatus, "trial", CompareMethod.Text) > 0 Then
                    sHtml = sHtml & "<br/><a class=""btn btn-primary btn-lg"" style=""color:white"" onclick=""HostedSubscribe('" & page.Session("hostedaccountid") & "')"">Subscribe</a>"
                End If

                sHtml = sHtml & "</div>"
            End If

        End If

        ShowHostedAccountInfo = sHtml

    End Function

    ''' <summary>
    ''' Gathers hosted details for one project through ByRef outputs: whether the current viewer may
    ''' see it, its account id and account name, folder size, employee count and a short status. The
    ''' admin role here comes from the hosted account name cookie, not from the session.
    ''' </summary>
    Public Sub GetHostedProjectInfo(ByVal sRootPath As String, ByVal sProjectName As String, ByRef sHostedAccountStatus As String,
                                    ByRef bAccountMatch As Boolean,
                                    ByRef sProjectAccountID As String, ByRef sProjectEmail As String,
                                    ByRef iStorageUsed As Single, ByRef iEmpCount As Integer,
                                     cn_Application As Object, page As Page)

        Dim sSQL As String
        Dim cn As Object
        Dim gread As Object
        Dim cmd As Object
        Dim sHostedEdition, sHostedPayment, sHostedStatusEdition As String
        Dim iDaysLeft As Integer
        Dim dTrialStart As Date
        Dim sHostedAccountName As String = ""

        sHostedStatusEdition = ""

        bAccountMatch = False
        sHostedEdition = "Lite Edition"
        dTrialStart = Now()
        sProjectEmail = ""
        sProjectAccountID = ""       ' reset
        sHostedAccountName = ""

        ' Only the admin cookie value is acted on. An admin viewer matches every project and also
        ' gets the employee count.
        If IsNothing(page.Request.Cookies("obbelia_hostedaccountname")) = False Then
            sHostedAccountName = page.Request.Cookies("obbelia_hostedaccountname").Value
        End If

        If LCase(sHostedAccountName) = "admin" Then
            bAccountMatch = True
        End If

        ''''''''''''''''''''''''''''''''''''''''''
        ' get hosted account id
        ' this is stored in _properties in each project database
        ''''''''''''''''''''''''''''''''''''''''''''''
        _Misc.opendb(cn, sRootPath, sProjectName)
        ' The project's account id is read from its own [_Properties] table. It is compared with
        ' Session("hostedaccountid") ignoring case.
        sSQL = "Select * from [_Properties] WHERE [property] = '" & "hosted account" & "'"
        cmd = cn.CreateCommand()
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        If gread.Read = True Then
            sProjectAccountID = "" & gread.Item("value")
            If LCase(page.Session("hostedaccountid")) = LCase(sProjectAccountID) Then bAccountMatch = True

        End If
        gread.Close()

        If LCase(sHostedAccountName) = "admin" Then

            sSQL = "SELECT COUNT(Id) AS empcount FROM  [_Employees]"
            cmd = cn.CreateCommand()
            cmd.CommandText = sSQL
            gread = cmd.ExecuteReader
            If gread.Read() = True Then
                iEmpCount = gread.Item("empcount")
            End If
            gread.Close()

        End If

        ' The project connection is closed before the size scan and the query on the application
        ' database.
        cn.close()

        ' If the current account does not match the hosted account id of the project
        ' don't bother loading the size (it could take some time for a large project)
        If bAccountMatch = True Then

            ' Without a match, sHostedAccountStatus and iStorageUsed keep the values the caller
            ' passed in.
            iStorageUsed = _Hosted.GetFolderSize(sRootPath & sProjectName)


            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' get start date & edition code from _accounts (in the application database)
            sSQL = "Select * from [_Accounts] where [id] = @projectaccountid"

            cmd = cn_Application.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@projectaccountid", sProjectAccountID)
            gread = cmd.ExecuteReader
            If gread.Read = True Then
                sHostedEdition = "" & gread.Item("hosted edition")
                sHostedPayment = "" & gread.Item("payment")
                sProjectEmail = "" & gread.Item("accountname")
                If IsDBNull(gread.Item("hosted trial start")) = True Then
                    dTrialStart = Now()
                Else
                    dTrialStart = gread.Item("hosted trial start")
                End If
                gread.Close()
                cmd.Dispose()
            End If

            ''''''''''''''''''''''''''''''
            ' Create the hosted status info
            ' if the account has a payment, show whether it is standard, pro, or enterprise
            ' otherwise show the number of trial days left

            iDaysLeft = 0
            ' Paid accounts get a three-letter edition code such as "Pro". An edition outside the
            ' three named gives an empty status.
            If Trim(sHostedPayment) <> "" Then
                ' indicates there is one or more payments
                If LCase(sHostedEdition) = "standard edition" Then sHostedStatusEdition = "Sta"
                If LCase(sHostedEdition) = "professional edition" Then sHostedStatusEdition = "Pro"
                If LCase(sHostedEdition) = "enterprise edition" Then sHostedStatusEdition = "Ent"
                sHostedAccountStatus = sHostedStatusEdition
            Else
                iDaysLeft = 30 - DateDiff(DateInterval.Day, dTrialStart, Now)
                If iDaysLeft > 30 Then iDaysLeft = 30
                ' Anonymous users are public and cannot see the exact number of days days left
                If LCase(sHostedAccountName) <> "admin" And iDaysLeft < 0 Then iDaysLeft = 0
                ' Non-admin viewers never see negative days, so iDaysLeft can reach −15 only for
                ' admin. Example: a trial started 50 days ago gives −20 for admin and writes
                ' expired.txt, but shows "0 days left" to anyone else.
                sHostedAccountStatus = (CStr(iDaysLeft) & " days left")
                ' if trial is expired, write an 'expired.txt' file in the project folder
                If iDaysLeft <= -15 Then
                    ' this writes a file but that's ok
                    Dim sWriter As New StreamWriter(sRootPath & sProjectName & "\expired.txt", False, System.Text.Encoding.UTF8)
                    ' The file stays in place, so the check after this block reports "Expired"
                    ' with the current day count on every later call. That holds even once a
                    ' payment exists, since the check follows both branches.
                    sWriter.WriteLine("expired " & Now)
                    sWriter.Close()
                End If
            End If

            ' If expired.txt exists, set hostedaccountstatus directly to 'expired #days'
            If System.IO.File.Exists(sRootPath & sProjectName & "\expired.txt") Then sHostedAccountStatus = "Expired " & iDaysLeft

        End If

    End Sub

    ''' <summary>
    ''' Renames a project folder inside the site root. Returns "" on success, or an HTML-ready error
    ''' message otherwise.
    ''' </summary>
    Public Function RenameProject(ByVal sProject_From As String, ByVal sProject_To As String, ByVal request As HttpRequest) As String

        ' rename (move) the project folder

        Dim sResult As String
        Dim sRootPath As String = _Misc.GetRoot_FromEngine(request)

        ' The name check runs first. Any folder or file-in-use error below replaces its message,
        ' and the move is attempted only when no message is left.
        sResult = ValidateProjectName(sProject_To, sRootPath & sProject_To)

        ' Example: sProject_From "..\other" resolves outside the root and is rejected before
        ' anything is moved.
        If IsProjectFolderInRoot(sRootPath, sProject_From) = False Then
            sResult = "Error: Cannot rename the project '" & sProject_From & "'."
        ElseIf FileInUse(sRootPath & sProject_From & "\data\project.sdf") = True Then
            sResult = "Error - Database file in use: " & sRootPath & sProject_From & "\data\project.sdf"
        ElseIf FileInUse(sRootPath & sProject_From & "\data\project.db") = True Then
            sResult = "Error - Database file in use: " & sRootPath & sProject_From & "\data\project.db"
        End If

        If sResult = "" Then
            Try
                ' MoveDirectory throws if the target already exists or the source cannot be moved.
                ' Its message is appended to the error text instead of being raised.
                My.Computer.FileSystem.MoveDirectory(sRootPath & sProject_From, sRootPath & sProject_To)
            Catch ex As Exception
                sResult = "Error: Cannot rename the project '" & sProject_From & "'.<br><br>Error: " & ex.Message
            End Try
        End If

        If sResult <> "" Then
            RenameProject = sResult
        Else
            RenameProject = ""
        End If

    End Function

    ''' <summary>
    ''' Resolves both paths to full form and requires the project's parent folder to be the root
    ''' itself, ignoring case. Example: with root "C:\site\", "a\b" has the parent "C:\site\a" and
    ''' fails, and "..\x" resolves to "C:\x" and fails. Any path error also returns False.
    ''' </summary>
    Private Function IsProjectFolderInRoot(ByVal sRootPath As String, ByVal sProject As String) As Boolean

        ' a project folder must be a direct child of the root folder

        If Trim(sProject) = "" Then Return False

        Try
            Dim seps() As Char = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
            ' An empty root is treated as the current directory. Trailing separators are trimmed,
            ' so "C:\site\" and "C:\site" compare equal.
            Dim sBase As String = System.IO.Path.GetFullPath(If(sRootPath = "", ".", sRootPath)).TrimEnd(seps)
            Dim sTarget As String = System.IO.Path.GetFullPath(sRootPath & sProject).TrimEnd(seps)
            Dim sParent As String = System.IO.Path.GetDirectoryName(sTarget)
            If sParent Is Nothing Then Return False
            Return String.Equals(sParent.TrimEnd(seps), sBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries to open the file for exclusive read and write access; a failure to open for any reason
    ''' counts as in use. A missing file falls through and returns the default False. The Using
    ''' block closes the test stream before returning.
    ''' </summary>
    Public Function FileInUse(sFile As String) As Boolean

        If System.IO.File.Exists(sFile) Then

            Try
                Using fs As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Return False
                End Using
            Catch
                Return True
            End Try

        End If

    End Function

    ''' <summary>
    ''' Returns "" for an acceptable project name, or a single message otherwise. The checks run in
    ''' order and the first failure sets the message. The existing-folder test comes last, so it
    ''' runs only for names that pass every other check.
    ''' </summary>
    Public Function ValidateProjectName(sProjectName As String, sProjectPath As String) As String

        Dim sError As String = ""
        Dim sChar As String
        Dim iChar, iLength As Integer

        ' Only the exact name TEMPLATE_ is rejected here. Longer names starting with it pass, but
        ' GetProjectList hides such folders.
        If Trim(sProjectName) = "" Or Trim(UCase(sProjectName)) = "TEMPLATE_" Then
            sError = "The project name '" & sProjectName & "' is not valid."
        ElseIf InStr(sProjectName, "<", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the < character."
        ElseIf InStr(sProjectName, ">", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the > character."
        ElseIf InStr(sProjectName, "?", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ? character."
        ElseIf InStr(sProjectName, ".", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the . character."
        ElseIf InStr(sProjectName, "/", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the / character."
        ElseIf InStr(sProjectName, "`", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ` character."
        ElseIf InStr(sProjectName, "#", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the # character."
        ElseIf InStr(sProjectName, "%", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the % character."
        ElseIf InStr(sProjectName, "^", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ^ character."
        ElseIf InStr(sProjectName, "&", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the & character."
        ElseIf InStr(sProjectName, "*", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the * character."
        ElseIf InStr(sProjectName, "+", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the + character."
        ElseIf InStr(sProjectName, "{", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the { character."
        ElseIf InStr(sProjectName, "}", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the } character."
        ElseIf InStr(sProjectName, "[", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the [ character."
        ElseIf InStr(sProjectName, "]", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ] character."
        ElseIf InStr(sProjectName, "\", CompareMethod.Text) > 0 Then
            ' VB strings do not escape backslashes, so this message shows two backslash
            ' characters.
            sError = "The project name cannot contain the \\ character."
        ElseIf InStr(sProjectName, "|", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the | character."
        ElseIf InStr(sProjectName, "'", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ' character."
        ElseIf InStr(sProjectName, ":", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the : character."
        ElseIf InStr(sProjectName, ";", CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain the ; character."
        ElseIf InStr(sProjectName, ChrW(&H22), CompareMethod.Text) > 0 Then
            sError = "The project name cannot contain double quotes."
        ElseIf sProjectName.Length > 40 Then
            sError = "The project name cannot be longer than 40 characters."

        ElseIf Directory.Exists(sProjectPath) = True Then
            ' this should be the last condition in this if/else block
            ' other conditions should be passed over before reaching it
            sError = "The project '" & sProjectName & "' exists. Please choose another name."
        End If

        ' only allow ASCII letters
        iLength = sProjectName.Length
        ' This loop runs after the checks and overwrites any earlier message with one naming the
        ' last character above code 127. Example: "Café" yields the message for "é".
        For iChar = 1 To iLength
            sChar = Mid(sProjectName, iChar, 1)
            If AscW(sChar) > 127 Then sError = "The project name cannot contain the character: " & sChar
        Next

        If sError <> "" Then
            Return sError
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Reports whether the demo accounts admin and user have passwords. Both flags start as True
    ''' and turn False only when the row exists and its password is empty, so a missing account
    ''' counts as having a password.
    ''' </summary>
    Public Sub CheckDemoPasswords(ByVal cn As Object, ByRef bAdminHasPassword As Boolean, ByRef bUserHasPassword As Boolean)

        Dim sSQL As String
        Dim cmd As Object
        Dim gread As Object
        bAdminHasPassword = True
        bUserHasPassword = True

        sSQL = "Select * from [_employees] where [username] = 'admin'" & _Misc.CollateNoCase(cn)
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        If gread.Read = True Then
            If "" & gread.Item("password") = "" Then
                bAdminHasPassword = False
            End If
        End If
        gread.Close()
        cmd.Dispose()

        ' Check if user has a password
        sSQL = "Select * from [_employees] where [username] = 'user'" & _Misc.CollateNoCase(cn)
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        gread = cmd.ExecuteReader
        If gread.Read = True Then
            If "" & gread.Item("password") = "" Then
                bUserHasPassword = False
            End If
        End If
        gread.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Replaces whatever response is buffered with a readable startup error page. Known exception
    ''' messages get an explanatory line, and the raw exception message is always appended.
    ''' </summary>
    Public Sub ShowStartupError(sRootPath As String, sProjectName As String, Response As HttpResponse, ex As Exception)

        Response.Clear()

        Dim sError As String

        ' Order matters: the two checks that mention application.sdf must come before the general
        ' Win32 check, because their messages also contain the Win32 text.
        If InStr(ex.Message, "Access to the database file is not allowed", CompareMethod.Text) > 0 _
            And InStr(ex.Message, "application.sdf", CompareMethod.Text) > 0 Then
            sError = "The application database is readonly. <a href=""https://help.product.example/installation/assigning-write-permissions"" target=""_top"">Click here</a> for instructions to assign write permissions."
        ElseIf InStr(ex.Message, "is not a valid Win32 application", CompareMethod.Text) > 0 _
            And InStr(ex.Message, "application.sdf", CompareMethod.Text) > 0 Then
            sError = "The project database is readonly. <a href=""https://help.product.example/installation/assigning-write-permissions"" target=""_top"">Click here</a> for instructions to assign write permissions."
        ElseIf InStr(ex.Message, "is not a valid Win32 application", CompareMethod.Text) > 0 Then
            sError = "The 'Enable 32-bit' property is not enabled. Change the 'Enable 32-Bit Applications' property to 'true' for DefaultAppPool in IIS."
        ElseIf InStr(ex.Message, "Cannot open database", CompareMethod.Text) > 0 _
            And InStr(ex.Message, "requested by the login", CompareMethod.Text) > 0 Then
            sError = "Cannot open SQL Server database. This error usually means that the SQL Server database was not found."
        Else
            sError = ""
        End If

        sError = sError & "<br/><br/>" & ex.Message

        If File.Exists(sRootPath & sProjectName & "\data\sqlserver.txt") = True Then
            sError = sError & "<br/><br/>SQL Server connection settings can be edited in {project}\data\sqlserver.txt<br/><br/>"
        End If

        sError = "<div style=""font-family:'Segoe UI Light','Segoe UI', Arial; font-size:18px; margin:20px;"">Error: " & sError & "</br></br></div>"


        Response.Write(sError)
        ' Response.End stops the rest of the request, so nothing after a call to this sub runs.
        Response.End()

    End Sub

    ''' <summary>
    ''' Turns an uploaded archive name into a free full folder path under sRootPath. The last 8
    ''' characters are dropped: "Budget1a2b.zip" (14 characters) gives "Budget". A name shorter than
    ''' 8 characters makes Left throw. The listed characters are then replaced, so "Q1/Q2" becomes
    ''' "Q1_Q2".
    ''' </summary>
    Public Function GetProjectFolderName(sRootPath As String, sFilename As String) As String

        Dim s, sName As String
        Dim i As Integer

        ' sFilename example: abc123.zip
        ' strip off the last 8 characters (the code) to get the project folder name to create
        sName = Left(sFilename, Len(sFilename) - 8)

        ' replace unsupported characters in project name
        sName = Replace(sName, "<", " _")
        sName = Replace(sName, ">", "_")
        sName = Replace(sName, "?", "_")
        sName = Replace(sName, ".", "_")
        sName = Replace(sName, "/", "_")
        sName = Replace(sName, "`", "_")
        sName = Replace(sName, "#", "_")
        sName = Replace(sName, "%", "_")
        sName = Replace(sName, "^", "_")
        sName = Replace(sName, "&", "_")
        sName = Replace(sName, "*", "_")
        sName = Replace(sName, "+", "_")
        sName = Replace(sName, "{", "_")
        sName = Replace(sName, "}", "_")
        sName = Replace(sName, "[", "_")
        sName = Replace(sName, "]", "_")
        sName = Replace(sName, "\", "_")
        sName = Replace(sName, "|", "_")
        sName = Replace(sName, "'", "_")
        sName = Replace(sName, ":", "_")
        sName = Replace(sName, ";", "_")

        s = sRootPath & sName

        Dim sf As New DirectoryInfo(sRootPath & sName)
        ' Taken names get a numeric suffix: if "Budget" and "Budget-1" both exist, "Budget-2" is
        ' returned. The returned value is the full path, not just the name.
        Do While sf.Exists
            i += 1
            s = sRootPath & sName & "-" & CStr(i)
            sf = New DirectoryInfo(s)
        Loop

        GetProjectFolderName = s

    End Function

    ''' <summary>
    ''' Extracts a zip into ExtractDir, creating folders as needed and overwriting any files already
    ''' there.
    ''' </summary>
    Public Sub ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String)

        ' prevent directory traversal, see extraction code below

        Dim extractRoot As String = System.IO.Path.GetFullPath(ExtractDir) _
        .TrimEnd(System.IO.Path.DirectorySeparatorChar) _
        & System.IO.Path.DirectorySeparatorChar

        ' extractRoot ends with a separator so that the prefix test is exact. For example,
        ' "C:\x\proj2\a" does not count as inside "C:\x\proj".
        Using archive As ZipArchive = ZipFile.OpenRead(zipFilename)
            For Each entry As ZipArchiveEntry In archive.Entries

                ' normalize separators to forward slash
                Dim relativePath As String = entry.FullName.Replace("\"c, "/"c)
                ' Each entry is combined with ExtractDir and resolved with GetFullPath, so "..\"
                ' segments are applied before the prefix test.
                Dim destinationPath As String = System.IO.Path.GetFullPath(
                System.IO.Path.Combine(ExtractDir, relativePath))


                ' prevent directory traversal
                If Not destinationPath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                    ' Example: an entry "../outside.txt" resolves above ExtractDir and throws
                    ' IOException. Entries extracted before it stay on disk.
                    Throw New IOException(
                    "Zip entry '" & entry.FullName &
                    "' would extract outside the target directory."
                )
                End If


                ' directory entry
                If relativePath.EndsWith("/") Then
                    ' Entry names ending in "/" are folders; they only create the directory and
                    ' extract no file.
                    If Not Directory.Exists(destinationPath) Then
                        Directory.CreateDirectory(destinationPath)
                    End If
                Else
                    ' file entry
                    Dim parentDir As String =
                    System.IO.Path.GetDirectoryName(destinationPath)

                    If Not Directory.Exists(parentDir) Then
                        Directory.CreateDirectory(parentDir)
                    End If

                    entry.ExtractToFile(destinationPath, True)
                End If

            Next
        End Using

    End Sub

    ''' <summary>
    ''' Writes the session's hosted account id into the project's data\hostedaccountid.txt,
    ''' replacing any earlier content. Nothing is written while the session value is empty, and the
    ''' data folder must already exist.
    ''' </summary>
    Public Sub RecordHostedAccountID(ByVal sRootPath As String, ByVal sProjectName As String, page As Page)

        ' sHostedAccountID was obtained during GetHostedAccountFromCookie earlier in Page_Load and saved in the Session variable
        ' Save the session variable 'hostedaccountid' into the project's data\hostedaccountid.txt file

        If page.Session("hostedaccountid") <> "" Then
            ' GetProjectAccountID is called for each project in the hosted listing, and the id it
            ' returns decides whether a non-admin account sees that project.
            Dim sFile As StreamWriter = New StreamWriter(sRootPath & sProjectName & "\data\hostedaccountid.txt")
            sFile.Write(page.Session("hostedaccountid"))
            sFile.Close()
        End If

    End Sub


End Module
