' Builds the HTML markup for every employee panel on one floor. GetPanels_Employee first fills
' index-aligned field lists from the panel theme and emits the panel template. It then collects
' layer visibility and service-request ids, and reads the floor's employees. For each row it fills
' the value lists, calls GetPanelStyles for the CSS classes and position style, and appends one
' div holding a span per field. DecodeStoredPanelValue turns entity-encoded stored text back into
' plain text so that it is encoded exactly once on output.
Imports System.Drawing
Imports System.Linq
Imports ObbeLia.HelperFunctions
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Web.HttpUtility
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Net.Http
Imports System.Data.SqlClient
Imports System.Web

Partial Class AjaxAction
    Inherits System.Web.UI.Page

#Region "Public Methods"

    ''' <summary>
    ''' Returns the template followed by one div per employee on sFloorID. NoCache is appended to
    ''' photo URLs, and iFloorScale scales only the top and left positions.
    ''' </summary>
    Public Function GetPanels_Employee(sProjectName As String, sRootPath As String, cn As Object, sFloorID As String, iFloorScale As Double, NoCache As String) As String
        Dim cm
        Dim rs
        Dim sb As StringBuilder
        sb = New StringBuilder()
        Dim sSQL As String
        Dim sClass As String = ""
        Dim sPicStyle As String = ""
        Dim sID As String
        Dim sDeskInfo As String
        Dim sPanelFields As ArrayList
        Dim sValueFields As ArrayList
        Dim sFieldClasses As ArrayList
        Dim sShowLabels As ArrayList
        Dim bStack As Boolean = False
        Dim sStyle As String = ""
        Dim sPanelClassFields As ArrayList
        Dim sPanelIDs As List(Of String)
        Dim sPanelClasses As List(Of String)
        Dim sPhotoSrc As String = ""
        Dim bHasPicture As Boolean

        sPanelFields = New ArrayList
        sValueFields = New ArrayList
        sFieldClasses = New ArrayList
        sShowLabels = New ArrayList

        Dim sSRList As New List(Of String)

        ' The later loops index sPanelFields, sValueFields, sFieldClasses and sShowLabels with the
        ' same i, so these lists must stay aligned by position.
        _Asset.GetPanelThemeFields("", "employee", sRootPath, sProjectName, sPanelFields, sValueFields, sFieldClasses, cn, Me.Page, sShowLabels, bStack)

        If sPanelFields.IndexOf("picture") > -1 Then
            bHasPicture = True
        End If

        sb.Append(_Asset.GetPanelTemplate("employeepanel", sPanelFields, cn, "desk.svg", sShowLabels, bStack))

        sPanelClassFields = _Asset.GetPanelClassFields("employee", cn)

        sPanelIDs = New List(Of String)
        sPanelClasses = New List(Of String)
        ' sPanelIDs and sPanelClasses are read as parallel lists. An employee whose id is not in
        ' sPanelIDs is rendered hidden (display:none) rather than left out.
        GetPanel_IDList(sProjectName, cn, sFloorID, sPanelIDs, sPanelClasses, "employee")

        ' sSRList can hold the same record id more than once. The number of repeats becomes the
        ' panel's req count.
        GetRequestRecIDs(cn, sSRList)

        ' The desk join is only needed when the theme shows deskname. Both queries filter on the
        ' same @floorid parameter.
        If sPanelFields.IndexOf("deskname") > -1 Then
            sSQL = "SELECT _Desks.deskname, _Employees.* FROM _Employees LEFT OUTER JOIN _Desks ON _Employees.Desk_id = _Desks.desk_id WHERE _Employees.Floor_Id = @floorid"
        Else
            sSQL = "Select * from [_employees] where [floor_id] = @floorid"
        End If

        cm = cn.CreateCommand
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@floorid", sFloorID)

        rs = cm.ExecuteReader

        Dim i As Integer
        Do While rs.Read

            ' sValueFields and sFieldClasses are overwritten on every row. "picture" is skipped
            ' because it is rendered as an img, not read as a column.
            For i = 0 To sPanelFields.Count - 1
                If LCase(sPanelFields(i)) <> "picture" Then
                    sValueFields(i) = DecodeStoredPanelValue("" & rs.Item(sPanelFields(i)))
                    sFieldClasses(i) = "canedit"
                    ' desk_id and deskname lose the "canedit" class, so they are the only shown
                    ' fields marked as not editable.
                    If LCase(sPanelFields(i)) = "desk_id" Then
                        sFieldClasses(i) = ""
                    End If
                    If LCase(sPanelFields(i)) = "deskname" Then
                        sFieldClasses(i) = ""
                    End If
                End If
            Next

            sID = rs.Item("id")

            sDeskInfo = ""
            If "" & rs.Item("desk_id") <> "" Then
                sDeskInfo = "deskid=" & Chr(34) & HtmlAttributeEncode("" & rs.Item("desk_id")) & Chr(34)
            End If

            Dim iFound As Integer
            Dim bFoundClass As Boolean
            Dim sFoundClass As String

            ' Example: with sPanelIDs {"5","9"} and sPanelClasses {"a","b"}, sID "9" gives iFound
            ' 1, so the panel is visible and takes class "b".
            iFound = sPanelIDs.IndexOf(sID)
            If iFound = -1 Then
                bFoundClass = False
                sFoundClass = ""
            Else
                bFoundClass = True
                sFoundClass = sPanelClasses(iFound)
            End If

            GetPanelStyles("employeepanel", sPanelClassFields, sClass, sStyle, rs, bFoundClass, sID, sFoundClass, iFloorScale, bHasPicture)

            Dim sPic As String
            sPhotoSrc = ""
            If bHasPicture Then
                ' The photo is expected at images\<id>.jpg under the project folder. The src
                ' attribute is only set when that file exists, so missing photos produce no img
                ' tag.
                sPic = "" & rs.item("id") & ".jpg"
                If File.Exists(sRootPath & sProjectName & "\images\" & sPic) Then
                    sPhotoSrc = "src=" & Chr(34) & "images/" & sPic & NoCache & Chr(34)
                End If
            End If

            ' matching service requests
            Dim iServiceRequestCount As Integer = sSRList.Where(Function(x) x = sID).Count

            ' Each div carries the record id, an optional req count, position style, classes,
            ' optional click URL, desk id and presence as attributes.
            sb.Append("<div")
            sb.Append(" id =" & Chr(34) & HtmlAttributeEncode(sID) & Chr(34))
            ' The req attribute appears only when there is at least one request and the session
            ' permissions allow managing service requests.
            If iServiceRequestCount > 0 And Session(sProjectName & "_Permissions").Manage_Service_Requests = True Then
                sb.Append(" req='" & iServiceRequestCount & "'")
            End If
            sb.Append(" style =" & Chr(34) & sStyle & Chr(34))
            sb.Append(" class=" & Chr(34) & HtmlAttributeEncode(sClass) & Chr(34))
            If "" & rs.Item("CustomClickURL") <> "" Then
                sb.Append(" customclickurl=" & Chr(34) & HtmlAttributeEncode("" & rs.Item("CustomClickURL")) & Chr(34))
            End If
            sb.Append(" " & sDeskInfo)
            ' data-presence is written only when the project setting teamspresence is "true" and
            ' the row's sys_presence is non-empty.
            If LCase("" & Session(sProjectName & "_Settings").teamspresence) = "true" Then
                Dim myPresence As String = "" & rs("sys_presence")
                If myPresence <> "" Then
                    sb.Append(" data-presence=" & Chr(34) & HtmlAttributeEncode(myPresence) & Chr(34))
                End If
            End If
            sb.Append(">")

            If bHasPicture And sPhotoSrc <> "" Then
                sb.Append("<img " & sPhotoSrc & " " & sPicStyle & " />")
            End If
            For i = 0 To sPanelFields.Count - 1
                If LCase(sPanelFields(i)) <> "picture" Then
                    Dim sLabel As String = ""
                    ' The bounds check lets sShowLabels be shorter than sPanelFields; fields
                    ' beyond it get no label.
                    If i < sShowLabels.Count AndAlso sShowLabels(i) Then
                        sLabel = "<span class=""ThemeFieldLabel"">" & HtmlEncode(sPanelFields(i)) & ":</span> "
                    End If

                    ' Values were decoded by DecodeStoredPanelValue before this step, so
                    ' HtmlEncode here encodes them exactly once.
                    sb.Append("<span f='" & HtmlAttributeEncode(sPanelFields(i)) & "' class='" & HtmlAttributeEncode(sFieldClasses(i)) & "'>" & sLabel & HtmlEncode(sValueFields(i)) & "</span>")
                    ' When the theme's stack flag is set, fields go one per line; otherwise they run
                    ' inline, space-separated.
                    If bStack Then
                        sb.Append("<br>")
                    Else
                        sb.Append(" ")
                    End If
                End If
            Next i
            sb.Append("</div>")
        Loop

        rs.Close()
        cm.Dispose()

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Text without "&amp;" is returned unchanged. Otherwise entities are decoded and non-breaking
    ''' spaces become plain spaces. Example: "A&amp;amp;B&amp;nbsp;C" becomes "A&amp;B C".
    ''' </summary>
    Public Function DecodeStoredPanelValue(s As String) As String
        ' decode panel values
        If s.IndexOf(Chr(38)) < 0 Then
            Return s
        Else
            Return HtmlAgilityPack.HtmlEntity.DeEntitize(s).Replace(Chr(160), " ")
        End If
    End Function

    ''' <summary>
    ''' Writes its results through the ByRef parameters sPanelClasses and sStyle. MyReader must
    ''' expose top, left, width, height, PicAlign and every column named in sPanelClassFields.
    ''' </summary>
    Public Sub GetPanelStyles(ByVal sPanelType As String, ByVal sPanelClassFields As ArrayList, ByRef sPanelClasses As String, ByRef sStyle As String, ByVal MyReader As Object, bPanelVisible As Boolean, sRecID As String, sLayerClass As String, iFloorScale As Double, bShowPic As Boolean)

        Dim i As Integer

        sPanelClasses = "pnl "

        ' Any panel type other than asset, desk or booking falls through to "employeepanel".
        If sPanelType = "assetpanel" Then
            sPanelClasses = sPanelClasses & "assetpanel"
        Else
            If sPanelType = "deskpanel" Then
                sPanelClasses = sPanelClasses & "deskpanel"
            Else
                If sPanelType = "bookingpanel" Then
                    sPanelClasses = sPanelClasses & "bookingpanel"
                Else
                    sPanelClasses = sPanelClasses & "employeepanel"
                End If
            End If
        End If

        ' project specific styles
        For i = 0 To sPanelClassFields.Count - 1
            ' Each non-empty class column adds a lower-case class built from name and value, with
            ' spaces turned into underscores. Example: column "Dept Code" with value "Sales Team"
            ' adds " dept_code_sales_team".
            If "" & MyReader(sPanelClassFields(i)) <> "" Then
                sPanelClasses = sPanelClasses & LCase(" " & Replace(sPanelClassFields(i), " ", "_") & "_" & Replace(MyReader(sPanelClassFields(i)), " ", "_"))
            End If
        Next i

        ' The scaled product is stored as a String in the current culture. Example: top 25 with
        ' scale 0.5 gives "12.5", or "12,5" under a comma culture, which the replacement below
        ' turns back into "12.5" so CSS can read it.
        Dim iTop, iLeft As String
        iTop = 0
        iLeft = 0

        If IsNumeric(MyReader("top")) Then
            iTop = MyReader("top") * iFloorScale
        End If
        If IsNumeric(MyReader("left")) Then
            iLeft = MyReader("left") * iFloorScale
        End If

        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then
            iTop = iTop.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
            iLeft = iLeft.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ".")
        End If

        sStyle = ""
        sStyle = sStyle & "top:" & iTop & "px;"
        sStyle = sStyle & "left:" & iLeft & "px;"
        ' Width and height are only written when greater than zero, and unlike top and left they
        ' are not multiplied by iFloorScale.
        If IsNumeric(MyReader("width")) Then
            If CInt(MyReader("width")) > 0 Then
                sStyle = sStyle & "width:" & MyReader("width") & "px;"
            End If
        End If
        If IsNumeric(MyReader("height")) Then
            If CInt(MyReader("height")) > 0 Then
                sStyle = sStyle & "height:" & MyReader("height") & "px;"
            End If
        End If

        ' Hidden panels get display:none and do not receive the layer class. Visible panels append
        ' sLayerClass instead.
        If bPanelVisible = False Then
            sStyle = sStyle & "display:none;"
        Else
            sPanelClasses = sPanelClasses & " " & sLayerClass & " "
        End If

        If bShowPic Then
            Dim sPicAlign As String
            sPicAlign = LCase("" & MyReader("PicAlign"))
            ' Any PicAlign other than top, right or bottom, including empty, results in
            ' "Alignleft".
            If sPicAlign = "top" Or sPicAlign = "right" Or sPicAlign = "bottom" Then
                sPanelClasses = sPanelClasses & " Align" & sPicAlign
            Else
                sPanelClasses = sPanelClasses & " Alignleft"
            End If

        End If

    End Sub

#End Region


End Class
