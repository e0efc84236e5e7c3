' Handles image updates and sync checks for an import. AddtoADImgList appends one JSON object per
' changed image to a StringBuilder. GenerateImagesFromStagedAD parses such a list and copies each
' staged photo into the project's images folder as <id>.jpg, optionally deleting staged photos
' afterwards. GetSyncProtectedGroupIDs loads lowercased group ids, which IsSyncProtected matches
' against a row's SecurityGroup_id. IsSyncSourced flags rows with a sync source or azure id.
Imports Newtonsoft.Json

Partial Module _Import2

    Public Sub GenerateImagesFromStagedAD(json_ADImgUpdates As String, sRootPath As String, sProjectName As String, Optional bDeleteStaged As Boolean = False)

        ' sRootPath must end with a separator, e.g. "C:\data\" & "proj" gives
        ' "C:\data\proj\import\".
        Dim sStagedPath As String = sRootPath & sProjectName & "\import\"
        Dim sDir As String = sRootPath & sProjectName & "\images\"

        Try

            ' The result is late-bound, and the loop indexes it as an array of objects with id and
            ' username.
            Dim oUpdates As Object = JsonConvert.DeserializeObject(json_ADImgUpdates)

            If oUpdates IsNot Nothing AndAlso oUpdates.count > 0 Then
                If Not IO.Directory.Exists(sDir) Then
                    IO.Directory.CreateDirectory(sDir)
                End If

                For i As Integer = 0 To oUpdates.count - 1
                    Try
                        ' A missing property throws, and the inner Catch skips just this entry; an
                        ' empty value is skipped by the check below.
                        Dim id As String = "" & oUpdates(i)("id").value
                        Dim username As String = "" & oUpdates(i)("username").value
                        If id <> "" AndAlso username <> "" Then
                            ' Entries with no staged file for the username's key leave any
                            ' existing image untouched.
                            Dim sPath As String = sStagedPath & "adphoto_" & ADStagePhotoKey(username) & ".jpg"
                            If IO.File.Exists(sPath) Then
                                IO.File.Copy(sPath, sDir & id & ".jpg", True)
                            End If
                        End If
                    Catch : End Try
                Next
            End If
        Catch
        End Try

        ' This runs even if parsing failed, and removes every staged photo, not only those copied.
        If bDeleteStaged Then
            Try
                If IO.Directory.Exists(sStagedPath) Then
                    For Each file In IO.Directory.GetFiles(sStagedPath, "adphoto_*.jpg", IO.SearchOption.TopDirectoryOnly)
                        Try
                            IO.File.Delete(file)
                        Catch : End Try
                    Next
                End If
            Catch : End Try
        End If

    End Sub

    Public Sub AddtoADImgList(ByRef sJsonADImgUpdates As System.Text.StringBuilder, DBImgBytes As String, ImportImgBytes As String, sImportUsername As String, sImportID As String, Optional sAzureID As String = "")
        ' "0" means the import has no image, and equal values count as unchanged, so neither adds
        ' an entry.
        If ImportImgBytes <> "0" AndAlso DBImgBytes <> ImportImgBytes Then
            Dim sAzureIDSub As String = ""
            ' The fragment starts by closing the username string, so the closing quote appended
            ' next ends the azureid value instead.
            If sAzureID <> "" Then sAzureIDSub = """, ""azureid"":""" & JsonEscape(sAzureID)
            ' Each entry ends with a comma, e.g. {"id":"7", "username":"jo"},, so the caller must
            ' trim it and add brackets to form an array.
            sJsonADImgUpdates.Append("{""id"":""" & JsonEscape(sImportID) & """, ""username"":""" & JsonEscape(sImportUsername) & sAzureIDSub & """},")
        End If
    End Sub

    ''' <summary>Escapes a value (Nothing as "") for placing between literal quotes in the import JSON.</summary>
    Private Function JsonEscape(s As String) As String
        Dim sQuoted As String = JsonConvert.ToString("" & s)
        ' JsonConvert.ToString returns the value wrapped in quotes, so the first and last
        ' characters are dropped.
        Return sQuoted.Substring(1, sQuoted.Length - 2)
    End Function

    Public Function GetSyncProtectedGroupIDs(cn As Object) As List(Of String)

        Dim oList As New List(Of String)
        ' "admin" is returned even if the query fails.
        oList.Add("admin")

        Try
            Dim cmd As Object = cn.CreateCommand()
            ' A null flag counts as not protected, and 'True' in any case counts as protected.
            cmd.CommandText = "SELECT [SecurityGroup_id] FROM [_SecurityGroups] WHERE LOWER(COALESCE([protect_from_sync],'')) = 'true'"
            Dim rd As Object = cmd.ExecuteReader

            While rd.Read
                ' Lowercased so that IsSyncProtected's lowercased comparison matches.
                Dim SecurityGroup_id As String = LCase("" & rd(0))
                If SecurityGroup_id <> "" AndAlso Not oList.Contains(SecurityGroup_id) Then
                    oList.Add(SecurityGroup_id)
                End If
            End While

            rd.Close()
            cmd.Dispose()

        Catch : End Try

        Return oList

    End Function

    Public Function IsSyncProtected(dataTable As DataTable, iRow As Integer, ProtectedGroupIDs As List(Of String)) As Boolean
        Try
            If dataTable.Columns.Contains("sys_protected") AndAlso LCase("" & dataTable.Rows(iRow).Item("sys_protected")) = "true" Then
                Return True
            End If
            If dataTable.Columns.Contains("SecurityGroup_id") AndAlso ProtectedGroupIDs.Contains(LCase("" & dataTable.Rows(iRow).Item("SecurityGroup_id"))) Then
                Return True
            End If
        Catch
        End Try
        ' Any exception, such as an out-of-range iRow, also ends here as False.
        Return False
    End Function

    Public Function IsSyncSourced(dataTable As DataTable, iRow As Integer) As Boolean
        Try
            ' DBNull becomes "" through the concatenation, so only a non-empty value counts.
            If dataTable.Columns.Contains("sys_syncsource") AndAlso "" & dataTable.Rows(iRow).Item("sys_syncsource") <> "" Then
                Return True
            End If
            If dataTable.Columns.Contains("sys_azureid") AndAlso "" & dataTable.Rows(iRow).Item("sys_azureid") <> "" Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

End Module
