Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web
Imports System.Web.Http
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports PdfiumViewer
Imports System.Data.SqlServerCe

Imports System.Text
Imports System.IO.Compression
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports System.Web.Routing

Partial Module _Misc

#Region "Notifications"

    ''' <summary>
    ''' Adds one row to _Notifications for an employee. Every failure, from creating the table to
    ''' the insert itself, is swallowed, so a caller never learns whether the row was written. cn
    ''' must already be open. It is late-bound, so SQLite and SQL Server connections both work.
    ''' </summary>
    Private Sub InsertInAppNotification(ByVal cn As Object, ByVal sEmpID As String, ByVal sEventType As String, ByVal sTitle As String, ByVal sMessage As String, ByVal sLinkEntity As String, ByVal sLinkID As String)
        Try
            ' Creates the table when it is missing, so the first notification in a new project
            ' does not fail. That helper logs its own failures and does not throw.
            EnsureNotificationsTable(cn)

            ' Employees who suppress notifications still get them, but already marked as read
            Dim bSuppress As Boolean = False
            ' A failure reading the flag, such as the column being absent, is ignored here.
            ' bSuppress stays False and the row is still inserted as unread.
            Try
                Dim cmdCheck As Object = cn.CreateCommand()
                cmdCheck.CommandText = "SELECT [sys_suppressnotifications] FROM [_Employees] WHERE [id] = @empid"
                cmdCheck.Parameters.AddWithValue("@empid", sEmpID)
                Dim oVal As Object = cmdCheck.ExecuteScalar()
                cmdCheck.Dispose()
                ' ExecuteScalar gives Nothing when no employee has this id and DBNull when the
                ' column is null. Both leave suppression off.
                If oVal IsNot Nothing AndAlso Not TypeOf oVal Is DBNull Then
                    ' The value is turned into lower-case text, so a SQL Server bit True ("True"),
                    ' an integer 1 or "YES" all switch suppression on.
                    Dim sVal As String = LCase("" & oVal)
                    bSuppress = (sVal = "true" OrElse sVal = "1" OrElse sVal = "yes")
                End If
            Catch ex As Exception
            End Try

            Dim sID As String = Guid.NewGuid().ToString()
            ' The time is stored as UTC text in a layout that sorts correctly as a string. For
            ' example, 09:30 in a UTC+01:00 zone is stored as 08:30.
            Dim sDate As String = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
            Dim cmd As Object = cn.CreateCommand()
            ' This inner Finally disposes the command even when the insert throws. The outer Catch
            ' then swallows that error.
            Try
            ' is_read is a text column, so the flag is written as "1" or "0".
            Dim sIsRead As String = If(bSuppress, "1", "0")
            cmd.CommandText = "INSERT INTO [_Notifications] (notification_id, employee_id, event_type, title, message, link_entity, link_id, is_read, created_date) VALUES (@id, @empid, @type, @title, @msg, @entity, @linkid, @isread, @date)"
            cmd.Parameters.AddWithValue("@id", sID)
            cmd.Parameters.AddWithValue("@empid", sEmpID)
            cmd.Parameters.AddWithValue("@type", sEventType)
            cmd.Parameters.AddWithValue("@title", sTitle)
            cmd.Parameters.AddWithValue("@msg", sMessage)
            cmd.Parameters.AddWithValue("@entity", sLinkEntity)
            ' A missing link id is stored as an empty string.
            cmd.Parameters.AddWithValue("@linkid", If(sLinkID, ""))
            cmd.Parameters.AddWithValue("@isread", sIsRead)
            cmd.Parameters.AddWithValue("@date", sDate)
            cmd.ExecuteNonQuery()
            Finally
                cmd.Dispose()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether an event also gets an e-mail, then hands it to the configured provider. Each
    ''' check that fails ends the call silently, and any exception is swallowed.
    ''' </summary>
    Private Sub SendNotificationEmail(ByVal sProjectName As String, ByVal cn As Object, ByVal session As System.Web.SessionState.HttpSessionState, ByVal sEmpID As String, ByVal sTitle As String, ByVal sMessage As String, ByVal settings As ProjectSettings, ByVal sEventType As String)
        Try
            ' Booking creation and cancellation never get an e-mail here, whatever
            ' emailnotificationevents contains.
            Select Case LCase(sEventType)
                Case "booking_created", "booking_cancelled"
                    Return
            End Select

            ' Without a sender address nothing is sent, whichever provider is configured.
            If Trim(If(settings.smtpfromemail, "")) = "" Then Return

            Dim sEvents As String = LCase(If(settings.emailnotificationevents, ""))
            If sEvents = "" Then Return
            ' The list is pipe-separated and matched exactly, ignoring case. For example,
            ' "Approval|Reminder" matches the event type "REMINDER" but not "remind".
            If Not sEvents.Split("|"c).Contains(LCase(sEventType)) Then Return

            Dim sToEmail As String = _Employee.GetEmpEmailFromID(sEmpID, cn)
            ' An employee with no address on record gets no e-mail.
            If sToEmail = "" Then Return

            Dim sSubject As String = "ObbeLia: " & sTitle
            Dim sBody As String = "<html><body style=""font-family:Segoe UI,Arial,sans-serif;"">"
            ' The title and message are HTML-encoded, so markup inside them shows as text and
            ' cannot change the layout.
            sBody = sBody & "<h3 style=""color:#333;"">" & HttpUtility.HtmlEncode(sTitle) & "</h3>"
            sBody = sBody & "<p style=""color:#555;"">" & HttpUtility.HtmlEncode(sMessage) & "</p>"
            sBody &= "<p style=""color:#999;font-size:12px;"">This is an automated notification from ObbeLia.</p>"
            sBody &= "</body></html>"

            ' SendEmailViaProvider returns an error string instead of throwing. That result is not
            ' checked here, so a failed send does not reach the caller.
            SendEmailViaProvider(sToEmail, settings.smtpfromemail, sSubject, sBody, settings)
        Catch ex As Exception
        End Try
    End Sub


#Disable Warning SF0502 ' Session state usage

    ''' <summary>
    ''' The shared provider instances are reused by every call, and each call sets Key and Mode
    ''' before building a transform.
    ''' </summary>
    Public Class LegacyCrypto

        Private Shared DES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Private Shared MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        ''' <summary>
        ''' MD5 gives 16 bytes, a valid two-key TripleDES key length. Characters outside ASCII are
        ''' encoded as "?".
        ''' </summary>
        Public Shared Function LegacyMD5Hash(ByVal value As String) As Byte()
            Return MD5.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(value))
        End Function

        Public Shared Function LegacyEncrypt(ByVal stringToEncrypt As String) As String
            ' SG-64: Legacy encryption — retained for backwards compatibility only.
            ' New data should use Crypto.Encrypt() (AES-256) instead.
            Dim Key As String = ""
            Dim Results As String
            ' Empty input skips encryption, so Results is returned without a value, which is
            ' Nothing.
            If stringToEncrypt <> "" Then
                Key = "QWEGJHGJHGUYTUJHGJHG786876876"
                DES.Key = LegacyMD5Hash(Key)
                DES.Mode = System.Security.Cryptography.CipherMode.ECB
                Dim Buffer As [Byte]() = System.Text.ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
                ' TripleDES pads to 8-byte blocks. For example, a 5-character input gives 8 cipher
                ' bytes and 12 Base64 characters.
                Results = Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
            End If
            Return Results
        End Function

        Public Shared Function LegacyDecrypt(ByVal encryptedString As String) As String
            ' SG-64: Legacy decryption — retained for backwards compatibility only.
            Dim Key As String
            Dim Results As String
            If encryptedString <> "" Then
                ' Bad Base64 or padding errors are swallowed, and Nothing is returned.
                Try

                    Key = "QWEGJHGJHGUYTUJHGJHG786876876"
                    DES.Key = LegacyMD5Hash(Key)
                    DES.Mode = System.Security.Cryptography.CipherMode.ECB
                    Dim Buffer As Byte() = Convert.FromBase64String(encryptedString)
                    Results = System.Text.ASCIIEncoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
                Catch ex As Exception
                End Try
            End If
            Return Results
        End Function
    End Class

    ''' <summary>
    ''' Three ways to protect values. There is reversible AES encryption, and MachineKey protection
    ''' marked with a "~MK~" prefix that falls back to AES. There is also salted PBKDF2 hashing that
    ''' can only be verified, not reversed.
    ''' </summary>
    Public Class Crypto

        Private Const PBKDF2_PREFIX As String = "~PB~"
        ''' <summary>
        ''' The iteration count is not written into the stored hash. Changing it would make every
        ''' existing hash fail VerifyPassword.
        ''' </summary>
        Private Const PBKDF2_ITERATIONS As Integer = 100000
        Private Const PBKDF2_SALT_BYTES As Integer = 16
        Private Const PBKDF2_HASH_BYTES As Integer = 32

        ''' <summary>
        ''' Creates new providers on each call. The key is the SHA-256 of a fixed text, so it is 32
        ''' bytes long. Empty input or a failure returns Nothing.
        ''' </summary>
        Public Shared Function Encrypt(ByVal stringToEncrypt As String) As String
            Dim Results As String
            If stringToEncrypt <> "" Then

                Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider
                Dim SHA256 As New System.Security.Cryptography.SHA256CryptoServiceProvider

                Try
                    Dim Key As String = "QWEGJHGJHGUYTUJHGJHG786876876726"
                    AES.Key = SHA256.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(Key))
                    AES.Mode = System.Security.Cryptography.CipherMode.ECB
                    Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
                    Dim Buffer As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
                    ' AES pads to 16-byte blocks. For example, a 5-character input gives 16 bytes
                    ' and 24 Base64 characters.
                    Results = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
                Catch ex As Exception
                End Try

            End If
            Return Results
        End Function

        ''' <summary>
        ''' Decrypts text using Rijndael function
        ''' </summary>
        ''' <param name="encryptedString">String to decrypt</param>
        Public Shared Function Decrypt(ByVal encryptedString As String) As String
            ' Unlike Encrypt, empty input or a failure returns an empty string, not Nothing.
            Dim Results As String = String.Empty
            If encryptedString <> "" Then

                Dim AES As New System.Security.Cryptography.AesCryptoServiceProvider
                Dim SHA256 As New System.Security.Cryptography.SHA256CryptoServiceProvider

                Try
                    Dim Key As String = "QWEGJHGJHGUYTUJHGJHG786876876726"
                    AES.Key = SHA256.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(Key))
                    AES.Mode = System.Security.Cryptography.CipherMode.ECB
                    Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
                    Dim Buffer As Byte() = Convert.FromBase64String(encryptedString)
                    Results = System.Text.ASCIIEncoding.ASCII.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
                Catch ex As Exception
                End Try
            End If
            Return Results
        End Function

