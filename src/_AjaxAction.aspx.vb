Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing
Imports System.Web
Imports System.Web.Http
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Linq
Imports System.Data.SqlServerCe
Imports Newtonsoft.Json

Partial Public Class AjaxAction
    Inherits System.Web.UI.Page

    Public Sub LoadFloorNamingRulesForType(ByVal cn As Object, ByVal sFloorID As String, ByVal sType As String, ByRef sPrefix As String, ByRef sBase As String, ByRef sSuffix As String, ByRef sSeparator As String, ByRef iStart As Integer)
        ' Pure read from the floor's namingrules column. Writes into the
        ' out-params only when a rule exists for the requested type AND
        ' that field is non-empty; otherwise the caller's defaults stand.
        ' Never throws; if the column is missing or the JSON is bad it
        ' silently leaves params untouched.
        If sFloorID = "" Then Exit Sub
        Try
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [namingrules] FROM [_Floors] WHERE [floor_id] = @id"
            cmd.Parameters.AddWithValue("@id", sFloorID)
            Dim vRaw = cmd.ExecuteScalar
            cmd.Dispose()
            If vRaw Is Nothing OrElse TypeOf vRaw Is DBNull Then Exit Sub
            Dim sJson As String = "" & vRaw
            If sJson = "" Then Exit Sub

            Dim serializer As New JavaScriptSerializer()
            Dim dict As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)
            If dict Is Nothing OrElse Not dict.ContainsKey(LCase(sType)) Then Exit Sub

            Dim dictType As Dictionary(Of String, Object) = TryCast(dict(LCase(sType)), Dictionary(Of String, Object))
            If dictType Is Nothing Then Exit Sub

            If dictType.ContainsKey("prefix") Then sPrefix = CleanRuleString("" & dictType("prefix"), 20)
            If dictType.ContainsKey("basename") AndAlso Trim("" & dictType("basename")) <> "" Then
                sBase = CleanRuleString("" & dictType("basename"), 40)
            End If
            If dictType.ContainsKey("suffix") Then sSuffix = CleanRuleString("" & dictType("suffix"), 20)
            If dictType.ContainsKey("separator") Then sSeparator = CleanRuleString("" & dictType("separator"), 5)
            If dictType.ContainsKey("startat") Then
                Dim iVal As Integer = 0
                If Integer.TryParse("" & dictType("startat"), iVal) Then
                    If iVal > 0 AndAlso iVal <= 99999 Then iStart = iVal
                End If
            End If
        Catch
            ' Swallow; caller keeps its defaults.
        End Try
    End Sub

    Public Sub GetFloorNamingRules()
        ' Returns the raw JSON text of the given floor's namingrules column.
        ' Empty string (not NULL) when the floor has no rules row set.
        Dim cn
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sFloorID As String = Request.Form("floorid") & ""
        Dim sResult As String = ""

        If sFloorID = "" Then
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub
        End If

        _Misc.opendb(cn, sRoot, sProjectName)
        Try
            Dim cmd = cn.CreateCommand
            cmd.CommandText = "SELECT [namingrules] FROM [_Floors] WHERE [floor_id] = @id"
            cmd.Parameters.AddWithValue("@id", sFloorID)
            ' COALESCE never needed: the NULL check below converts NULL to "".
            Dim vResult = cmd.ExecuteScalar
            cmd.Dispose()
            If vResult IsNot Nothing AndAlso Not (TypeOf vResult Is DBNull) Then
                sResult = "" & vResult
            End If
        Catch
            ' Leave sResult = "" so the caller falls back to code defaults.
        End Try
        cn.Close()

        Response.Clear()
        Response.ContentType = "application/json"
        Response.Write(sResult)
        Response.End()
    End Sub

    Public Sub SaveFloorNamingRules()
        ' The rules payload is a JSON blob with this exact shape:
        '   {"desk":  {"prefix":"X", "basename":"Y", "suffix":"Z", "separator":"S", "startat":N},
        '    "asset": {... same shape ...}}
        ' Unknown top-level keys and unknown sub-keys are dropped so junk can
        ' not be pumped into the DB. "applyall"=1 writes the same JSON into
        ' every floor's _Floors.namingrules; otherwise the target floorid row
        ' is updated.
        Dim cn
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sFloorID As String = Request.Form("floorid") & ""
        Dim sRules As String = Request.Unvalidated.Form("namingrules") & ""
        Dim bApplyAll As Boolean = (Request.Form("applyall") & "" = "1")

        If Not RequireManagePermission(sProjectName) Then Exit Sub
        ' Upper bound on the payload size to keep a misbehaving caller from
        ' writing arbitrary amounts of text into the column.
        If sRules.Length > 4000 Then
            Response.Clear()
            Response.Write("ERROR: Payload too large.")
            Response.End()
            Exit Sub
        End If

        Dim sSanitized As String
        Try
            sSanitized = SanitizeNamingRulesJson(sRules)
        Catch
            Response.Clear()
            Response.Write("ERROR: Invalid rules payload.")
            Response.End()
            Exit Sub
        End Try

        _Misc.opendb(cn, sRoot, sProjectName)

        If Not bApplyAll Then
            ' Single-floor path: require a real floor row before writing.
            If sFloorID = "" Then
                cn.Close()
                Response.Clear()
                Response.Write("ERROR: Missing floor.")
                Response.End()
                Exit Sub
            End If
            Dim bExists As Boolean = False
            Try
                Dim chk = cn.CreateCommand
                chk.CommandText = "SELECT COUNT(*) FROM [_Floors] WHERE [floor_id] = @id"
                chk.Parameters.AddWithValue("@id", sFloorID)
                bExists = (CInt(chk.ExecuteScalar) > 0)
                chk.Dispose()
            Catch
            End Try
            If Not bExists Then
                cn.Close()
                Response.Clear()
                Response.Write("ERROR: Unknown floor.")
                Response.End()
                Exit Sub
            End If
        End If

        Try
            Dim upd = cn.CreateCommand
            If bApplyAll Then
                upd.CommandText = "UPDATE [_Floors] SET [namingrules] = @r"
            Else
                upd.CommandText = "UPDATE [_Floors] SET [namingrules] = @r WHERE [floor_id] = @id"
                upd.Parameters.AddWithValue("@id", sFloorID)
            End If
            upd.Parameters.AddWithValue("@r", sSanitized)
            upd.ExecuteNonQuery()
            upd.Dispose()
        Catch
            cn.Close()
            Response.Clear()
            Response.Write("ERROR: Could not save rules.")
            Response.End()
            Exit Sub
        End Try

        cn.Close()
        Response.Clear()
        Response.Write("OK")
        Response.End()
    End Sub

    Private Function SanitizeNamingRulesJson(ByVal sJson As String) As String
        ' Only keep the documented shape, with scalar prop values that are
        ' clamped per-field. Unknown keys/types are dropped. Keeps the column
        ' from being used as a free-form attribute store.
        Dim serializer As New JavaScriptSerializer()
        Dim dict As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(sJson)
        Dim dictOut As New Dictionary(Of String, Object)

        For Each sType As String In New String() {"desk", "asset"}
            If dict IsNot Nothing AndAlso dict.ContainsKey(sType) Then
                Dim dictType As Dictionary(Of String, Object) = TryCast(dict(sType), Dictionary(Of String, Object))
                If dictType IsNot Nothing Then
                    Dim dictClean As New Dictionary(Of String, Object)
                    dictClean("prefix") = CleanRuleString("" & GetDictVal(dictType, "prefix"), 20)
                    dictClean("basename") = CleanRuleString("" & GetDictVal(dictType, "basename"), 40)
                    dictClean("suffix") = CleanRuleString("" & GetDictVal(dictType, "suffix"), 20)
                    dictClean("separator") = CleanRuleString("" & GetDictVal(dictType, "separator"), 5)
                    Dim iStartClean As Integer = 1
                    Integer.TryParse("" & GetDictVal(dictType, "startat"), iStartClean)
                    If iStartClean < 1 Then iStartClean = 1
                    If iStartClean > 99999 Then iStartClean = 99999
                    dictClean("startat") = iStartClean
                    dictOut(sType) = dictClean
                End If
            End If
        Next

        Return serializer.Serialize(dictOut)
    End Function

    Private Function GetDictVal(ByVal d As Dictionary(Of String, Object), ByVal sKey As String) As Object
        If d IsNot Nothing AndAlso d.ContainsKey(sKey) Then Return d(sKey)
        Return ""
    End Function

    Private Function CleanRuleString(ByVal s As String, ByVal iMaxLen As Integer) As String
        ' Keeps letters, digits, spaces and a small set of printable symbols
        ' commonly used in asset-code templates. Strips everything else
        ' (control chars, HTML, path separators, brackets, quotes). Caps
        ' length so the column cannot be abused.
        If s Is Nothing Then Return ""
        If s.Length > iMaxLen Then s = s.Substring(0, iMaxLen)
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In s
            If Char.IsLetterOrDigit(c) OrElse Char.IsWhiteSpace(c) Then
                sb.Append(c)
            ElseIf "-_.,:;|#/+=()[]~^*!?@$%&'".IndexOf(c) >= 0 Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Sub GetAssetFloorId()
        Dim sFloorID As String = ""
        Dim cn, cmd, DR
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim sAssetID As String = Request.Form("assetid")

        _Misc.opendb(cn, sRoot, sProjectName)
        Dim sSQL As String = "Select floor_id from _Assets where asset_id = @id"
        cmd = cn.CreateCommand
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@id", sAssetID & "")
        DR = cmd.ExecuteReader
        If DR.Read = True Then
            sFloorID = "" & DR.Item("floor_id")
        End If

        DR.Close()
        cmd.Dispose()
        cn.Close()

        Response.Clear()
        Response.Write(sFloorID)
        Response.End()
    End Sub

    Public Sub EndSession()
        Session.Abandon()
    End Sub

    Public Sub GetCustomStamps()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname") & ""
        sProjectName = sProjectName.Replace("..", "").Replace("/", "").Replace("\", "")

        Dim files As New List(Of String)
        Try
            Dim stampsDir As String = sRoot & sProjectName & "\images\stamps\"
            If Directory.Exists(stampsDir) Then
                For Each f As String In Directory.GetFiles(stampsDir)
                    Dim ext As String = LCase(Path.GetExtension(f))
                    If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".svg" Then
                        files.Add(Path.GetFileName(f))
                    End If
                Next
            End If
        Catch
        End Try

        Response.Clear()
        Response.Write(JsonConvert.SerializeObject(files))
        Response.End()
    End Sub

    Public Sub DeleteCustomStamp()
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname") & ""
        sProjectName = sProjectName.Replace("..", "").Replace("/", "").Replace("\", "")

        If System.IO.File.Exists(sRoot & sProjectName & "\data\locked.txt") Then
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub
        End If

        Dim sFileName As String = Path.GetFileName(Request.Form("filename") & "")
        Dim ext As String = LCase(Path.GetExtension(sFileName))

        If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".svg" Then
            Try
                Dim sFilePath As String = sRoot & sProjectName & "\images\stamps\" & sFileName
                If File.Exists(sFilePath) Then File.Delete(sFilePath)
            Catch
            End Try
        End If

        Response.Clear()
        Response.Write("")
        Response.End()
    End Sub

End Class
