' Builds the JSON array text of user records for an import, from either LDAP directory servers
' queried with DirectorySearcher or Microsoft Graph users fetched with a token held in the
' session. Both functions first get the field mapping as two index-aligned lists: import column
' names and source attribute names. They then preload lookup lists from database tables, turn each
' source record into parallel name and value lists, and emit one JSON object per record by hand
' into a StringBuilder. Some mapped columns, such as floor, desk and security group, are
' translated through helpers. Failures come back as strings starting with "Error:" rather than as
' exceptions, and each record gets an "id" built from a per-call unique prefix.
Imports System.IO
Imports Newtonsoft.Json
Imports System.DirectoryServices

Partial Module _Import2

    ''' <summary>
    ''' Reads each configured directory server in turn and returns one JSON array holding all of
    ''' their records. If any server fails or returns no records, it returns an "Error:" string at
    ''' once, and the records already built from earlier servers are discarded.
    ''' </summary>
    Function GetImportJson_FromAD(ByVal cn As Object, ByVal sImportType As String, ByVal Page As System.Web.UI.Page, sRootPath As String, sProjectName As String) As String

        Dim sb As New System.Text.StringBuilder
        Dim sList As New List(Of String)
        Dim sFields As New List(Of String)
        Dim sImportArray As New List(Of String)
        Dim sArray As New List(Of String)
        Dim iImageColumn As Integer
        Dim sImage As String
        Dim sADImageProperty As String = ""
        Dim iADImageProperty As Integer = -1
        Dim sUID As String
        Dim sCustomArray As String = ""
        Dim iArray As Integer

        Dim sFloorList_ID As New List(Of String)
        Dim sFloorList_Name As New List(Of String)
        Dim sGroupList_ID As New List(Of String)
        Dim sGroupList_Name As New List(Of String)
        Dim sDeskList As New List(Of String)
        Dim sDeskList_Recs As New List(Of Dictionary(Of String, String))
        Dim sDeskDeptList As New List(Of String)
        Dim sEmpList_IDs As New List(Of String)
        Dim sEmpList_Usernames As New List(Of String)

        Dim iCount As Integer
        Dim sResults As DirectoryServices.ResultPropertyCollection

        Dim colRecords As SearchResultCollection
        Dim dirEntry As DirectoryEntry
        Dim dirSearch As DirectorySearcher

        Dim myKey As String
        Dim sKey = ""
        Dim s = ""

        Dim sServer As String = ""
        Dim sFilter As String = ""
        Dim sUsername As String = ""
        Dim sPassword As String = ""

        ' Detect field-mapping mode from the request.
        Dim sManualFieldMap As String = ""
        ' The "fieldmap" query string is read only when a page with a request is supplied;
        ' otherwise an empty string is passed on to the mapping lookup.
        If Page IsNot Nothing AndAlso Page.Request IsNot Nothing Then
            sManualFieldMap = If(Page.Request.QueryString("fieldmap"), "")
        End If

        ' GetImportMapArray fills sImportArray and sArray as index-aligned lists. sImportArray(i)
        ' is the output column name, and sArray(i) is the directory attribute or, for "image
        ' file", a template containing [attribute]. A non-empty return is handed back unchanged as
        ' the whole result, and no directory query is made.
        sCustomArray = GetImportMapArray(cn, sImportType, sImportArray, sArray, sManualFieldMap)
        If sCustomArray <> "" Then Return sCustomArray
        If Page IsNot Nothing Then RecordManualSyncUsernameAttr(cn, sImportType, sImportArray, sArray)

        ' Track unique usernames across multiple AD servers so only the first record for
        ' a given username is imported. Subsequent duplicates are skipped and counted.
        Dim seenUsernames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Totalled across all servers and reported once in the audit entry near the end.
        Dim skippedDuplicates As Integer = 0

        ' Each lookup list is loaded only when its import column is mapped, so the database is
        ' read only for translations that will be used.
        If sImportArray.IndexOf("floorname") > -1 Then PopulateImportFloorArrays(sFloorList_ID, sFloorList_Name, cn)

        ' Desk lists are filled only for these two import types. For other types, a mapped "desk"
        ' column still reaches AddtoImportJson_Desk, but with empty lists.
        If sImportType = "importad" Or sImportType = "syncad" Then
            If sImportArray.IndexOf("desk") > -1 Then PopulateImportDeskLists(sDeskList, sDeskList_Recs, sDeskDeptList, cn)
        End If

        If sImportArray.IndexOf("security group") > -1 Then PopulateImportGroupArrays(sGroupList_ID, sGroupList_Name, cn)
        If sImportArray.IndexOf("assigned to username") > -1 Then PopulateImportEmpArrays(sEmpList_IDs, sEmpList_Usernames, cn)

        'used to prepend a unique identifier to each record drawn from ActiveDirectory.'
        sUID = GetUniqueID()

        'username (unique key) 
        s = ""
        ' s is the directory attribute mapped to "username". It stays empty when no username
        ' column is mapped, which turns off both duplicate filtering and photo file writing.
        If sImportArray.IndexOf("username") > -1 Then
            s = sArray(sImportArray.IndexOf("username"))
        End If


        ' Build outside the per-server loop so duplicates across servers are filtered.
        Const sADImageColName As String = "image file"
        ' An empty domain list skips the loop entirely, and the function returns "[]".
        Dim adDomains As List(Of ADDomainSettings) = GetADDomains(cn)

        sb.Append("[")

        For iServer As Integer = 0 To adDomains.Count - 1

            sServer = adDomains(iServer).Server
            sFilter = adDomains(iServer).Filter
            sUsername = adDomains(iServer).Username
            sPassword = adDomains(iServer).Password

            'get active directory server and filter information (filter).'
            '*************************************************************************
            dirEntry = CreateADEntry(sServer, sUsername, sPassword, adDomains(iServer).UseSSL)


            'get the collection of users based on the filter. '
            '*************************************************************************
            dirSearch = New DirectorySearcher(dirEntry)
            dirSearch.Filter = sFilter

            ' Page through results to avoid S_SIZELIMITEXCEEDED and hung requests.
            dirSearch.PageSize = 1000
            dirSearch.ServerTimeLimit = TimeSpan.FromMinutes(10)
            dirSearch.ClientTimeout = TimeSpan.FromMinutes(10)

            ' Add every mapped AD attribute to the DirectorySearcher's PropertiesToLoad
            ' so that extended attributes (custom extensions, non-default schema attribs)
            ' are explicitly requested from the server. Without this, DirectorySearcher
            ' may silently omit attributes it doesn't consider "default".
            For iArray = 0 To sArray.Count - 1
                dirSearch.PropertiesToLoad.Add(sArray(iArray))
            Next
            ' When sys_supervisor_key is mapped, each record's distinguished name is also
            ' requested so it can be emitted as sys_dn, whatever the other mapped columns are.
            Dim blnSysSupervisor As Boolean = sImportArray.IndexOf("sys_supervisor_key") > -1
            If blnSysSupervisor Then dirSearch.PropertiesToLoad.Add("distinguishedname")

            '*************************************************************
            Try
                ' Reading Count on a SearchResultCollection runs the search, so both lines sit
                ' inside the Try. Any failure disposes the searcher and entry before the error
                ' string is returned.
                colRecords = dirSearch.FindAll()
                iCount = colRecords.Count
            Catch ex As Exception
                dirSearch.Dispose()
                dirEntry.Dispose()
                Return "Error: AD server '" & sServer & "' failed: " & ex.Message & " Nothing was changed."
            End Try

            ' Guard: if the AD server returned no records, abort rather than returning
            ' an empty import array.
            If iCount = 0 Then
                ' A server with zero matches aborts the whole import, even when earlier servers
                ' have already produced records.
                colRecords.Dispose()
                dirSearch.Dispose()
                dirEntry.Dispose()
                Return "Error: AD server '" & sServer & "' returned 0 records — nothing was changed. Check the filter, credentials, and connectivity."
            End If

            ' iImageColumn is reused: here it holds the image mapping index, and later, in the
            ' catch-all branch, a field index.
            iImageColumn = sImportArray.IndexOf(sADImageColName)
            If iImageColumn > -1 Then 'find out which column contains the file image [filename] portion'
                ' The attribute named in the image template is found only from the first record's
                ' property names. For example, template "\\srv\pics\[cn].jpg" matches key "CN"
                ' because InStr compares without case. With several matches the last one wins,
                ' since the loop never exits early. sADImageProperty is not cleared between
                ' servers.
                sResults = colRecords.Item(0).Properties
                For r As Integer = 0 To sResults.Count - 1
                    sKey = sResults.PropertyNames(r)
                    If InStr(sArray(iImageColumn), "[" & sKey & "]", vbTextCompare) > 0 Then
                        sADImageProperty = sKey
                        iADImageProperty = r
                    End If
                Next
            End If

            ' iRecord also advances for skipped duplicates, so the ids from one server can have
            ' gaps.
            For iRecord As Integer = 0 To iCount - 1
                sResults = colRecords.Item(iRecord).Properties
                sFields.Clear()
                sList.Clear()

                'creates list of field names and field values from the Active Directory record. 
                '*************************************************************************
                For r As Integer = 0 To sResults.Count - 1
                    ' Only the first value of a multi-valued attribute is kept.
                    sKey = sResults.PropertyNames(r)
                    myKey = ""
                    ' A byte array stringifies as "System.Byte[]", so binary attributes become
                    ' empty text here. The photo branch reads the raw bytes from sResults instead.
                    If (sResults.Values(r)(0).ToString <> "System.Byte[]") Then
                        myKey = sResults.Values(r)(0)
                    End If
                    sFields.Add(sKey)
                    sList.Add(myKey)
                Next
                '*************************************************************************

                ' Dedup by username: skip this record if we've already imported a record
                ' with the same username (from a previous AD server in the list).
                Dim sUsernameValue As String = ""
                If s <> "" AndAlso sFields.IndexOf(s) > -1 Then sUsernameValue = sList(sFields.IndexOf(s)) & ""
                ' Filtering applies only with more than one domain and a non-empty username. The
                ' set ignores case, so "ABC" from the second server is skipped after "abc" from
                ' the first.
                If adDomains.Count > 1 AndAlso sUsernameValue <> "" Then
                    If seenUsernames.Contains(sUsernameValue) Then
                        skippedDuplicates += 1
                        Continue For
                    End If
                    seenUsernames.Add(sUsernameValue)
                End If

                'now create the json from the collection of fields'
                '*************************************************************************
                sb.Append("{")
                For iArray = 0 To sArray.Count - 1
                    ' Each mapped column takes exactly one branch, chosen by its import name. The
                    ' desk and security group helpers write into sb themselves; every other branch
                    ' appends "name":"value", with a trailing comma.
                    If sImportArray(iArray) = "desk" Then
                        If sFields.IndexOf(sArray(iArray)) > -1 Then sKey = sList(sFields.IndexOf(sArray(iArray))) Else sKey = ""
                        AddtoImportJson_Desk(sb, sKey, sDeskList, sDeskList_Recs, sDeskDeptList, cn)
                    ElseIf (sImportArray(iArray) = "floorname") And (sImportArray.IndexOf("deskname") = -1) Then
                        If sFields.IndexOf(sArray(iArray)) > -1 Then sKey = sList(sFields.IndexOf(sArray(iArray))) Else sKey = ""
                        sb.Append("""floor_id"":""" & GetImportFloor_id(sKey, sFloorList_ID, sFloorList_Name) & """,")
                    ElseIf (sImportArray(iArray) = "security group") Then
                        AddtoImportJson_SecurityGroup(sb, If(sFields.IndexOf(sArray(iArray)) > -1, sList(sFields.IndexOf(sArray(iArray))), ""), sGroupList_Name, sGroupList_ID, cn)
                    ElseIf sImportArray(iArray) = "assigned to username" Then
                        ' The username is translated to employee_id through the preloaded lists.
                        ' When the mapped attribute is absent from the record, employee_id is
                        ' written empty.
                        sb.Append("""employee_id"":""" & If(sFields.IndexOf(sArray(iArray)) > -1, GetImportEmp_id(sList(sFields.IndexOf(sArray(iArray))), sEmpList_IDs, sEmpList_Usernames), "") & """,")
                    ElseIf sImportArray(iArray) = "image file" Then
                        sImage = sArray(iArray)
                        ' The template text goes into the JSON unescaped, so its backslashes are
                        ' doubled here. Only the substituted attribute value is escaped through
                        ' JsonConvert.
                        sImage = sImage.Replace("\", "\\")
                        Dim sImageValue As String = JsonConvert.ToString(If(sFields.IndexOf(sADImageProperty) > -1, sList(sFields.IndexOf(sADImageProperty)), "") & "")
                        ' JsonConvert.ToString returns a quoted JSON literal, and dropping its
                        ' first and last characters leaves the escaped body. For example, a"b
                        ' becomes "a\"b" and then a\"b.
                        sImageValue = sImageValue.Substring(1, sImageValue.Length - 2)
                        sImage = sImage.Replace("[" & sADImageProperty & "]", sImageValue)
                        sb.Append("""" & sImportArray(iArray) & """:""" & sImage & """,")
                    ElseIf sImportArray(iArray) = "photo" Then
                        ' iLen stays "0" unless the column is thumbnailphoto or jpegphoto and
                        ' holds a value; it then takes the byte count. That count is emitted as
                        ' sys_adimagebytes.
                        Dim iLen As String = "0"
                        Dim sImgCol As String = sArray(iArray)
                        If LCase(sImgCol) = "thumbnailphoto" Or LCase(sImgCol) = "jpegphoto" Then
                            If sResults(sImgCol).Count > 0 AndAlso sResults(sImgCol)(0).ToString <> "" Then
                                iLen = sResults(sImgCol)(0).Length
                                Try
                                    ' The photo is saved only when a username value is known. The
                                    ' file is named through ADStagePhotoKey under root + project +
                                    ' "\import\", and the folder is created on first use. Write
                                    ' errors are swallowed, so the record is still emitted with
                                    ' its byte count.
                                    If sUsernameValue <> "" Then
                                        Dim adImportPath As String = sRootPath & sProjectName & "\import\"
                                        If Not System.IO.Directory.Exists(adImportPath) Then System.IO.Directory.CreateDirectory(adImportPath)
                                        System.IO.File.WriteAllBytes(adImportPath & "adphoto_" & ADStagePhotoKey(sUsernameValue) & ".jpg", sResults(sImgCol)(0))
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                        sb.Append("""sys_adimagebytes"":""" & iLen & """,")
                    Else 'all other fields
                        sKey = ""
                        ' A mapped attribute missing from this record yields an empty string, so
                        ' every mapped column appears in every directory record.
                        iImageColumn = sFields.IndexOf(sArray(iArray))
                        If iImageColumn > -1 Then sKey = sList(iImageColumn)

                        ' Escaping runs before the pipe replacement, so any "|" in the escaped
                        ' text is also turned into "?".
                        sKey = JsonEscape(sKey)

                        'json does not allow for the use of the pipe character "|".'
                        sKey = sKey.Replace("|", "?")
                        sb.Append("""" & sImportArray(iArray) & """:""" & sKey & """,")
                    End If
                Next

                If blnSysSupervisor Then
                    ' Distinguished name of the record, escaped for json.
                    Dim sDnValue As String = ""
                    ' Taken from the distinguishedname property requested at the top of the server
                    ' loop; it is empty if the server did not return it.
                    If sFields.IndexOf("distinguishedname") > -1 Then sDnValue = sList(sFields.IndexOf("distinguishedname")) & ""
                    sDnValue = JsonEscape(sDnValue).Replace("|", "?")
                    sb.Append("""sys_dn"":""" & sDnValue & """,")
                End If

                ' The id is text concatenation. For example, server 1, record 7 gives sUID & "17".
                ' No comma follows, because this is always the object's last property.
                sb.Append("""id"":""" & sUID & iServer & iRecord & """")

                'end of Json record '
                sb.Append("},")

            Next

            ' The search objects are disposed after each server, before the next server's entry is
            ' created.
            colRecords.Dispose()
            dirSearch.Dispose()
            dirEntry.Dispose()

        Next

        Dim sJson = sb.ToString

        'remove final record separator (comma).'
        If Right(sJson, 1) = "," Then sb.Length = sb.Length - 1

        'close json array. '
        sb.Append("]")

        sJson = sb.ToString

        ' An audit entry is written only when duplicates were skipped. A failure to record it is
        ' ignored, so the JSON is still returned.
        If skippedDuplicates > 0 Then
            Try
                RecordAction(sProjectName, cn, "AD Sync", skippedDuplicates & " duplicate username(s) from the second domain were skipped (first domain wins)", Nothing, Nothing)
            Catch
            End Try
        End If

        Return sJson

    End Function

    ''' <summary>
    ''' Produces the same JSON array shape from Microsoft Graph users. It needs an access token
    ''' under "AzureToken" in the session and fetches all users in a single Graph request.
    ''' </summary>
    Function GetImportJson_FromAzureAD(ByVal cn As Object, ByVal sImportType As String, ByVal Page As System.Web.UI.Page, sRootPath As String, sProjectName As String, session As System.Web.SessionState.HttpSessionState) As String

        Dim sb As New System.Text.StringBuilder
        Dim sList As New List(Of String)
        Dim sFields As New List(Of String)
        Dim sImportArray As New List(Of String)
        Dim sArray As New List(Of String)
        Dim sImage As String
        Dim sADImageProperty As String = ""
        Dim iADImageProperty As Integer = -1
        Dim sUID As String
        Dim sCustomArray As String = ""
        Dim iArray As Integer

        Dim sFloorList_ID As New List(Of String)
        Dim sFloorList_Name As New List(Of String)
        Dim sGroupList_ID As New List(Of String)
        Dim sGroupList_Name As New List(Of String)
        Dim sDeskList As New List(Of String)
        Dim sDeskList_Recs As New List(Of Dictionary(Of String, String))
        Dim sDeskDeptList As New List(Of String)

        ' Retrieve the access token stored in the session.
        Dim azureCloud As String = ""
        Dim accessToken As String = ""
        Dim valueArrayOfJsonObjects As Object
        Dim iCount As Integer = 0

        ' With no session or an empty token, it returns Nothing rather than an "Error:" string.
        ' The cloud setting is looked up only when a token exists and is passed to both validation
        ' and the Graph call.
        If session IsNot Nothing Then accessToken = "" & session("AzureToken")
        If accessToken <> "" Then azureCloud = GetAzureCloud(cn)
        If accessToken = "" Then Return Nothing

        If Not ValidateAzureToken(accessToken, azureCloud) Then
            Return "Error: Azure token has expired. Please re-authenticate and try again."
        End If

        ' Detect field-mapping mode from the request.
        Dim sManualFieldMap As String = ""
        If Page IsNot Nothing AndAlso Page.Request IsNot Nothing Then
            sManualFieldMap = If(Page.Request.QueryString("fieldmap"), "")
        End If

        sCustomArray = GetImportMapArray(cn, sImportType, sImportArray, sArray, sManualFieldMap)
        If sCustomArray <> "" Then Return sCustomArray
        If Page IsNot Nothing Then RecordManualSyncUsernameAttr(cn, sImportType, sImportArray, sArray)

        If sImportArray.IndexOf("floorname") > -1 Then PopulateImportFloorArrays(sFloorList_ID, sFloorList_Name, cn)
        ' Unlike the directory path, desk lists load for any import type, and no employee lookup
        ' exists here.
        If sImportArray.IndexOf("desk") > -1 Then PopulateImportDeskLists(sDeskList, sDeskList_Recs, sDeskDeptList, cn)
        If sImportArray.IndexOf("security group") > -1 Then PopulateImportGroupArrays(sGroupList_ID, sGroupList_Name, cn)

        'used to prepend a unique identifier to each record drawn from ActiveDirectory.'
        sUID = GetUniqueID()

        ' Check whether AzureSyncPhotos is enabled
        Dim azureSyncPhotos As Boolean = (LCase(GetAzureSetting(cn, "AzureSyncPhotos")) = "true")

        ' ------------------------------------------------------------------ '
        ' BULK path: One Graph API call for all users.
        ' ------------------------------------------------------------------ '
        Dim sImportSp_id As String = ""
        Dim sImportTenant_id As String = ""
        Dim sImportClient_id As String = ""
        Dim sImportClientSecret As String = ""
        Dim sImportUsername As String = ""
        Dim sImportPassword As String = ""
        Dim sImportImportFilter As String = ""

        ' Of these settings, only the client secret, username and password are used afterwards, by
        ' the Graph call.
        GetAzureSettings(sImportSp_id, sImportTenant_id, sImportClient_id, sImportClientSecret, sImportUsername, sImportPassword, sImportImportFilter, cn)

        Dim importIntunePhotoError As String = ""
        ' When this returns Nothing, a non-empty importIntunePhotoError is put into the returned
        ' message in place of the generic re-authenticate text.
        valueArrayOfJsonObjects = GetAzureJson_Import(accessToken, sArray, sImportArray, sImportClientSecret, sImportUsername, sImportPassword, azureCloud, importIntunePhotoError)

        If valueArrayOfJsonObjects Is Nothing Then
            If importIntunePhotoError <> "" Then
                Return "Error: Failed to retrieve data from Microsoft Graph API. " & importIntunePhotoError
            End If
            Return "Error: Failed to retrieve data from Microsoft Graph API. Please re-authenticate and try again."
        End If

        sb.Append("[")

        ' Users are handled late-bound. The Type check below relies on each property value being a
        ' Json.NET token.
        For Each AzureUser As Object In valueArrayOfJsonObjects
            sb.Append("{")
            sFields.Clear()
            sList.Clear()

            'creates list of field names and field values from the Graph API record.
            For Each p In AzureUser.Properties
                sFields.Add(p.Name.ToString())
                sList.Add(GraphValueToString(p.Value))

                ' onPremisesExtensionAttributes is an object; its members are flattened here.
                If p.Name.ToString() = "onPremisesExtensionAttributes" AndAlso p.Value.Type = Newtonsoft.Json.Linq.JTokenType.Object Then
                    For Each extProp In CType(p.Value, Newtonsoft.Json.Linq.JObject).Properties()
                        If (extProp.Value.ToString() & "") <> "" Then
                            sFields.Add(extProp.Name.ToString())
                            sList.Add(extProp.Value.ToString())
                        End If
                    Next
                End If

            Next

            'now create the json from the collection of fields'
            For iArray = 0 To sArray.Count - 1
                ' Unlike the directory path, a mapped attribute missing from the user is left out
                ' of that user's object rather than written empty.
                Dim idx As Integer = sFields.IndexOf(sArray(iArray))
                If idx > -1 Then
                    Dim sValue As String = sList(idx)
                    ' Here the pipe is replaced before escaping, the reverse of the directory
                    ' path's order.
                    sValue = Replace(sValue, "|", "?")

                    Dim jsonString As String = JsonConvert.ToString(sValue)
                    sValue = jsonString.Substring(1, jsonString.Length - 2)

                    If sImportArray(iArray) = "desk" Then
                        AddtoImportJson_Desk(sb, sValue, sDeskList, sDeskList_Recs, sDeskDeptList, cn)
                    ElseIf (sImportArray(iArray) = "floorname") And (sImportArray.IndexOf("deskname") = -1) Then
                        sb.Append("""floor_id"":""" & GetImportFloor_id(sValue, sFloorList_ID, sFloorList_Name) & """,")
                    ElseIf (sImportArray(iArray) = "security group") Then
                        AddtoImportJson_SecurityGroup(sb, sValue, sGroupList_Name, sGroupList_ID, cn)
                    Else
                        sb.Append("""" & sImportArray(iArray) & """:""" & sValue & """,")
                    End If
                ElseIf sImportArray(iArray) = "image file" Then
                    If sADImageProperty = "" Then
                        'determine the column number for the image location array'
                        For iKey As Integer = 0 To sFields.Count - 1
                            If InStr(sArray(iArray), "[" & sFields(iKey) & "]", vbTextCompare) > 0 Then
                                sADImageProperty = sFields(iKey)
                                iADImageProperty = iKey
                            End If
                        Next
                    End If
                    sImage = sArray(iArray)
                    sImage = sImage.Replace("\", "\\")
                    Dim sImageValue As String = JsonConvert.ToString(If(sFields.IndexOf(sADImageProperty) > -1, sList(sFields.IndexOf(sADImageProperty)), "") & "")
                    sImageValue = sImageValue.Substring(1, sImageValue.Length - 2)
                    sImage = sImage.Replace("[" & sADImageProperty & "]", sImageValue)
                    sb.Append("""" & sImportArray(iArray) & """:""" & sImage & """,")
                End If
            Next

            ' The Graph "id" field is emitted as sys_azureid without JSON escaping.
            Dim sAzureID As String = ""
            Dim azureIdIdx As Integer = sFields.IndexOf("id")
            If azureIdIdx > -1 Then sAzureID = sList(azureIdIdx)

            If azureSyncPhotos Then
                ' With photo sync on, every record gets sys_adimagebytes "1" as a flag rather than
                ' a byte count.
                sb.Append("""sys_adimagebytes"":""1"",")
            End If
            sb.Append("""sys_azureid"":""" & sAzureID & """,")

            iCount = iCount + 1
            'end of Json record '
            sb.Append("""id"":""" & sUID & iCount & """")
            sb.Append("},")

        Next

        Dim sJson = sb.ToString

        'remove final record separator (comma).'
        If Right(sJson, 1) = "," Then sb.Length = sb.Length - 1

        'close json array. '
        sb.Append("]")

        sJson = sb.ToString
        Return sJson

    End Function

    ''' <summary>
    ''' Reads every floor into two index-aligned lists, so floor_id at index i belongs to floorname
    ''' at index i. Both values are lowercased, and cn is used late-bound through CreateCommand and
    ''' ExecuteReader.
    ''' </summary>
    Sub PopulateImportFloorArrays(ByRef sFloorList_ID As List(Of String), ByRef sFloorList_Name As List(Of String), cn As Object)
        Dim sSQL As String
        Dim cmd, rst As Object

        sSQL = "Select floor_id, floorname from [_Floors]"

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        rst = cmd.ExecuteReader

        Do While rst.Read
            sFloorList_ID.Add(LCase("" & rst.Item("floor_id")))
            sFloorList_Name.Add(LCase("" & rst.Item("floorname")))
        Loop
        rst.Close()
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Builds the same index-aligned, lowercased pair of lists for security groups: ids in one list
    ''' and names in the other.
    ''' </summary>
    Sub PopulateImportGroupArrays(ByRef sGroupList_ID As List(Of String), ByRef sGroupList_Name As List(Of String), cn As Object)
        Dim sSQL As String
        Dim cmd, rst As Object

        sSQL = "Select securitygroup_id, [security group] from [_SecurityGroups]"

        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        rst = cmd.ExecuteReader

        Do While rst.Read
            sGroupList_ID.Add(LCase("" & rst.Item("securitygroup_id")))
            sGroupList_Name.Add(LCase("" & rst.Item("security group")))
        Loop
        rst.Close()
        cmd.Dispose()

    End Sub

End Module
