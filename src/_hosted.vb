Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Module _Hosted

    ''' <summary>
    ''' Adds up the byte length of every file under physicalPath by calling itself on each
    ''' subdirectory, so the result covers the whole tree; for example, files of 100 and 200 bytes
    ''' plus one subfolder totalling 50 gives 350. The total is a Double so large trees do not
    ''' overflow an Integer, and DirectoryInfo throws if the path does not exist.
    ''' </summary>
    Public Function GetFolderSize(ByVal physicalPath As String) As Double
        'this function resursively searches a folder for all files and returns the total size 
        Dim totalSize As Double = 0
        Dim di As New System.IO.DirectoryInfo(physicalPath)
        ' Both arrays are typed as Array, so the For Each loops below cast each element to
        ' FileInfo or DirectoryInfo.
        Dim fiArray As Array = di.GetFiles()
        Dim diArray As Array = di.GetDirectories()

        Dim fi As System.IO.FileInfo
        For Each fi In fiArray
            totalSize = totalSize + fi.Length
        Next

        Dim dri As System.IO.DirectoryInfo
        For Each dri In diArray
            ' Recursion goes as deep as the folders are nested, and each level returns its own
            ' subtotal.
            totalSize = totalSize + GetFolderSize(dri.FullName)
        Next
        fiArray = Nothing
        diArray = Nothing
        fi = Nothing
        dri = Nothing

        Return totalSize
    End Function

    ''' <summary>
    ''' Creates a new random token and writes it into the hosted_token column of the account row.
    ''' Because the column holds one value, this overwrites any token stored before it, and an
    ''' earlier token then no longer matches in ValidateHostedToken.
    ''' </summary>
    Public Function IssueHostedToken(sAccountID As String, cn_Application As Object) As String
        'Generate arbitrary token for hosted app, PER DEVICE
        'The only way to create a new token is to log in with an account name and password
        'The token is saved as a cookie, and will work until the cookie is deleted or the _account row is deleted
        'NOTE: The SAME token can be given to logged in administrators
        Dim random As New RNGCryptoServiceProvider()
        ' 32 bytes from the cryptographic generator become a 44-character Base64 string (11 groups
        ' of 3 bytes, each shown as 4 characters).
        Dim token As Byte() = New Byte(31) {}
        random.GetBytes(token)
        random.Dispose()
        Dim sToken As String = Convert.ToBase64String(token)

        ' cn_Application is late-bound. It must offer CreateCommand with Parameters.AddWithValue,
        ' as the SQLiteConnection from GetHostedAccountFromCookie does.
        Dim cm = cn_Application.CreateCommand
        cm.CommandText = "UPDATE [_Accounts] SET [hosted_token] = @token WHERE [id] = @id"
        cm.Parameters.AddWithValue("@token", sToken)
        cm.Parameters.AddWithValue("@id", sAccountID)
        ' If no row has this id, nothing is updated, but the token is still returned to the
        ' caller.
        cm.ExecuteNonQuery()
        cm.Dispose()

        Return sToken
    End Function

    Public Function ValidateHostedToken(sEmail As String, sToken As String, cn_Application As Object) As String
        'Checks the hosted token, and deviceinfo
        'If OK, returns account id
        'OK if valid, doesn'T need to bind to device
        If sToken = "" Or sEmail = "" Then Return ""

        Dim cm = cn_Application.CreateCommand
        ' Both the account name and the token must match the same row, so a token issued to one
        ' account cannot be used with another account name.
        cm.CommandText = "SELECT [id] FROM [_Accounts] WHERE [accountname] = @accountname AND [hosted_token] = @token"
        cm.Parameters.AddWithValue("@accountname", sEmail)
        cm.Parameters.AddWithValue("@token", sToken)
        Dim reader = cm.ExecuteReader
        Dim sAccountID As String = ""
        If reader.Read Then
            ' Concatenating with "" turns the id into a string and turns a null column into "".
            ' Only the first matching row is read.
            sAccountID = "" & reader.Item("id")
        End If
        reader.Close()
        cm.Dispose()

        Return sAccountID
    End Function

    ''' <summary>
    ''' Finds the row by account name, then checks the password in one of two ways depending on how
    ''' the stored value looks. It returns "" if there is no row or no match.
    ''' </summary>
    Public Function ValidateHostedAccountName(sEmail As String, sPassword As String, cn_Application As Object) As String
        'returns id if account/password combination is valid, otherwise ""
        Dim sAccountID As String = ""
        Dim sql As String, cm As Object, reader As Object
        sql = "Select [id], [password] from [_accounts] where [accountname] = @accountname"
        cm = cn_Application.CreateCommand
        cm.CommandText = sql
        cm.Parameters.AddWithValue("@accountname", sEmail)
        reader = cm.ExecuteReader
        If reader.Read = True Then
            Dim sDBPwd As String = "" & reader.Item("password")
            Dim sDBAccountID As String = "" & reader.Item("id")
            ' For prefixed stored values, the supplied password is first passed through
            ' DecryptSecure. An empty result rejects the login before VerifyPassword runs.
            If sDBPwd.StartsWith("~PB~") Then
                'Account password - current, validate
                Dim sNotHashed As String = _Misc.Crypto.DecryptSecure(sPassword)
                If sNotHashed <> "" Then
                    If _Misc.Crypto.VerifyPassword(sNotHashed, sDBPwd) Then
                        sAccountID = sDBAccountID
                    End If
                End If
            Else
                'Old-style unsecured password (not hashed), used by older hosted installations
                'if match, convert to hash and update
                If sPassword = sDBPwd Then
                    ' The account id is set before the stored value is rewritten, so a failure
                    ' inside the Try below does not undo a successful login.
                    sAccountID = sDBAccountID
                    'Convert password to hashed password
                    Dim sNotHashed As String = _Misc.Crypto.DecryptSecure(sDBPwd)
                    If sNotHashed <> "" Then
                        'Update password
                        Try
                            ' This second command runs while the first reader is still open on the
                            ' same connection.
                            Dim cm2 = cn_Application.CreateCommand
                            cm2.CommandText = "UPDATE [_Accounts] SET [password] = @pwd WHERE [id] = @id"
                            cm2.Parameters.AddWithValue("@pwd", _Misc.Crypto.HashPassword(sNotHashed))
                            cm2.Parameters.AddWithValue("@id", sDBAccountID)
                            cm2.ExecuteNonQuery()
                            cm2.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        End If
        reader.Close()
        cm.Dispose()

        Return sAccountID
    End Function
    Public Function ValidateHostedAccountInfo(sAccountID As String, sAccountName As String, bNewRecord As Boolean, cn_Application As Object) As String
        'returns an error message if the account name is blank or already used, otherwise ""
        If Trim(sAccountName) = "" Then Return "Error: Account name cannot be blank."
        Dim sql As String, cm As Object, reader As Object
        ' For an existing record, its own id is excluded, so saving a record under its current
        ' name is not a duplicate. For example, id 5 keeping the name "sales" finds no other row.
        If bNewRecord = False Then
            sql = "Select * from [_Accounts] where not [id] = @accountid and [accountname] = @accountname"
        Else
            sql = "Select * from [_Accounts] where [accountname] = @accountname"
        End If
        cm = cn_Application.CreateCommand
        cm.CommandText = sql
        ' @accountid is added even for the new-record query, which does not reference it.
        cm.Parameters.AddWithValue("@accountid", sAccountID)
        cm.Parameters.AddWithValue("@accountname", sAccountName)
        reader = cm.ExecuteReader()
        ' Any one matching row is enough to reject the name.
        If reader.Read = True Then
            reader.Close()
            Return "Error: Account name '" & sAccountName & "' already exists."
        End If
        reader.Close()
        cm.Dispose()
        Return ""
    End Function

    ''' <summary>
    ''' Only runs when the hosted.txt marker file exists and there is an account-name cookie. It
    ''' tries the token cookie first, then falls back to the password cookie. A successful password
    ''' check issues a fresh token and empties the password cookie. If both checks fail, all three
    ''' cookies are emptied.
    ''' </summary>
    Public Sub GetHostedAccountFromCookie(sRootPath As String, page As Web.UI.Page)
        'Checks whether a valid token exists in cookies
        'If yes, sets page.session("hostedaccountid") to matching _account record
        Dim sEmail As String = ""
        Dim sPassword As String = ""
        Dim cn_Application As SQLiteConnection = Nothing
        ' The session value is cleared first, so every path that does not validate leaves the
        ' session with no account.
        page.Session("hostedaccountid") = ""
        If IO.File.Exists(sRootPath & "_engine\hosted.txt") Then
            If Not IsNothing(page.Request.Cookies("obbelia_hostedaccountname")) Then
                sEmail = page.Request.Cookies("obbelia_hostedaccountname").Value
            End If
            Dim sToken As String = ""
            If Not IsNothing(page.Request.Cookies("obbelia_hostedtoken")) Then
                sToken = page.Request.Cookies("obbelia_hostedtoken").Value
            End If
            If Not IsNothing(page.Request.Cookies("obbelia_hostedpassword")) Then
                'password is not saved on the server, cookie only!
                sPassword = page.Request.Cookies("obbelia_hostedpassword").Value
            End If
            ' Without an account-name cookie, nothing is checked, no connection is opened and the
            ' cookies are left as they are.
            If sEmail <> "" Then
                'Opens cn_application
                cn_Application = _Misc.OpenAppDb(sRootPath)
                'Validate Token
                Dim sAccountID As String
                If sToken <> "" Then
                    sAccountID = ValidateHostedToken(sEmail, sToken, cn_Application)
                End If
                'Else, validate password
                If sAccountID = "" AndAlso sPassword <> "" Then
                    sAccountID = ValidateHostedAccountName(sEmail, sPassword, cn_Application)
                    If sAccountID <> "" Then
                        'Issue new token
                        Dim sTokenNew = IssueHostedToken(sAccountID, cn_Application)
                        ' The new token is written to the token cookie. The password cookie is
                        ' replaced with an empty value, so the next request is checked by token
                        ' rather than by password.
                        _Misc.SetSecureCookie(page.Response, "obbelia_hostedtoken", sTokenNew, 60)
                        _Misc.SetSecureCookie(page.Response, "obbelia_hostedpassword", "", -1)
                    End If
                End If
                If sAccountID <> "" Then
                    page.Session("hostedaccountid") = sAccountID
                Else
                    ' After a failed check, all three cookies are emptied so later requests do not
                    ' send the same credentials again.
                    _Misc.SetSecureCookie(page.Response, "obbelia_hostedaccountname", "", -1)
                    _Misc.SetSecureCookie(page.Response, "obbelia_hostedtoken", "", -1)
                    _Misc.SetSecureCookie(page.Response, "obbelia_hostedpassword", "", -1)
                End If
                'Closes cn_application
                cn_Application.Close()
            End If
        End If
    End Sub

    Public Sub GetProjectHostedAccount(sRootPath As String, sProjectName As String, page As Web.UI.Page)
        'Hosted projects can only be opened by the account that owns them
        'Expired accounts cannot open their projects
        Dim cn_Application As SQLiteConnection = Nothing
        'Open Application DB
        Dim sProjectAccountID As String = GetProjectAccountID(sRootPath, sProjectName)
        cn_Application = _Misc.OpenAppDb(sRootPath)
        Dim sAccountID As String = "" & page.Session("hostedaccountid")

        'If account id and project account id are different, projectaccountid cannot be opened
        If (sProjectAccountID <> "" AndAlso sAccountID <> sProjectAccountID) Then
            page.Response.Clear()
            page.Response.Write("<div style=""padding:20px;font-size:18px;font-family:'Segoe UI Light', 'Segoe UI', Arial;"">This project cannot be opened.<br/><br/> Your account does not have access to this project. <a href=""../_engine/default.aspx"">Back to project list</a>.</div>")
            ' Response.End stops request processing here, so the expiry check and the Close below
            ' do not run on this path.
            page.Response.End()
        End If

        'if projectaccountid is expired, can't be opened
        If LCase(Left(_Startup.GetHostedAccountStatus(sProjectAccountID, cn_Application, "", ""), 7)) = "expired" Then
            page.Response.Clear()
            page.Response.Write("<div style=""padding:20px;font-size:18px;font-family:'Segoe UI Light', 'Segoe UI', Arial;"">This project cannot be opened.<br/><br/> The account has expired. Click the subscribe button on the <a href=""../_engine/default.aspx"">project list screen</a>.</div>")
            page.Response.End()
        End If
        cn_Application.Close()
    End Sub

    Public Sub AddEventToHostedLog(sRootPath As String, sEvent As String, page As Web.UI.Page)
        ' Each event becomes one line holding the time, the account name from the cookie and the
        ' event text.
        Dim sFilePath As String = sRootPath & "_engine\HostedLog.htm"
        Dim sEmail As String = ""
        Dim sNow As String = Now.ToString
        If Not IsNothing(page.Request.Cookies("obbelia_hostedaccountname")) Then
            sEmail = page.Request.Cookies("obbelia_hostedaccountname").Value
        End If
        ' Both the account name and the event are HTML-encoded because the log is an HTML file,
        ' with lines separated by </br>.
        Dim sMsg As String = sNow & " - " & HttpUtility.HtmlEncode(sEmail) & " - " & HttpUtility.HtmlEncode(sEvent) & "</br>"

        If Not IO.File.Exists(sFilePath) Then
            Using sw As IO.StreamWriter = IO.File.CreateText(sFilePath)
                sw.WriteLine(sMsg)
            End Using
        Else
            Using sw As IO.StreamWriter = IO.File.AppendText(sFilePath)
                sw.WriteLine(sMsg)
            End Using
        End If
    End Sub

    Public Sub AddtoHostedEmailList(sRootPath As String, sEmail As String, sCompany As String, sFullName As String)
        'adds a new line to the email list
        Dim sFilePath As String = sRootPath & "_engine\HostedEmailList.csv"
        ' Writes one line per call, in the order email, company, full name, with values joined as
        ' given.
        Dim sMsg As String = sEmail & "," & sCompany & "," & sFullName

        If Not IO.File.Exists(sFilePath) Then
            Using sw As IO.StreamWriter = IO.File.CreateText(sFilePath)
                sw.WriteLine(sMsg)
            End Using
        Else
            Using sw As IO.StreamWriter = IO.File.AppendText(sFilePath)
                sw.WriteLine(sMsg)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Builds a dropdown whose toggle shows the account name. Its two menu items call
    ''' ShowHostedAccountDetail with the account id and HostedSignOut. Both values are inserted into
    ''' the markup as given.
    ''' </summary>
    Public Function ShowHostedLoginProfile(sAccountID As String, sHostedAccountName As String, page As Web.UI.Page) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("")

        'User name dropdown
        sb.Append("<div class=""dropdown"" style=""cursor:pointer"">")
        sb.Append("<span id=""spanHostedAccountName"" class=""dropdown-toggle"" data-toggle=""dropdown"">")
        sb.Append(sHostedAccountName)
        sb.Append(" <span class=""caret""></span></span>")
        sb.Append("<ul class=""dropdown-menu dropdown-menu-right"">")

        'Dropdown menu items
        sb.Append("<li><a class='dropdown-item' onclick=""ShowHostedAccountDetail('" & sAccountID & "')""> Edit Profile</a></li>")
        sb.Append("<li><a class='dropdown-item' onclick=""HostedSignOut()""> Sign Out</a></li>")

        sb.Append("</ul>")
        sb.Append("</div>")

        Return sb.ToString
    End Function

    Public Function GetProjectAccountID(sRootPath As String, sProjectName As String) As String
        'Reads the project account id from data\hostedaccountid.txt
        'Returns "" if the file is missing, "-1" if the id is invalid
        Dim sProjectAccountID As String = ""

        ' A missing file leaves the id as "". A file that is empty or holds only spaces also ends
        ' up as "" after Trim.
        If IO.File.Exists(sRootPath & sProjectName & "\data\hostedaccountid.txt") Then
            Dim sr As New System.IO.StreamReader(sRootPath & sProjectName & "\data\hostedaccountid.txt")
            sProjectAccountID = sr.ReadToEnd
            sr.Close()
        End If
        sProjectAccountID = Trim(sProjectAccountID)
        ' Length is checked before the pattern. Any value over 100 characters returns "-1",
        ' whatever it contains.
        If sProjectAccountID.Length > 100 Then
            Return "-1"
        End If
        'Ensure project account id is only letters and numbers
        If Text.RegularExpressions.Regex.IsMatch(sProjectAccountID, "[^a-zA-Z0-9\-_]") Then
            'Fix for error, likely caused by hostedsubscriptionupdate.aspx
            Return "-1"
        End If
        Return sProjectAccountID
    End Function

    Public Sub DeleteExpiredAccounts(sRootPath As String, page As Web.UI.Page)
        ' Each array starts with one unused slot at index 0. Entries are appended from index 1
        ' with ReDim Preserve, which is why both delete loops start at 1.
        Dim aProjectFolders(0) As String
        Dim aAccountIDs(0) As String
        Dim aDeleteAccountIDs(0) As String
        Dim aDeleteAccountNames(0) As String
        Dim sTempFolder As String, sTempAccountID As String, sTempStatus As String
        Dim iArrayCount As Integer
        Dim sql As String, cm As Object, reader As Object

        Dim cn_Application As SQLiteConnection = _Misc.OpenAppDb(sRootPath)
        Dim dir As New IO.DirectoryInfo(sRootPath)
        For Each directory In dir.GetDirectories()
            sTempFolder = directory.Name
            'Skip template folders and any folder that does not contain a project.sdf/db
            If UCase(Left(sTempFolder, 9)) <> "TEMPLATE_" And
                    (IO.File.Exists(sRootPath & sTempFolder & "\data\project.sdf") Or
                     IO.File.Exists(sRootPath & sTempFolder & "\data\project.db")) Then
                sTempAccountID = GetProjectAccountID(sRootPath, sTempFolder)
                sTempStatus = _Startup.GetHostedAccountStatus(sTempAccountID, cn_Application, "", "")
                ' Unlike GetProjectHostedAccount, this test is case-sensitive. The text after the
                ' seventh character is read as a day count: "expired-45" gives -45, which is below
                ' -30, so the folder is queued, while "expired-30" is kept.
                If Left(sTempStatus, 7) = "expired" Then
                    ' IsNumeric guards CInt, so a status with no number after "expired" is skipped
                    ' rather than throwing.
                    If IsNumeric(Mid(sTempStatus, 8)) Then
                        If CInt(Mid(sTempStatus, 8)) < -30 Then
                            'Account expired more than 30 days ago
                            iArrayCount = UBound(aProjectFolders) + 1
                            ReDim Preserve aProjectFolders(iArrayCount)
                            ReDim Preserve aAccountIDs(iArrayCount)
                            aProjectFolders(iArrayCount) = sTempFolder
                            aAccountIDs(iArrayCount) = sTempAccountID
                        End If
                    End If
                End If
            End If
        Next

        'Delete from folders
        For i = 1 To aProjectFolders.Length - 1
            ' Existence is checked again before deleting. The database file is deleted first, then
            ' the whole folder recursively.
            If IO.Directory.Exists(sRootPath & aProjectFolders(i)) And (IO.File.Exists(sRootPath & aProjectFolders(i) & "\data\project.sdf") Or IO.File.Exists(sRootPath & aProjectFolders(i) & "\data\project.db")) Then
                Try
                    If System.IO.File.Exists(sRootPath & aProjectFolders(i) & "\data\project.sdf") Then
                        System.IO.File.Delete(sRootPath & aProjectFolders(i) & "\data\project.sdf")
                    End If
                    If System.IO.File.Exists(sRootPath & aProjectFolders(i) & "\data\project.db") Then
                        System.IO.File.Delete(sRootPath & aProjectFolders(i) & "\data\project.db")
                    End If
                    IO.Directory.Delete(sRootPath & aProjectFolders(i), True)
                    AddEventToHostedLog(sRootPath, "Deleted expired project: " & aProjectFolders(i), page)
                Catch ex As Exception
                    AddEventToHostedLog(sRootPath, "Delete expired project failed: " & aProjectFolders(i), page)
                End Try
            End If
        Next

        'Delete from _accounts
        sql = "SELECT * FROM _Accounts WHERE (Payment = '') OR (Payment IS NULL)"
        cm = cn_Application.CreateCommand
        cm.CommandText = sql
        reader = cm.ExecuteReader
        ' Ids are collected while the reader is open. The deletes run only after it is closed,
        ' each with its own command.
        Do While reader.Read
            sTempStatus = _Startup.GetHostedAccountStatus("" & reader.Item("id"), cn_Application, "", "")
            If Left(sTempStatus, 7) = "expired" Then
                If IsNumeric(Mid(sTempStatus, 8)) Then
                    If CInt(Mid(sTempStatus, 8)) < -30 Then
                        'Account expired more than 30 days ago
                        iArrayCount = UBound(aDeleteAccountIDs) + 1
                        ReDim Preserve aDeleteAccountIDs(iArrayCount)
                        ReDim Preserve aDeleteAccountNames(iArrayCount)
                        aDeleteAccountIDs(iArrayCount) = "" & reader.Item("id")
                        aDeleteAccountNames(iArrayCount) = "" & reader.Item("AccountName")
                    End If
                End If
            End If
        Loop
        reader.Close()
        cm.Dispose()

        ' Account rows are deleted whether or not a project folder for that account was found in
        ' the folder phase.
        For i = 1 To aDeleteAccountIDs.Length - 1
            sql = "DELETE FROM [_Accounts] WHERE [id] = @accountid"
            cm = cn_Application.CreateCommand
            cm.CommandText = sql
            cm.Parameters.AddWithValue("@accountid", aDeleteAccountIDs(i))
            cm.ExecuteNonQuery()
            cm.Dispose()
            AddEventToHostedLog(sRootPath, "Deleted expired account: " & aDeleteAccountNames(i), page)
        Next

        cn_Application.Close()
    End Sub

End Module
