' Handles the admin backup-code flow: generating eight single-use codes, counting how many remain,
' logging in as admin with one, and then setting a new admin password. Codes are stored only as
' lowercase hex SHA-256 hashes in the _Properties table, under keys of the form AdminBackupCode_n.
' GenerateBackupCodes writes them, CheckBackupCodes counts them, and BackupCodeLogin hashes the
' typed code the same way, deletes the matching row and builds an admin session with cookies. The
' session flag _BackupCodeUsed, set at login, is cleared by ChangeAdminPassword. Each method
' writes a plain-text reply, and failures begin with "Error:".
Imports System.Web
Imports System.Web.Security.AntiXss
Imports System.Web.UI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Replies with the profile name on success, or an "Error:" text if the code is empty, unknown,
    ''' or any step fails.
    ''' </summary>
    Public Sub BackupCodeLogin()

        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")

        ' Get the code the user entered
        Dim inputCode As String = Trim(Request.Form("code")).ToUpperInvariant()

        ' Upper-casing lets a code typed in lowercase still match, but the hyphens must be typed,
        ' because they are part of the hashed text.
        If inputCode = "" Then
            Response.Clear()
            Response.Write("Error: Please enter a backup code.")
            Response.End()
            Exit Sub
        End If

        ' Hash the input code for comparison
        Dim sha As New System.Security.Cryptography.SHA256CryptoServiceProvider
        ' This must match the hashing in GenerateBackupCodes exactly: ASCII bytes, SHA-256, and
        ' BitConverter's "AB-CD-…" output with the dashes removed and lowercased, giving 64 hex
        ' characters.
        Dim hashedInput As String = BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(inputCode))).Replace("-", "").ToLowerInvariant()

        ' Find which backup code slot matches
        Dim openCon = Nothing

        Try

            _Misc.opendb(openCon, root, projectname)

            ' Look through the stored backup codes for a match
            Dim matchedKey As String = ""

            Dim cmd0 = openCon.CreateCommand
            ' In LIKE, the underscore matches any single character, so the filter takes keys
            ' starting with AdminBackupCode followed by at least one more character.
            cmd0.CommandText = "SELECT [property], [value] FROM [_Properties] WHERE [property] LIKE 'AdminBackupCode_%'"

            Dim rdr0 = cmd0.ExecuteReader
            Do While rdr0.Read
                ' The stored value is lowercased as well, so the comparison is case-insensitive on
                ' both sides, and the first matching row wins.
                If LCase("" & rdr0.Item("value")) = hashedInput Then
                    matchedKey = "" & rdr0.Item("property")
                    Exit Do
                End If
            Loop
            rdr0.Close() : cmd0.Dispose()

            ' Response.End throws ThreadAbortException inside this Try; the dedicated Catch below
            ' rethrows it so this message is not replaced by the generic one.
            If matchedKey = "" Then
                openCon.Close()
                Response.Clear()
                Response.Write("Error: Invalid backup code.")
                Response.End()
                Exit Sub
            End If

            ' Delete the used backup code (one-time use)
            Dim cmd As Object
            cmd = openCon.CreateCommand
            ' The code is deleted before any session state is set, so it is spent even if a later
            ' step throws.
            cmd.CommandText = "DELETE FROM [_Properties] WHERE [property] = @key"
            cmd.Parameters.AddWithValue("@key", matchedKey)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            ' --- Get the admin user's employee record ---
            Dim adminUsername As String = ""
            Dim adminUserId As String = ""
            ' If no admin row exists, these defaults stay: an empty id and name, and the
            ' department "[none]".
            Dim adminUserDept As String = "[none]"
            Dim secGroupId As String = ""

            Dim cmd2 = openCon.CreateCommand
            cmd2.CommandText = "SELECT [id],[firstname],[lastname],[department],[SecurityGroup_id] FROM [_Employees] WHERE LOWER([username])='admin'"
            Dim rdr2 = cmd2.ExecuteReader
            If rdr2.Read = True Then
                adminUserId = "" & rdr2.Item("id")
                adminUsername = ("" & rdr2.Item("firstname") & " " & rdr2.Item("lastname")).Trim
                If ("" & rdr2.Item("department")).Trim <> "" Then
                    adminUserDept = ("" & rdr2.Item("department")).Trim
                End If
                secGroupId = ("" & rdr2.Item("SecurityGroup_id")).Trim
            End If
            rdr2.Close() : cmd2.Dispose()

            ' Set session variables
            Me.Page.Session(projectname & "_username") = "admin"
            Me.Page.Session(projectname & "_userdepartment") = adminUserDept
            ' An admin record with no security group falls back to the group id looked up by the
            ' name "staff".
            If secGroupId = "" Then
                Me.Page.Session(projectname & "_securitygroupid") = _Misc.GetGroupIDFromName("staff", openCon)
            Else
                Me.Page.Session(projectname & "_securitygroupid") = secGroupId
            End If

            ' Flag the session as a backup-code login
            Me.Page.Session(projectname & "_BackupCodeUsed") = "true"

            ' Get permissions 
            _Misc.GetUserPermissions(projectname, openCon, Session)

            ' Record the action 
            _Misc.RecordAction(projectname, openCon, "Login", "Admin backup code login", Request, Session)


            ' Get the profile name
            Dim profilename As String
            profilename = GetProfile_ProfileName(root, projectname, adminUserId, adminUsername, "admin", openCon)


            ' auth tokens - build new cookie
            _Misc.EnsureAuthTokensTable(openCon)
            Dim token As String = _Misc.IssueAuthToken(projectname, "admin", openCon)
            ' Both new cookies last 60 minutes; the password cookie is given -1 to expire it.
            Dim expireminutes As Integer = 60
            _Misc.SetSecureCookie(Response, projectname & "_obbelia_username", "admin", expireminutes)
            _Misc.SetSecureCookie(Response, projectname & "_obbelia_token", token, expireminutes)
            _Misc.SetSecureCookie(Response, projectname & "_obbelia_password", "", -1)   ' clear old cookie

            openCon.Close()

            Response.Clear()
            Response.Write(profilename)
            ' Flush rather than End, so the profile name is sent and the request continues
            ' normally.
            Response.Flush()


        Catch ex As System.Threading.ThreadAbortException
            ' Rethrown so the abort from Response.End is not caught by the general handler.
            Throw
        Catch ex As Exception
            If openCon IsNot Nothing Then
                Try : openCon.Close() : Catch : End Try
            End If
            Response.Clear()
            Response.Write("Error: An unexpected error occurred.")
            Response.End()
        End Try

    End Sub


    ''' <summary>
    ''' Replies with an empty body on success. Only an admin session that also passes
    ''' RequireManagePermission reaches the update.
    ''' </summary>
    Public Sub ChangeAdminPassword()

        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")

        ' Must be logged in as manager or higher, or admin
        If RequireManagePermission(projectname) = False Then Exit Sub

        ' The length check below runs on the trimmed value, so "  abc1234 " counts as 7 characters
        ' and is rejected.
        Dim newPassword As String = Trim(Request.Form("newpassword"))

        ' Only the logged-in admin can change their own password
        If LCase("" & Me.Page.Session(projectname & "_username")) <> "admin" Then
            Response.Clear()
            Response.Write("Error: Not authorised.")
            Response.End()
            Exit Sub
        End If

        If newPassword.Length < 8 Then
            Response.Clear()
            Response.Write("Error: Password must be at least 8 characters.")
            Response.End()
            Exit Sub
        End If

        Dim openCon = Nothing

        Try

            _Misc.opendb(openCon, root, projectname)

            Dim hashedPassword = _Misc.Crypto.HashPassword(newPassword)

            Dim cmd = openCon.CreateCommand
            ' The update targets the admin row by lowercased username rather than by the session's
            ' id, matching the lookup in BackupCodeLogin.
            cmd.CommandText = "UPDATE [_Employees] SET [password] = @pwd WHERE LOWER([username]) = 'admin'"
            cmd.Parameters.AddWithValue("@pwd", hashedPassword)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            ' Clear the backup code session flag
            Me.Page.Session(projectname & "_BackupCodeUsed") = ""

            _Misc.RecordAction(projectname, openCon, "Settings", "Admin password changed", Request, Session)

            openCon.Close()

            Response.Clear()
            Response.Write("")
            Response.Flush()

        Catch ex As Exception
            If openCon IsNot Nothing Then
                Try : openCon.Close() : Catch : End Try
            End If
            Response.Clear()
            Response.Write("Error: An unexpected error occurred.")
            Response.End()
        End Try

    End Sub


    ' ===================================================================
    ' Admin backup codes (single-use login codes)
    ' ===================================================================

    Public Sub CheckBackupCodes()

        ' Replies with the number of stored codes; any error is reported as "0", so callers see
        ' the same answer as when no codes exist.
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")

        Dim openCon = Nothing

        Try

            _Misc.opendb(openCon, root, projectname)

            ' Count how many backup codes exist
            Dim cmd = openCon.CreateCommand
            cmd.CommandText = "SELECT COUNT(*) FROM [_Properties] WHERE [property] LIKE 'AdminBackupCode_%'"
            ' ExecuteScalar returns an Object, which VB converts implicitly to Integer here.
            Dim count As Integer = cmd.ExecuteScalar
            cmd.Dispose()

            openCon.Close()

            Response.Clear()
            Response.Write(count.ToString)
            Response.End()

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            If openCon IsNot Nothing Then
                Try : openCon.Close() : Catch : End Try
            End If
            Response.Clear()
            Response.Write("0")
            Response.End()
        End Try

    End Sub


    ''' <summary>
    ''' Replaces slots 1 to 8 with fresh codes and returns the plain codes once, as "codes:"
    ''' followed by the comma-separated list. Only their hashes remain stored.
    ''' </summary>
    Public Sub GenerateBackupCodes()

        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim projectname As String = Request.Form("projectname")

        ' Only admin can generate backup codes
        If LCase("" & Me.Page.Session(projectname & "_username")) <> "admin" Then
            Response.Clear()
            Response.Write("Error: Not authorised.")
            Response.End()
            Exit Sub
        End If

        Dim openCon = Nothing

        Try

            _Misc.opendb(openCon, root, projectname)

            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim sha As New System.Security.Cryptography.SHA256CryptoServiceProvider

            ' Characters for generating codes (easy to read, no ambiguous chars)
            Dim chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"

            ' The array bound 7 gives eight codes, at indexes 0 to 7.
            Dim plainCodes(7) As String

            For i As Integer = 0 To 7
                ' Generate a readable code like "WBGX-7KPR-M3NQ"
                Dim sb As New System.Text.StringBuilder
                ' Three groups of four characters joined by hyphens give a 14-character code.
                For g As Integer = 0 To 2
                    If g > 0 Then sb.Append("-"c)
                    For c As Integer = 0 To 3
                        Dim b(0) As Byte
                        rng.GetBytes(b)
                        ' Each random byte (0–255) is reduced mod 32; for example, byte 200 gives
                        ' 200 Mod 32 = 8, which is the character J.
                        sb.Append(chars(b(0) Mod chars.Length))
                    Next
                Next
                plainCodes(i) = sb.ToString

                ' Hash the code to store
                Dim hashedCode As String = BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(plainCodes(i)))).Replace("-", "").ToLowerInvariant()
                ' Slots are numbered from 1, so index 0 is stored as AdminBackupCode_1.
                Dim propertyKey As String = "AdminBackupCode_" & (i + 1).ToString

                ' Delete any existing code for this slot, then insert the new hash
                Dim cmd As Object
                cmd = openCon.CreateCommand
                ' Deleting then inserting per slot keeps exactly one row for each key. Rows under
                ' any other AdminBackupCode key are not touched here and would still be counted
                ' and accepted.
                cmd.CommandText = "DELETE FROM [_Properties] WHERE [property] = @key"
                cmd.Parameters.AddWithValue("@key", propertyKey)
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                cmd = openCon.CreateCommand
                cmd.CommandText = "INSERT INTO [_Properties] ([property],[value]) VALUES (@key, @val)"
                cmd.Parameters.AddWithValue("@key", propertyKey)
                cmd.Parameters.AddWithValue("@val", hashedCode)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next

            _Misc.RecordAction(projectname, openCon, "Settings", "Admin backup codes regenerated", Request, Session)

            openCon.Close()

            Response.Clear()
            ' The plain codes appear only in this response, so the admin must save them now; they
            ' cannot be recovered from the stored hashes.
            Response.Write("codes:" & String.Join(",", plainCodes))
            Response.Flush()

        Catch ex As Exception
            If openCon IsNot Nothing Then
                Try : openCon.Close() : Catch : End Try
            End If
            Response.Clear()
            Response.Write("Error: An unexpected error occurred.")
            Response.End()
        End Try

    End Sub


End Class
