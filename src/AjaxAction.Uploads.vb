Imports System.Data.Common
Imports System.Web
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles one file upload for the project named in the query string: it checks the file's
    ''' extension against the allow-list for the upload type, stores or converts the file at a path
    ''' chosen by that type, and answers with either the stored file name or an error text.
    ''' </summary>
    Public Sub UploadToServer()

        ' Collects the first failure. Branches set it instead of replying directly, so the single
        ' check after the Try writes any error once.
        Dim sError As String = ""

        ' The root is joined directly to the project name and subfolders below, so every saved
        ' path here has the form root + project + "\..." .
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sUploadID As String = Request.QueryString("uploadid")
        Dim sPathToSave As String
        Dim sFilename As String = ""
        Dim sNewFilename As String = ""
        Dim sUploadType As String = Request.QueryString("uploadtype")
        Dim file As HttpPostedFile

        ' Allows up to 1200 seconds for large project archives and the PDF conversion.
        Server.ScriptTimeout = 1200

        ' Only the first posted file is read; any further files in the request are ignored.
        If Request.Files.Count > 0 Then
            file = Request.Files(0)
        End If

        ' A project holding data\locked.txt takes no uploads: the method returns without writing
        ' any reply. This test uses the project name as received, before the stripping further
        ' down.
        If System.IO.File.Exists(root & sProjectName & "\data\locked.txt") Then
            Exit Sub
        End If

        If Request.Files.Count = 0 OrElse Request.Files(0) Is Nothing Then
            'No File Selected - so we get out of here
            Response.Clear()
            ' An empty reply body signals that no file arrived.
            Response.Write("")
            Response.End()
        Else
            'File Has been Selected
            sFilename = IO.Path.GetFileName(file.FileName)
            ' The base name without extension is used later as the page icon and stamp name.
            sNewFilename = IO.Path.GetFileNameWithoutExtension(file.FileName)

            If sProjectName IsNot Nothing Then
                ' Strips every "..", "/" and "\" from the name. For example "a/../b" becomes
                ' "a//b" and then "ab".
                sProjectName = sProjectName.Replace("..", "").Replace("/", "").Replace("\", "")
            End If

            ' A missing upload ID passes this check. An ID containing any character Windows
            ' forbids in file names gets an error reply, since the ID becomes part of image file
            ' names below.
            If sUploadID IsNot Nothing AndAlso sUploadID.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Response.Clear()
                Response.Write("Error: Invalid upload ID.")
                Response.End()
                Exit Sub
            End If

            ' The comparison is lower case, so "Plan.PDF" yields ".pdf". A name with no extension
            ' yields "", which fails every allow-list.
            Dim ext As String = LCase(IO.Path.GetExtension(sFilename))
            Dim allowedImage As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".svg"}
            Dim allowedFloorplan As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".svg", ".pdf"}
            Dim allowedCsv As String() = {".csv", ".txt"}
            Dim allowedProject As String() = {".zip", ".sm4", ".sm5"}

            ' Validate file extension based on upload type
            Dim isFloorUpload As Boolean = (sUploadType = "floor" OrElse sUploadType = "replacefloor")
            ' The image types listed here are the ones whose branches below go through
            ' ResizeAndSaveImage or the page icon path. An upload type outside all these groups
            ' skips every extension check.
            Dim isImageUpload As Boolean = (sUploadType = "employeepanelpic" OrElse sUploadType = "employee" OrElse sUploadType = "assetpanelpic" OrElse sUploadType = "asset" OrElse sUploadType = "desk" OrElse sUploadType = "deskpanelpic" OrElse sUploadType = "pageicon")
            Dim isCsvUpload As Boolean = (sUploadType = "importassetcsv" OrElse sUploadType = "syncassetcsv" OrElse sUploadType = "importdeskcsv" OrElse sUploadType = "syncdeskcsv" OrElse sUploadType = "importempcsv" OrElse sUploadType = "syncempcsv" OrElse sUploadType = "synccsv" OrElse sUploadType = "importcsv")
            Dim isProjectUpload As Boolean = (sUploadType = "project")
            Dim isStampUpload As Boolean = (sUploadType = "stamp")
            Dim allowedStampExt As String() = {".jpg", ".jpeg", ".png", ".svg"}

            ' Stamps accept a narrower set than other images: no GIF or BMP.
            If isStampUpload AndAlso Not allowedStampExt.Contains(ext) Then
                Response.Clear()
                Response.Write("Error: Invalid file type. Allowed: " & String.Join(", ", allowedStampExt))
                Response.End()
                Exit Sub
            End If

            If isFloorUpload AndAlso Not allowedFloorplan.Contains(ext) Then
                Response.Clear()
                Response.Write("Error: Invalid file type. Allowed: " & String.Join(", ", allowedFloorplan))
                Response.End()
                Exit Sub
            End If

            If isImageUpload AndAlso Not allowedImage.Contains(ext) Then
                Response.Clear()
                Response.Write("Error: Invalid file type. Allowed: " & String.Join(", ", allowedImage))
                Response.End()
                Exit Sub
            End If

            If isCsvUpload AndAlso Not allowedCsv.Contains(ext) Then
                Response.Clear()
                Response.Write("Error: Invalid file type. Allowed: " & String.Join(", ", allowedCsv))
                Response.End()
                Exit Sub
            End If

            If isProjectUpload AndAlso Not allowedProject.Contains(ext) Then
                Response.Clear()
                Response.Write("Error: Invalid file type. Allowed: " & String.Join(", ", allowedProject))
                Response.End()
                Exit Sub
            End If

            ' Any exception thrown by the saving branches becomes an "ERROR: " reply through
            ' sError instead of propagating.
            Try
                If sUploadType = "employeepanelpic" Then
                    ' The employee and asset images are saved under a fixed .jpg or .png name
                    ' built from the upload ID. The saved format follows that suffix, not the
                    ' uploaded file's own type. The "-new-" variants use a separate file from the
                    ' panel pictures.
                    sPathToSave = root & sProjectName & "\images\" & sUploadID & ".jpg"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "employee" Then
                    sPathToSave = root & sProjectName & "\images\" & sUploadID & "-new-.jpg"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "assetpanelpic" Then
                    sPathToSave = root & sProjectName & "\images\asset" & sUploadID & ".png"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "asset" Then
                    sPathToSave = root & sProjectName & "\images\asset" & sUploadID & "-new-.png"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "desk" Then
                    sPathToSave = root & sProjectName & "\images\desk" & sUploadID & "-new-.png"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "deskpanelpic" Then
                    sPathToSave = root & sProjectName & "\images\desk" & sUploadID & ".png"
                    ResizeAndSaveImage(file, sPathToSave, 512, 512)
                ElseIf sUploadType = "project" Then
                    'Upload a project (.sm4 file or .zip file, like a .sm5 file).

                    'Save the .zip file to the Projects folder
                    file.SaveAs(root & sFilename)

                    'Extract the zip to a temp folder
                    Dim sExtractTo As String = _Startup.GetProjectFolderName(root, sFilename)
                    ' The archive stays at the root under its uploaded name. Its contents are
                    ' unpacked into the folder that GetProjectFolderName picks for it.
                    _Startup.ExtractArchive(root & sFilename, sExtractTo)

                    'Check that project.db file exists.
                    If Not System.IO.File.Exists(sExtractTo & "\data\project.db") And Not System.IO.File.Exists(sExtractTo & "\data\project.sdf") Then
                        ' An archive is accepted only if it holds data\project.db or
                        ' data\project.sdf. Otherwise the extracted folder is removed and the
                        ' error is reported.
                        sError = "Error: The uploaded project '" & sFilename & "' is invalid. Project database missing."
                        If System.IO.Directory.Exists(sExtractTo) Then
                            System.IO.Directory.Delete(sExtractTo, True)
                        End If
                    End If

                    'If the username is a hosted account, set an entry in the file for later.
                    If sError = "" AndAlso System.IO.File.Exists(root & "_engine\hosted.txt") Then

                        ' Runs only for a valid project and only when the engine folder holds
                        ' hosted.txt. The new folder's bare name serves as the project identifier.
                        _Startup.RecordHostedAccountID(root, System.IO.Path.GetFileName(sExtractTo), Me.Page)

                        'Create a log entry
                        If (System.IO.File.Exists(root & "_engine\hosted.txt")) Then
                            _Hosted.AddEventToHostedLog(root, "Upload project: " & System.IO.Path.GetFileName(sExtractTo), Me.Page)
                        End If

                    End If

                ElseIf sUploadType = "floor" Then
                    ' The floor plan is saved under its uploaded name, replacing any file of that
                    ' name.
                    file.SaveAs(root & sProjectName & "\images\" & sFilename)

                    If LCase(System.IO.Path.GetExtension(sFilename)) = ".pdf" Then
                        Dim pdfPath As String = root & sProjectName & "\images\" & sFilename
                        Dim pngFileName As String = System.IO.Path.GetFileNameWithoutExtension(sFilename) & ".png"
                        Dim pngPath As String = root & sProjectName & "\images\" & pngFileName
                        ' A PDF is turned into a PNG of the same base name, for example
                        ' "Level2.pdf" becomes "Level2.png". The reply then names the PNG. The PDF
                        ' is deleted whether or not the conversion succeeds.
                        If _Misc.ConvertPdfToPng(pdfPath, pngPath) Then
                            System.IO.File.Delete(pdfPath)
                            sFilename = pngFileName
                        Else
                            System.IO.File.Delete(pdfPath)
                            sError = "Error: Failed to convert PDF to image. Ensure the PDF is a valid floorplan."
                        End If
                    End If

                ElseIf sUploadType = "replacefloor" Then
                    ' This branch matches the "floor" branch step for step, including the PDF to
                    ' PNG conversion.
                    file.SaveAs(root & sProjectName & "\images\" & sFilename)

                    If LCase(System.IO.Path.GetExtension(sFilename)) = ".pdf" Then
                        Dim pdfPath As String = root & sProjectName & "\images\" & sFilename
                        Dim pngFileName As String = System.IO.Path.GetFileNameWithoutExtension(sFilename) & ".png"
                        Dim pngPath As String = root & sProjectName & "\images\" & pngFileName
                        If _Misc.ConvertPdfToPng(pdfPath, pngPath) Then
                            System.IO.File.Delete(pdfPath)
                            sFilename = pngFileName
                        Else
                            System.IO.File.Delete(pdfPath)
                            sError = "Error: Failed to convert PDF to image. Ensure the PDF is a valid floorplan."
                        End If
                    End If

                ElseIf sUploadType = "pageicon" Then
                    ' The file on disk carries a "pageicon_" prefix but the reply omits it. For
                    ' example "home.jpg" is stored as "pageicon_home.png" and answered as
                    ' "home.png".
                    sPathToSave = root & sProjectName & "\images\pageicon_" & sNewFilename & ".png"
                    sFilename = sNewFilename & ".png"
                    ResizeAndSaveImage(file, sPathToSave, 128, 128)
                ElseIf sUploadType = "stamp" Then
                    ' The limit is 2097152 bytes, which is 2 × 1024 × 1024.
                    If file.ContentLength > 2097152 Then
                        sError = "Error: Stamp images must be under 2 MB."
                    Else
                        Dim stampsDir As String = root & sProjectName & "\images\stamps\"
                        If Not System.IO.Directory.Exists(stampsDir) Then
                            System.IO.Directory.CreateDirectory(stampsDir)
                        End If
                        ' Keeps only letters, digits, spaces, underscores and hyphens. For example
                        ' "My Stamp!(1)" becomes "My Stamp1". A name that strips to nothing gets
                        ' "stamp" plus a unique ID instead.
                        Dim label As String = Regex.Replace(sNewFilename, "[^a-zA-Z0-9 _\-]", "").Trim()
                        If label = "" Then
                            label = "stamp" & _Misc.GetUniqueID()
                        End If
                        sFilename = label & ext
                        ' The 20-file limit counts every file in the stamps folder. It applies
                        ' only to new names, so re-uploading an existing stamp name overwrites
                        ' that stamp even at the limit.
                        If Not System.IO.File.Exists(stampsDir & sFilename) AndAlso System.IO.Directory.GetFiles(stampsDir).Length >= 20 Then
                            sError = "Error: Stamp limit reached (20 per project). Delete an existing custom stamp first."
                        Else
                            file.SaveAs(stampsDir & sFilename)
                        End If
                    End If
                ElseIf sUploadType = "importassetcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    ' Each import or sync CSV type is saved under a fixed name in the project's
                    ' import folder. The folder is created first, and a later upload of the same
                    ' type replaces the earlier file.
                    file.SaveAs(root & sProjectName & "\import\importassets.csv")
                ElseIf sUploadType = "syncassetcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    file.SaveAs(root & sProjectName & "\import\syncassets.csv")
                ElseIf sUploadType = "importdeskcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    file.SaveAs(root & sProjectName & "\import\importdesks.csv")
                ElseIf sUploadType = "syncdeskcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    file.SaveAs(root & sProjectName & "\import\syncdesks.csv")
                ElseIf sUploadType = "importempcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    file.SaveAs(root & sProjectName & "\import\importemployees.csv")
                ElseIf sUploadType = "syncempcsv" Then
                    If Not System.IO.Directory.Exists(root & sProjectName & "\import") Then
                        System.IO.Directory.CreateDirectory(root & sProjectName & "\import")
                    End If
                    file.SaveAs(root & sProjectName & "\import\syncemployees.csv")
                ElseIf sUploadType = "synccsv" Or sUploadType = "importcsv" Then
                    ' These two types keep the uploaded name and are saved in the project folder
                    ' itself, not in the import folder.
                    file.SaveAs(root & sProjectName & "\" & sFilename)

                End If

                'Set the image nocache version number.
                If Not sUploadType = "project" Then
                    ' Runs for every type except "project", even when a branch has set sError (for
                    ' example a full stamp folder).
                    _Employee.SetNoCacheValue(root, sProjectName, Me.Page, Nothing)
                End If

            Catch ex As Exception
                ' The reply text is the exception message with an "ERROR: " prefix, while branch
                ' errors use "Error: ".
                sError = "ERROR: " & ex.Message.ToString

            End Try
            If sError <> "" Then
                Response.Clear()
                Response.Write(sError)
                Response.End()
                Exit Sub
            End If

            Response.Clear()
            ' Replies with sFilename, which the PDF, page icon and stamp branches may have changed
            ' from the uploaded name.
            Response.Write(sFilename)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' The import records (JSON) of an uploaded CSV, Active Directory or Entra ID, for the import
    ''' type named in the query string as the uploads name it; the import functions read the
    ''' query string's fieldmap, else the map saved for the type.
    ''' </summary>
    Sub GetImportJson()
        Dim cn As Object
        Dim sJson As String
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sImportType As String = Request.QueryString("importtype")

        ' Ends without any reply when the caller lacks manage rights for the project.
        If RequireManagePermission(sProjectName) = False Then Exit Sub
        _Misc.opendb(cn, root, sProjectName)
        If sImportType = "importad" Or sImportType = "syncad" Then
            ' The two Active Directory types and the two Entra ID types each go to their own
            ' reader. Every other import type is read from the uploaded CSV.
            sJson = _Import2.GetImportJson_FromAD(cn, sImportType, Me.Page, root, sProjectName)
        ElseIf sImportType = "importazuread" Or sImportType = "syncazuread" Then
            sJson = _Import2.GetImportJson_FromAzureAD(cn, sImportType, Me.Page, root, sProjectName, Session)
        Else
            sJson = _Import2.GetImportJson_FromCSV(root, sProjectName, cn, sImportType, Me.Page)
        End If
        ' The connection is closed before the reply, since Response.End stops the method.
        cn.Close()

        Response.Clear()
        Response.Write(sJson)
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves the posted Active Directory connection fields as GetADDomains reads them (a password
    ''' encrypted, a blank one kept) and answers the stored connection without the passwords.
    ''' </summary>
    Sub SaveADSettings()
        Dim cn As Object
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim oSettings As New Dictionary(Of String, String)

        If RequirePermission(sProjectName, "edit_side_menu") = False Then Exit Sub
        _Misc.opendb(cn, root, sProjectName)
        ' The unnumbered keys hold the first directory connection and the "2" keys hold the
        ' second.
        For Each sKey In {"adserver", "adfilter", "adusername", "adpassword", "adusessl", "adserver2", "adfilter2", "adusername2", "adpassword2", "adusessl2", "adseconddomain"}
            If sKey.StartsWith("adpassword") Then
                ' A password is stored encrypted and only when non-blank, so a blank or absent
                ' field keeps the stored password. Passwords never enter the reply.
                If Request.Form(sKey) <> "" Then SyncScheduler.SaveProperty(cn, sKey, _Misc.Crypto.EncryptSecure(Request.Form(sKey)))
            Else
                ' An absent field leaves the stored value untouched, while an empty field
                ' overwrites it with "". Either way the value read back from the database goes
                ' into the reply.
                If Request.Form(sKey) IsNot Nothing Then SyncScheduler.SaveProperty(cn, sKey, Request.Form(sKey))
                oSettings(sKey) = _Azure.GetAzureSetting(cn, sKey)
            End If
        Next
        cn.Close()

        Response.Clear()
        Response.Write(JsonConvert.SerializeObject(oSettings))
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves the posted fieldmap as the _Properties row named by the import type (the map
    ''' GetImportMapArray reads when the query string gives none) and answers the stored map.
    ''' </summary>
    Sub SaveImportMap()
        Dim cn As Object
        Dim sMap As String
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sImportType As String = Request.Form("importtype")

        If RequirePermission(sProjectName, "edit_side_menu") = False Then Exit Sub
        _Misc.opendb(cn, root, sProjectName)
        ' Without a posted fieldmap nothing is written, and the call simply returns the map
        ' already stored for this import type.
        If Request.Form("fieldmap") IsNot Nothing Then SyncScheduler.SaveProperty(cn, sImportType, Request.Form("fieldmap"))
        sMap = _Azure.GetAzureSetting(cn, sImportType)
        cn.Close()

        Response.Clear()
        Response.Write(sMap)
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves an uploaded image to sImagePath. It resizes the image only when it is wider than w,
    ''' and writes JPEG or PNG according to the path's last four characters.
    ''' </summary>
    Sub ResizeAndSaveImage(ByVal [file] As HttpPostedFile, ByVal sImagePath As String, ByVal w As Integer, ByVal h As Integer)
        ' The whole image is decoded from the upload stream. A stream that is not a readable image
        ' throws here, and UploadToServer turns that into an "ERROR: " reply.
        Dim sourceImage As System.Drawing.Image = System.Drawing.Image.FromStream([file].InputStream)
        sImagePath = sImagePath.Replace("\"c, IO.Path.DirectorySeparatorChar) ' libgdiplus saves to the path itself, without MONO_IOMAP

        'Resize image if width greater than w:
        Dim newImage As System.Drawing.Image
        ' Only width is tested. A 400×2000 image with w = 512 is saved at its own size, while a
        ' 1024×300 image is resized.
        If sourceImage.Width > w Then
            Dim newSize As System.Drawing.Size
            newSize.Height = h
            newSize.Width = w
            ' The target passed is exactly w×h, whatever the source's shape.
            newImage = _Misc.ResizeImage(sourceImage, newSize)

            ' A path ending in neither ".jpg" nor ".png" saves nothing and raises no error. A
            ' ".jpeg" ending falls in that case, because its last four characters are "jpeg".
            If LCase(Right(sImagePath, 4)) = ".jpg" Then
                newImage.Save(sImagePath, System.Drawing.Imaging.ImageFormat.Jpeg)
            ElseIf LCase(Right(sImagePath, 4)) = ".png" Then
                newImage.Save(sImagePath, System.Drawing.Imaging.ImageFormat.Png)
            End If
            newImage.Dispose()
        Else
            If LCase(Right(sImagePath, 4)) = ".jpg" Then
                sourceImage.Save(sImagePath, System.Drawing.Imaging.ImageFormat.Jpeg)
            ElseIf LCase(Right(sImagePath, 4)) = ".png" Then
                sourceImage.Save(sImagePath, System.Drawing.Imaging.ImageFormat.Png)
            End If
        End If
        ' The source image is disposed only after the resized copy has been made and saved from
        ' it.
        sourceImage.Dispose()

    End Sub

    Sub CreateiCalendar()

        Dim db As Object
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sEmpID As String = Request.Form("empid")
        Dim sForce As String = Request.Form("force")

        _Misc.opendb(db, root, sProjectName)

        ' CreateCalendarFile works on the open connection and returns the file name that is sent
        ' back. The "force" form value is passed through unchanged.
        Dim filename As String = _Asset.CreateCalendarFile(root, sProjectName, sEmpID, db, Me.Page, sForce)

        db.Close()

        Response.Clear()
        Response.Write(filename)
        Response.End()

    End Sub

    Sub DownloadBackup()

        Dim db As Object
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sZipName As String

        ' An empty project name, or one that IsPlainName rejects, ends the method without writing
        ' any reply.
        If sProjectName <> "" AndAlso IsPlainName(sProjectName) Then

            sZipName = sProjectName & ".sm5.zip"

            If System.IO.File.Exists(root & sProjectName & "\data\sqlserver.txt") Then
                ' A project kept in SQL Server has its data copied into SQLite first, so the
                ' archive carries a database file.
                _Misc.ConvertSQLServerToSQLite(root, sProjectName)
            End If

            _Misc.opendb(db, root, sProjectName)

            ' The backup is logged in the project's own database before that database is copied.
            _Misc.RecordAction(sProjectName, db, "Create Backup", "Project Backed up", Request, Session)

            db.Close()

            'Copy the project to a temp folder:
            My.Computer.FileSystem.CopyDirectory(root & sProjectName, root & "zip_" & sProjectName, True)
            ' ZipFile.CreateFromDirectory throws when the target file already exists, so any
            ' earlier backup of this project is removed first.
            If System.IO.File.Exists(root & sZipName) Then
                System.IO.File.Delete(root & sZipName)
            End If

            'Hack to prevent SQLServer projects being zipped as SQLite:
            If System.IO.File.Exists(root & "zip_" & sProjectName & "\data\sqlserver.txt") Then
                ' Only the temporary copy loses this marker, so the live project still uses SQL
                ' Server.
                System.IO.File.Delete(root & "zip_" & sProjectName & "\data\sqlserver.txt")
            End If

            'Create zip:
            System.IO.Compression.ZipFile.CreateFromDirectory(root & "zip_" & sProjectName, root & sZipName)

            'Remove the temp folder:
            IO.Directory.Delete(root & "zip_" & sProjectName, True)

            Response.Clear()
            Response.AppendHeader("Content-Disposition", "attachment; filename=""" & sZipName & """")
            Response.ContentType = "application/zip"

            ' The archive stays at the root after it is sent and is replaced by the next backup of
            ' the same project.
            Response.WriteFile(root & sZipName)
            Response.End()

        End If

    End Sub

    ''' <summary>
    ''' Reports whether the desk has bookings that have not yet ended. An empty reply means there is
    ''' no conflict.
    ''' </summary>
    Sub CheckEmpToDeskConflict()

        Dim sError As String = ""
        Dim db As Object
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sDeskID As String = Request.Form("deskid")
        Dim sql As String
        Dim cmd As Object

        _Misc.opendb(db, root, sProjectName)

        ' Check for future bookings on this desk
        sql = "SELECT COUNT(*) FROM _Bookings WHERE desk_id = @deskid AND EndTime >= @now"
        ' The desk ID and the current time go in as parameters rather than as part of the SQL
        ' text.
        cmd = db.CreateCommand
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@deskid", sDeskID)
        ' "Now" is the project's local time, formatted as yyyy-MM-dd HH:mm:ss, whose text order
        ' matches time order. For example, 01:00 UTC in a UTC+10 project gives "… 11:00:00".
        cmd.Parameters.AddWithValue("@now", TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, _Misc.GetProjectTimeZone(sProjectName, Session)).ToString("yyyy-MM-dd HH:mm:ss"))
        Dim bookingCount As Integer = CInt(cmd.ExecuteScalar())
        cmd.Dispose()

        If bookingCount > 0 Then
            ' For example, three matching rows give "…because there are 3 future booking(s) for
            ' this desk."
            sError = "The employee cannot be assigned because there are " & bookingCount & " future booking(s) for this desk."
        End If

        db.Close()

        Response.Clear()
        Response.Write(sError)
        Response.End()

    End Sub

    Sub GetAdminPasswordStatus()

        Dim db As Object
        Dim root As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim bStaffDemo As Boolean
        Dim bSharedApproverDemo As Boolean

        _Misc.opendb(db, root, sProjectName)

        ' The two flags are read only after this call, and the reply uses only bStaffDemo.
        _Startup.CheckDemoPasswords(db, bStaffDemo, bSharedApproverDemo)
        db.Close()

        Response.Clear()
        ' Answers "Admin" when the staff flag is False and an empty string when it is True.
        If Not bStaffDemo Then
            Response.Write("Admin")
        Else
            Response.Write("")
        End If
        Response.End()

    End Sub

End Class
