' Keeps a project's side-menu contents tree up to date and holds a set of web and data helpers
' around it. The menu is stored as JSON in the [_contents] table and is parsed into nested
' dictionaries whose "children" are ArrayLists. The recursive search and insert helpers walk that
' tree in place, and the updated tree is written back to the table. The CSRF helpers share one
' session key and one protected browser cookie, so EnsureCSRFToken has to issue the token before
' ValidateCSRFToken can accept a request. Other routines issue stored auth tokens, set cookies,
' resize images, validate names, check a project lock file and copy a SQL Server database into a
' new SQL Compact file.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Runtime.Caching
Imports System.Net
Imports Microsoft.Identity.Client
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Module _Misc

    ''' <summary>
    ''' Loads the menu JSON, adds any missing tool pages, admin pages and the Staff node, and writes
    ''' the JSON back only when something was added. A second run finds every key already present,
    ''' leaves bSave False and issues no UPDATE. Empty JSON, a null parse result or a root without
    ''' "children" makes the method do nothing.
    ''' </summary>
    Public Sub ResetSideMenuContents(ByVal cn)
        Dim sJson As String = _Contents.GetContentsJSON(cn)
        If String.IsNullOrEmpty(sJson) = False Then
            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer()
            ser.MaxJsonLength = Int32.MaxValue 'avoids "Then length of the string exceeds the value set on the maxJsonLength property" on large JSON strings
            Dim oContents As Dictionary(Of String, Object) = ser.Deserialize(Of Dictionary(Of String, Object))(sJson)
            If Not oContents Is Nothing Then
                If oContents.ContainsKey("children") = True Then
                    ' Set by any of the three steps below; it gates the single UPDATE at the end.
                    Dim bSave As Boolean = False

                    '0. find the default admin security group - where we want to make sure new tools get added.  Aka "Administrator"
                    Dim sAdminGroup As String = ContentsFindParentOfKey(oContents("children"), "tool_settings")

                    '1. Tools - insure these tools exist, and add any new ones that don't.
                    Dim lChecks As New List(Of String())
                    ' Each entry is {key, title, icon}, and the loops read indexes 0, 2 and 1 in
                    ' that shape.
                    lChecks.Add(New String() {"tool_userreports", "Reports", "../_engine/images/pageicon_report.png"})
                    lChecks.Add(New String() {"tool_adminreports", "Admin Reports", "../_engine/images/pageicon_report.png"})
                    lChecks.Add(New String() {"tool_exporttopdf", "Export to PDF", "../_engine/images/pageicon_exportpdf.png"})
                    lChecks.Add(New String() {"tool_printfloors", "Print Floors", "../_engine/images/pageicon_print.png"})
                    lChecks.Add(New String() {"tool_exporttojpg", "Export to JPG", "../_engine/images/pageicon_exportjpg.png"})
                    lChecks.Add(New String() {"tool_spaceanalytics", "Space Analytics", "../_engine/images/pageicon_report.png"})

                    ' The key is searched in the whole tree, not only in folder_tools, so a tool
                    ' that was moved to another folder is not added again. If no node has the key
                    ' folder_tools, nothing is inserted, but bSave is still set and the unchanged
                    ' tree is written back.
                    For Each oItem As String() In lChecks
                        If ContentsKeyExists(oContents("children"), oItem(0)) = False Then
                            Dim oNew As New Dictionary(Of String, Object)
                            oNew("icon") = oItem(2)
                            oNew("key") = oItem(0)
                            oNew("title") = oItem(1)
                            ContentsAddPage_FindFolder(oContents("children"), "folder_tools", oNew)
                            bSave = True
                        End If
                    Next

                    '2. System - like tools but only for Admin role
                    If sAdminGroup <> "" Then
                        ' These pages go under the node named by sAdminGroup; when that lookup
                        ' yields an empty key, this whole step is skipped.
                        Dim lChecks2 As New List(Of String())
                        lChecks2.Add(New String() {"tool_settings", "Project Settings", "../_engine/images/pageicon_settings.png"})
                        lChecks2.Add(New String() {"tool_securitygroups", "Security Groups", "../_engine/images/pageicon_securitygroups.png"})
                        lChecks2.Add(New String() {"tool_import", "Import", "../_engine/images/pageicon_import.png"})
                        lChecks2.Add(New String() {"tool_backup", "Backup", "../_engine/images/pageicon_backup.png"})
                        lChecks2.Add(New String() {"tool_about", "About", "../_engine/images/pageicon_about.png"})
                        lChecks2.Add(New String() {"tool_recyclebin", "Recycle Bin", "../_engine/images/pageicon_tools.png"})

                        For Each oItem As String() In lChecks2
                            If ContentsKeyExists(oContents("children"), oItem(0)) = False Then
                                Dim oNew As New Dictionary(Of String, Object)
                                oNew("icon") = oItem(2)
                                oNew("key") = oItem(0)
                                oNew("title") = oItem(1)
                                ' The folder match lowercases each node's key before comparing, so
                                ' sAdminGroup only matches if it is itself lowercase.
                                ContentsAddPage_FindFolder(oContents("children"), sAdminGroup, oNew)
                                bSave = True
                            End If
                        Next
                    End If

                    '3. Staff - if missing, insert "Staff" node before "folder_tools" node
                    If ContentsKeyExists(oContents("children"), "list_staff") = False Then
                        Dim oStaffNode As New Dictionary(Of String, Object)
                        oStaffNode("icon") = "../_engine/images/pageicon_staff.png"
                        oStaffNode("key") = "list_staff"
                        oStaffNode("title") = "Staff"

                        ' Staff is placed among the top-level children only, although the
                        ' existence check above searched every level.
                        Dim lChildren As ArrayList = TryCast(oContents("children"), ArrayList)
                        If lChildren IsNot Nothing Then
                            ' Defaults to appending. For example, root children [A, folder_tools,
                            ' B] become [A, Staff, folder_tools, B], and [A, B] becomes [A, B,
                            ' Staff].
                            Dim nInsertAt As Integer = lChildren.Count
                            For n As Integer = 0 To lChildren.Count - 1
                                Dim oChild As Dictionary(Of String, Object) = TryCast(lChildren(n), Dictionary(Of String, Object))
                                ' Prefixing "" turns a Nothing key into an empty string, so LCase
                                ' does not fail on it.
                                If oChild IsNot Nothing AndAlso oChild.ContainsKey("key") AndAlso LCase("" & oChild("key")) = "folder_tools" Then
                                    nInsertAt = n
                                    Exit For
                                End If
                            Next
                            lChildren.Insert(nInsertAt, oStaffNode)
                            bSave = True
                        End If
                    End If

                    'save contents if changed
                    If bSave = True Then
                        ' The entire tree is re-serialized and replaces the single row named
                        ' 'contents'. The JSON goes in as a parameter rather than being
                        ' concatenated into the SQL.
                        sJson = ser.Serialize(oContents)
                        Dim sSQL As String = "UPDATE [_contents] SET [value] = @json WHERE [name] = 'contents'"
                        ' cn is untyped, so CreateCommand and the calls after it are resolved at
                        ' run time through late binding.
                        Dim cm = cn.CreateCommand
                        cm.CommandText = sSQL
                        cm.Parameters.AddWithValue("@json", sJson)
                        cm.ExecuteNonQuery()
                        cm.Dispose()
                    End If


                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search over the nodes and their nested "children". Entries that are not
    ''' dictionaries are skipped, and a non-ArrayList level counts as not found. Node keys are
    ''' lowercased before comparison, so sKey must be lowercase: "tool_about" finds a node keyed
    ''' "Tool_About", but "Tool_About" finds nothing.
    ''' </summary>
    Private Function ContentsKeyExists(ByVal children As Object, ByVal sKey As String) As Boolean
        Dim lChildren As ArrayList = TryCast(children, ArrayList)
        If lChildren Is Nothing Then Return False

        For Each oNode As Object In lChildren
            Dim oDict As Dictionary(Of String, Object) = TryCast(oNode, Dictionary(Of String, Object))
            If oDict IsNot Nothing Then
                If oDict.ContainsKey("key") AndAlso LCase("" & oDict("key")) = sKey Then Return True
                If oDict.ContainsKey("children") Then
                    If ContentsKeyExists(oDict("children"), sKey) = True Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Appends the given page keys to the comma-separated [Hidden Pages] of every group except
    ''' 'admin', compared case-insensitively. All rows are read and the reader is closed before any
    ''' UPDATE runs, because ADO.NET connections generally refuse a second command while a reader is
    ''' open. Any exception ends the method quietly, and updates already executed stay applied.
    ''' </summary>
    Private Sub HidePagesForNonAdminGroups(ByVal cn As Object, ByVal pageKeys As List(Of String))
        Try
            Dim cmGroups = cn.CreateCommand
            cmGroups.CommandText = "SELECT [SecurityGroup_id], [Hidden Pages] FROM [_SecurityGroups] WHERE LOWER([SecurityGroup_id]) <> 'admin'"
            Dim rsGroups = cmGroups.ExecuteReader
            Dim lUpdates As New List(Of String())
            Do While rsGroups.Read
                Dim sGroupID As String = "" & rsGroups("SecurityGroup_id")
                Dim sHiddenPages As String = "" & rsGroups("Hidden Pages")
                Dim bChanged As Boolean = False
                For Each pageKey As String In pageKeys
                    ' Presence is a match on one comma-separated entry, not a substring of the list.
                    If Array.IndexOf(sHiddenPages.Split(","c), pageKey) = -1 Then
                        If sHiddenPages <> "" Then sHiddenPages &= ","
                        sHiddenPages &= pageKey
                        bChanged = True
                    End If
                Next
                ' Only groups whose list actually grew get an UPDATE.
                If bChanged = True Then lUpdates.Add(New String() {sGroupID, sHiddenPages})
            Loop
            rsGroups.Close()
            cmGroups.Dispose()

            For Each oUpdate As String() In lUpdates
                Dim cmUpdate = cn.CreateCommand
                cmUpdate.CommandText = "UPDATE [_SecurityGroups] SET [Hidden Pages] = @hidden WHERE [SecurityGroup_id] = @groupid"
                cmUpdate.Parameters.AddWithValue("@hidden", oUpdate(1))
                cmUpdate.Parameters.AddWithValue("@groupid", oUpdate(0))
                cmUpdate.ExecuteNonQuery()
                cmUpdate.Dispose()
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' String-to-string form of the folder insert. The original JSON comes back unchanged when
    ''' parsing fails, when there is no "children" root, or when no folder matches. Otherwise the
    ''' re-serialized tree comes back with the page appended. No duplicate check is made, so
    ''' repeated calls add the page again.
    ''' </summary>
    Private Function ContentsAddPage(ByVal sJson As String, ByVal sKey As String, ByVal sTitle As String, ByVal sIcon As String, ByVal sFolderKey As String) As String
        Try
            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer()
            ser.MaxJsonLength = Int32.MaxValue
            Dim oContents As Dictionary(Of String, Object) = ser.Deserialize(Of Dictionary(Of String, Object))(sJson)
            If oContents Is Nothing OrElse oContents.ContainsKey("children") = False Then Return sJson

            Dim oNewPage As New Dictionary(Of String, Object)
            oNewPage("icon") = sIcon
            oNewPage("key") = sKey
            oNewPage("title") = sTitle

            If ContentsAddPage_FindFolder(oContents("children"), sFolderKey, oNewPage) Then
                Return ser.Serialize(oContents)
            End If
        Catch ex As Exception
        End Try
        Return sJson
    End Function

    ''' <summary>
    ''' Inserts newPage into the first node, in depth-first order, whose lowercased key equals
    ''' sFolderKey. A matching node without children gets a new ArrayList first. The tree is mutated
    ''' in place and True is returned at once, so the page is added only once. A match whose
    ''' "children" is not an ArrayList is passed over and the search continues below it.
    ''' </summary>
    Private Function ContentsAddPage_FindFolder(ByVal children As Object, ByVal sFolderKey As String, ByVal newPage As Dictionary(Of String, Object)) As Boolean
        Dim lChildren As ArrayList = TryCast(children, ArrayList)
        If lChildren Is Nothing Then Return False

        For Each oNode As Object In lChildren
            Dim oDict As Dictionary(Of String, Object) = TryCast(oNode, Dictionary(Of String, Object))
            If oDict IsNot Nothing Then
                If oDict.ContainsKey("key") AndAlso LCase("" & oDict("key")) = sFolderKey Then
                    If oDict.ContainsKey("children") = False Then oDict("children") = New ArrayList
                    Dim oFolderChildren As ArrayList = TryCast(oDict("children"), ArrayList)
                    If oFolderChildren IsNot Nothing Then
                        oFolderChildren.Add(newPage)
                        Return True
                    End If
                End If
                If oDict.ContainsKey("children") Then
                    If ContentsAddPage_FindFolder(oDict("children"), sFolderKey, newPage) = True Then Return True
                End If
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Parses with the current culture and rewrites the value in sortable 24-hour form. Empty or
    ''' unparseable input is returned exactly as given.
    ''' </summary>
    Public Function NormalizeDateTimeString(ByVal sDate As String) As String
        If sDate = "" Then Return sDate
        Dim dt As DateTime
        If DateTime.TryParse(sDate, dt) Then Return dt.ToString("yyyy-MM-dd HH:mm:ss")
        Return sDate
    End Function

    ''' <summary>
    ''' Creates a random bearer token, stores it in [_AuthTokens] with the username and an expiry 60
    ''' days from the server's local time, and returns it to the caller.
    ''' </summary>
    Public Function IssueAuthToken(ByVal sProjectName As String, ByVal sUsername As String, ByVal cn As Object) As String
        Dim oBytes(31) As Byte
        Dim oRNG As New System.Security.Cryptography.RNGCryptoServiceProvider
        oRNG.GetBytes(oBytes)
        oRNG.Dispose()
        ' BitConverter yields pairs such as "AB-01"; removing the dashes and lowercasing gives
        ' "ab01". The 32 bytes therefore become 64 hex characters.
        Dim sToken As String = BitConverter.ToString(oBytes).Replace("-", "").ToLowerInvariant()

        ' The expiry is stored as formatted text in the same layout NormalizeDateTimeString
        ' produces, not as a DateTime parameter.
        Dim sExpires As String = DateTime.Now.AddDays(60).ToString("yyyy-MM-dd HH:mm:ss")
        Dim cm = cn.CreateCommand
        cm.CommandText = "INSERT INTO [_AuthTokens] (token_id, username, expires) VALUES (@token, @username, @expires)"
        cm.Parameters.AddWithValue("@token", sToken)
        cm.Parameters.AddWithValue("@username", sUsername)
        cm.Parameters.AddWithValue("@expires", sExpires)
        cm.ExecuteNonQuery()
        cm.Dispose()
        Return sToken
    End Function

    ''' <summary>
    ''' The expected token comes from the session under sProjectName &amp; "_CSRFToken", or else
    ''' from the protected cookie under that same key. EnsureCSRFToken must therefore have been
    ''' called with this exact key. The client value is read from the X-CSRF-Token header first and
    ''' then from the _csrftoken form field, and must match exactly, case included.
    ''' </summary>
    Public Function ValidateCSRFToken(ByVal request As System.Web.HttpRequest, ByVal session As System.Web.SessionState.HttpSessionState, ByVal sProjectName As String) As Boolean
        Dim sExpectedToken As String = "" & session(sProjectName & "_CSRFToken")

        'no token in session (new or expired session): fall back to the token kept in the browser cookie
        If sExpectedToken = "" Then sExpectedToken = ReadCSRFCookieToken(request, sProjectName & "_CSRFToken")
        If sExpectedToken = "" Then Return False

        Dim sProvidedToken As String = request.Headers("X-CSRF-Token") & ""
        If sProvidedToken = "" Then sProvidedToken = request.Form("_csrftoken") & ""

        Return (sProvidedToken = sExpectedToken AndAlso sProvidedToken <> "")
    End Function

    ''' <summary>
    ''' Cookie name and the Unprotect purposes "ObbeLiaCSRF" and sKey must match those in
    ''' EnsureCSRFToken, or no cookie will decode. Bad Base64 or a tampered value is caught and
    ''' yields "".
    ''' </summary>
    Private Function ReadCSRFCookieToken(ByVal request As System.Web.HttpRequest, ByVal sKey As String) As String
        ' The Base64 of the 32 unprotected bytes is the same text EnsureCSRFToken stores in
        ' session, so a token recovered from the cookie compares equal to the one the client was
        ' given.
        Try
            Dim oExisting As System.Web.HttpCookie = request.Cookies(sKey & "_obbelia")
            If oExisting IsNot Nothing AndAlso oExisting.Value <> "" Then
                Dim sBytes As Byte() = System.Web.Security.MachineKey.Unprotect(Convert.FromBase64String(oExisting.Value), "ObbeLiaCSRF", sKey)
                If sBytes IsNot Nothing AndAlso sBytes.Length = 32 Then Return Convert.ToBase64String(sBytes)
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Acts only when the session has no token. It first recovers the token from the protected
    ''' cookie, which lets the same token survive a lost session, and generates a new one only when
    ''' that fails. Either way the session ends up holding the plain Base64 token.
    ''' </summary>
    Sub EnsureCSRFToken(ByVal session As System.Web.SessionState.HttpSessionState, ByVal request As System.Web.HttpRequest, ByVal response As System.Web.HttpResponse, ByVal sKey As String)
        If "" & session(sKey) = "" Then
            Dim sCookieName As String = sKey & "_obbelia"

            'load existing token from the browser cookie if present (survives IIS recycles)
            Dim sToken As String = ""
            Try
                Dim oExisting As System.Web.HttpCookie = request.Cookies(sCookieName)
                If oExisting IsNot Nothing AndAlso oExisting.Value <> "" Then
                    ' The Length = 32 check rejects any payload that did not come from the 32-byte
                    ' generator below; the Catch covers bad Base64 and failed unprotection,
                    ' leaving sToken empty.
                    Dim sBytes As Byte() = System.Web.Security.MachineKey.Unprotect(Convert.FromBase64String(oExisting.Value), "ObbeLiaCSRF", sKey)
                    If sBytes IsNot Nothing AndAlso sBytes.Length = 32 Then
                        sToken = Convert.ToBase64String(sBytes)
                    End If
                End If
            Catch
            End Try

            'no valid cookie, create a new token
            If sToken = "" Then
                Dim oBytes(31) As Byte
                Using oRNG As New System.Security.Cryptography.RNGCryptoServiceProvider
                    oRNG.GetBytes(oBytes)
                End Using
                ' The session keeps the plain Base64 token, while the cookie carries only the
                ' MachineKey-protected form of the same bytes.
                sToken = Convert.ToBase64String(oBytes)

                ' No Expires is set, so the browser keeps this cookie only for its own session.
                Dim oCookie As New System.Web.HttpCookie(sCookieName, Convert.ToBase64String(System.Web.Security.MachineKey.Protect(oBytes, "ObbeLiaCSRF", sKey)))
                oCookie.HttpOnly = True
                ' Secure follows the current request, so the cookie is still issued over plain
                ' HTTP.
                oCookie.Secure = request.IsSecureConnection
                oCookie.Path = "/"
                ' Set replaces any cookie of the same name already added to this response instead
                ' of adding a second one.
                response.Cookies.Set(oCookie)
            End If

            session(sKey) = sToken
        End If
    End Sub

    ''' <summary>
    ''' Secure is taken from HttpContext.Current rather than from the response passed in; with no
    ''' current context, it stays False. The expiry uses server local time.
    ''' </summary>
    Sub SetSecureCookie(ByVal response As System.Web.HttpResponse, ByVal name As String, ByVal value As String, ByVal expireDays As Integer)
        Dim cookie As New System.Web.HttpCookie(name, value)
        cookie.Expires = DateTime.Now.AddDays(expireDays)
        cookie.HttpOnly = True
        Dim bSecure As Boolean = False
        Try
            If System.Web.HttpContext.Current IsNot Nothing Then
                bSecure = System.Web.HttpContext.Current.Request.IsSecureConnection
            End If
        Catch
        End Try
        cookie.Secure = bSecure
        cookie.Path = "/"
        response.Cookies.Add(cookie)
    End Sub

    'Function gets a Bitmap image and resize value. Returns resized image
    Public Function ResizeImage(ByVal imgToResize As Image, ByVal size As Size) As Bitmap

        ' Fits the image inside size while keeping its aspect ratio by taking the smaller of the
        ' two scale factors. Example: 800x600 into 200x200 gives 0.25 and 0.333, so 0.25 is used
        ' and the result is 200x150. Fix truncates fractional pixels. The caller owns the returned
        ' Bitmap and must dispose it.
        Dim sourceWidth As Integer = imgToResize.Width
        Dim sourceHeight As Integer = imgToResize.Height

        Dim nPercent As Single = 0
        Dim nPercentW As Single = 0
        Dim nPercentH As Single = 0

        ' VB's / operator does floating-point division, so ratios below 1 are kept instead of
        ' becoming 0.
        nPercentW = size.Width / sourceWidth
        nPercentH = size.Height / sourceHeight

        If nPercentH < nPercentW Then
            nPercent = nPercentH
        Else
            nPercent = nPercentW
        End If

        Dim destWidth As Integer = CInt(Fix(sourceWidth * nPercent))
        Dim destHeight As Integer = CInt(Fix(sourceHeight * nPercent))

        Dim b As New Bitmap(destWidth, destHeight)
        Dim g As Graphics = Graphics.FromImage(b)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic


        g.DrawImage(imgToResize, 0, 0, destWidth, destHeight)
        g.Dispose()

        Return b
    End Function

    ''' <summary>
    ''' Returns "" for a valid name, or one error message. Characters are checked in list order and
    ''' each hit overwrites the message, so the last offending character in that order is the one
    ''' reported. For "a.b&lt;", "&lt;" is found first and then ".", so the message names ".". The
    ''' blank check runs last and overrides any character message.
    ''' </summary>
    Public Function ValidateName(ByVal sName As String, ByVal sLabel As String) As String
        Dim sError As String = ""

        '--build list of bad characters
        Dim badChars As New List(Of String)
        badChars.Add("<")
        badChars.Add(">")
        badChars.Add("?")
        badChars.Add(".")
        badChars.Add("/")
        badChars.Add("`")
        badChars.Add("#")
        badChars.Add("%")
        badChars.Add("^")
        badChars.Add("&")
        badChars.Add("*")
        badChars.Add("+")
        badChars.Add("{")
        badChars.Add("}")
        badChars.Add("[")
        badChars.Add("]")
        badChars.Add("\")
        badChars.Add("|")
        badChars.Add("'")
        badChars.Add(":")
        badChars.Add(";")
        badChars.Add("""")

        '--add special characters to the list of illegal characters
        For n1 As Integer = 127 To 255
            ' Codes 127 to 255 are added only when they occur in sName, so each one added is
            ' guaranteed to be reported by the loop below.
            If InStr(sName, Chr(n1)) > 0 Then badChars.Add(Chr(n1))
        Next

        '--find characters in sName that are in the badChars list
        For n As Integer = 0 To badChars.Count - 1
            If InStr(sName, badChars(n)) > 0 Then sError = "The " & sLabel & " cannot contain the " & badChars(n) & " character."
        Next

        '--other validations
        If Trim(sName) = "" Then sError = "The " & sLabel & " cannot be blank"

        '--return result
        Return sError
    End Function


    Public Function GetLockMsg(ByVal sRootPath As String, ByVal sProjectName As String) As String
        Dim sMsg As String = ""
        ' The path is concatenated with no separator, so sRootPath must end with one. For example,
        ' "root\" and "proj" give root\proj\data\locked.txt.
        If System.IO.File.Exists(sRootPath & sProjectName & "\data\locked.txt") = True Then sMsg = "This project is locked and cannot be modified"
        Return sMsg
    End Function

    Public Sub ConvertSQLServertoCompact(ByVal sRootPath As String, ByVal sProjectName As String)


        'whenever failing access conversion to sql server again, delete the sdf and start from scratch
        If System.IO.File.Exists(sRootPath & sProjectName & "\data\project(moved to sql server).sdf") = True Then
            ' The previous .sdf is copied to project.sdf(backup), overwriting any earlier backup,
            ' and then deleted. This is done because CreateDatabase fails when the target file
            ' already exists.
            System.IO.File.Copy(sRootPath & sProjectName & "\data\project(moved to sql server).sdf", sRootPath & sProjectName & "\data\project.sdf(backup)", True)
            System.IO.File.Delete(sRootPath & sProjectName & "\data\project(moved to sql server).sdf")
        End If


        '--get sql server connection string
        Dim sSQLServer As String, sSQLServer_Database As String, sSQLServer_TrustedConnection As String, sSQLServer_Username As String, sSQLServer_Password As String
        ' The five settings variables are declared without values; the connection string below is
        ' built from whatever they hold after this call.
        GetSQLSettings(sRootPath, sProjectName, sSQLServer, sSQLServer_Database, sSQLServer_Username, sSQLServer_Password, sSQLServer_TrustedConnection)

        '--create and open sql compact db
        Dim eng As System.Data.SqlServerCe.SqlCeEngine = Nothing
        Dim cnl As System.Data.SqlServerCe.SqlCeConnection = Nothing
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Try
            eng = New System.Data.SqlServerCe.SqlCeEngine("Data Source = " & sRootPath & sProjectName & "\data\project(moved to sql server).sdf")
            eng.CreateDatabase()

            cnl = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & sRootPath & sProjectName & "\data\project(moved to sql server).sdf")
            cnl.Open()

            '--open connection to sql server
            Dim sSQLConnection As String = "Data Source=" & sSQLServer & ";" & "Database=" & sSQLServer_Database & ";"
            ' The "true" test ignores case; any other value switches to SQL authentication, with
            ' the user name and password placed into the connection string.
            If LCase(sSQLServer_TrustedConnection) = "true" Then
                sSQLConnection &= "Trusted_Connection=True"
            Else
                sSQLConnection &= "User Id=" & sSQLServer_Username & ";" & "Password=" & sSQLServer_Password & ";"
            End If
            cn = New System.Data.SqlClient.SqlConnection(sSQLConnection)
            cn.Open()

            '--create and copy data to sql compact
            CopyTablestoCompactDB(cn, cnl)

            cn.Close()
            cnl.Close()

        Catch ex As Exception
            Dim sError As String = "ERROR: " & ex.Message.ToString
            ' The failure is rethrown with an "ERROR: " prefix and the original exception kept as
            ' its inner exception, after the Finally block below disposes whatever was opened.
            Throw New Exception(sError, ex)
        Finally
            If cn IsNot Nothing Then cn.Dispose()
            If cnl IsNot Nothing Then cnl.Dispose()
            If eng IsNot Nothing Then eng.Dispose()
        End Try

    End Sub


End Module