#Region " DPAPI-backed field encryption (SG-49) "

        ''' <summary>DPAPI-based encryption for SQL passwords only — tied to the Application Pool identity on this machine.</summary>
        Public Shared Function EncryptSQL(ByVal plaintext As String) As String
            If plaintext = "" Then Return ""
            Try
                ' The purpose string ties the protected bytes to this function pair. Unprotect
                ' with any other purpose throws.
                Dim b As Byte() = System.Web.Security.MachineKey.Protect(System.Text.Encoding.UTF8.GetBytes(plaintext), "ObbeLia-SQL")
                Return "~MK~" & System.Convert.ToBase64String(b)
            Catch ex As Exception
                ' Fallback to AES for environments where DPAPI is unavailable (e.g. cloud hosting)
                Return Crypto.Encrypt(plaintext)
            End Try
        End Function

        ''' <summary>DPAPI-based decryption for SQL passwords — only works on the same machine/IIS instance.</summary>
        Public Shared Function DecryptSQL(ByVal encrypted As String) As String
            If encrypted = "" Then Return ""
            Try
                ' The 4-character marker is stripped before Base64 decoding. A value without the
                ' marker is treated as AES output.
                If encrypted.StartsWith("~MK~") Then
                    Dim b As Byte() = System.Web.Security.MachineKey.Unprotect(System.Convert.FromBase64String(encrypted.Substring(4)), "ObbeLia-SQL")
                    Return System.Text.Encoding.UTF8.GetString(b)
                Else
                    Return Crypto.Decrypt(encrypted)
                End If
            Catch ex As Exception
                ' Bad Base64, the wrong machine or the wrong purpose all end here as an empty
                ' string.
                Return ""
            End Try
        End Function

        ''' <summary>DPAPI-based encryption for general sensitive fields (e.g. email passwords).</summary>
        Public Shared Function EncryptSecure(ByVal plaintext As String) As String
            If plaintext = "" Then Return ""
            Try
                ' This purpose differs from the SQL one, so DecryptSQL cannot read a value made
                ' here. Such a call returns "".
                Dim b As Byte() = System.Web.Security.MachineKey.Protect(System.Text.Encoding.UTF8.GetBytes(plaintext), "ObbeLia-General")
                Return "~MK~" & System.Convert.ToBase64String(b)
            Catch ex As Exception
                Return Encrypt(plaintext)  ' AES fallback
            End Try
        End Function

        ''' <summary>DPAPI-based decryption for general sensitive fields.</summary>
        Public Shared Function DecryptSecure(ByVal encrypted As String) As String
            If encrypted = "" Then Return ""
            Try
                If encrypted.StartsWith("~MK~") Then
                    Dim b As Byte() = System.Web.Security.MachineKey.Unprotect(System.Convert.FromBase64String(encrypted.Substring(4)), "ObbeLia-General")
                    Return System.Text.Encoding.UTF8.GetString(b)
                Else
                    ' A "~MK~" value made on another machine never reaches this line. It fails in
                    ' Unprotect above and returns "".
                    Return Decrypt(encrypted)  ' legacy AES fallback
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function


