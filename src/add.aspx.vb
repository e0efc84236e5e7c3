' When the page loads with a valid session for the posted project, it opens that project's
' database, fills one list with its table names and another with its floors, then closes the
' connection. Both fill methods read from the one connection passed in, so they must run after it
' is opened and before it is closed.
Imports System.Web.UI.WebControls

Public Class Add
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)
        Dim sProjectName As String = Request.Form("projectname")
        Dim cn As Object
        ' Nothing is opened or filled when the session check fails.
        If (_Misc.SessionOK(sRoot, sProjectName, Me.Page)) Then
            _Misc.opendb(cn, sRoot, sProjectName)
            Me.PopulateReportTablesList(sProjectName, cn)
            Me.PopulateBranchFloorList(sProjectName, cn)
            cn.Close()
        End If
    End Sub
    Sub PopulateReportTablesList(sProjectName As String, cn As Object)
        Dim sSQL As String
        ' SQLite has no INFORMATION_SCHEMA, so its table names come from sqlite_master, aliased to
        ' TABLE_NAME so the loop reads the same column for either engine.
        If TypeOf cn Is Data.SQLite.SQLiteConnection Then
            sSQL = "SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table' ORDER BY name"
        Else
            sSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"
        End If
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = sSQL
        Dim dr As Object = cmd.ExecuteReader

        While dr.Read
            Dim cur_table_name As String = dr.Item("TABLE_NAME")
            lstAddReportTableList.Items.Add(cur_table_name)
        End While
    End Sub
    Sub PopulateBranchFloorList(sProjectName As String, cn As Object)
        Dim sSQL As String = "Select * from [_floors]"
        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = sSQL
        Dim dr As Object = cmd.ExecuteReader

        While dr.Read
            ' Concatenating with "" turns a DBNull column value into an empty string.
            Dim cur_floor_id As String = "" & dr.Item("floor_id")
            Dim cur_floor_name As String = "" & dr.Item("floorname")
            ' A name like Hall "B" becomes Hall &quot;B&quot;.
            cur_floor_name = cur_floor_name.Replace("""", "&quot;")
            ' The list shows the floor name and keeps floor_id as the item's value.
            Dim li As ListItem = New ListItem(cur_floor_name, cur_floor_id)
            lstBranchFloor.Items.Add(li)
        End While
    End Sub

End Class