#End Region

#Region " PBKDF2 Password Hashing (SG-48) "

        ''' <summary>
        ''' Hash plaintext using PBKDF2-HMAC-SHA256 with a random salt.
        ''' Returns format: "~PB~" + Base64(salt) + ":" + Base64(hash)
        ''' </summary>
        Public Shared Function HashPassword(ByVal plaintext As String) As String
            If String.IsNullOrEmpty(plaintext) Then Return ""
            Try
                ' VB array bounds are inclusive, so this makes a 16-byte salt.
                Dim saltBytes As Byte() = New Byte(PBKDF2_SALT_BYTES - 1) {}
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    rng.GetBytes(saltBytes)
                End Using
                ' The text is upper-cased before derivation, so "abc" and "ABC" give the same
                ' hash. VerifyPassword must upper-case the same way.
                Dim preHashed As String = plaintext.ToUpperInvariant()
                Using pbkdf2 As New System.Security.Cryptography.Rfc2898DeriveBytes(
                    preHashed, saltBytes, PBKDF2_ITERATIONS, System.Security.Cryptography.HashAlgorithmName.SHA256)
                    Dim hashBytes As Byte() = pbkdf2.GetBytes(PBKDF2_HASH_BYTES)
                    ' 16 salt bytes give 24 Base64 characters and 32 hash bytes give 44, so the
                    ' result is 73 characters long. Base64 has no colon, so the single ":" always
                    ' splits the two parts.
                    Return PBKDF2_PREFIX & Convert.ToBase64String(saltBytes) & ":" & Convert.ToBase64String(hashBytes)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Verify plaintext against a stored PBKDF2 hash. Returns True if match.
        ''' Uses constant-time byte comparison.
        ''' </summary>
        Public Shared Function VerifyPassword(ByVal plaintext As String, ByVal storedHash As String) As Boolean
            If String.IsNullOrEmpty(plaintext) OrElse String.IsNullOrEmpty(storedHash) Then Return False
            ' Values without the prefix, such as older AES-encrypted passwords, never verify here.
            If Not storedHash.StartsWith(PBKDF2_PREFIX) Then Return False
            Try
                Dim parts() As String = storedHash.Substring(PBKDF2_PREFIX.Length).Split(":"c)
                If parts.Length <> 2 Then Return False
                ' The salt is read from the stored value, while the iteration count and hash
                ' length come from the constants.
                Dim saltBytes As Byte() = Convert.FromBase64String(parts(0))
                Dim expectedHash As Byte() = Convert.FromBase64String(parts(1))
                Dim preHashed As String = plaintext.ToUpperInvariant()
                Using pbkdf2 As New System.Security.Cryptography.Rfc2898DeriveBytes(
                    preHashed, saltBytes, PBKDF2_ITERATIONS, System.Security.Cryptography.HashAlgorithmName.SHA256)
                    Dim testHash As Byte() = pbkdf2.GetBytes(PBKDF2_HASH_BYTES)
                    If testHash.Length <> expectedHash.Length Then Return False
                    Dim diff As Integer = 0
                    For i As Integer = 0 To testHash.Length - 1
                        ' Every byte difference is OR-ed into diff with no early exit, so the loop
                        ' runs the same number of steps wherever the first mismatch lies.
                        diff = diff Or (testHash(i) Xor expectedHash(i))
                    Next
                    Return diff = 0
                End Using
            Catch ex As Exception
                ' Malformed Base64 in either part throws a FormatException, which counts as a
                ' mismatch.
                Return False
            End Try
        End Function

#End Region

    End Class


#Enable Warning SF0502 ' Session state usage
#End Region

End Module
