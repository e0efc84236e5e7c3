Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression


Partial Class Dialog_ProjectMenu
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the project context menu dialog for the project named in the posted parm1 field. It
    ''' sets the name fields and shows either the lock or the unlock option, depending on a lock
    ''' marker file. It builds the hosted account dropdown only when a hosted marker file exists,
    ''' and it blocks copying under the Standard edition once two projects are counted. Paths are
    ''' built by plain concatenation, so the root from _Misc.GetRoot_FromEngine must end with a
    ''' backslash.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProject As String = ""

        sProject = Request.Form("parm1")
        ' With no project named, the response is sent blank and ended, so none of the controls
        ' below are set.
        If sProject = "" Then
            Response.Clear()
            Response.Write("")
            Response.End()
            Exit Sub
        End If

        Dim sRoot As String = _Misc.GetRoot_FromEngine(Request)

        MenuProjectName.InnerText = sProject
        txtProjectMenuName.Value = sProject

        ' Exactly one of the two options stays visible: a locked project hides the lock entry and
        ' keeps unlock, and an unlocked project does the reverse.
        If File.Exists(sRoot & sProject & "\data\locked.txt") = True Then
            divProjectMenuLock.Visible = False
        Else
            divProjectMenuUnLock.Visible = False
        End If

        If File.Exists(sRoot & "_engine\hosted.txt") = True Then
            GetProjectAccountList(sRoot, sProject)
        End If


        ' The edition check ignores case. At two or more counted projects, clicking the copy item
        ' only shows an alert.
        If UCase(Session("appedition")) = "STANDARD EDITION" And GetProjectCount(sRoot) >= 2 Then
            divProjectMenuCopy.Attributes("onclick") = "alert('Project limit reached. The Standard edition allows 2 projects to be added.')"
        End If


    End Sub

    Public Sub GetProjectAccountList(ByVal sRootPath As String, ByVal sProjectName As String)
        Dim sSQL As String
        Dim MyAppDb As SQLite.SQLiteConnection
        Dim myAppCommand, objReader As Object

        Dim sProjectAccountID As String = ""
        Dim resultsText As String = ""

        ' The stored account ID is compared as text with each row's id to decide which option is
        ' selected.
        sProjectAccountID = _Hosted.GetProjectAccountID(sRootPath, sProjectName)

        resultsText &= "<br/><label for=""lstProjectHostedAccount"">Hosted Account:</label>"

        resultsText &= "<select class=""form-control"" id=""lstProjectHostedAccount"">"
        ' The leading blank option, with value -1, stands for no account.
        resultsText += "<option value=""-1""></option>"

        MyAppDb = _Misc.OpenAppDb(sRootPath)

        sSQL = "Select * from [_Accounts]"

        myAppCommand = MyAppDb.CreateCommand()
        myAppCommand.CommandText = sSQL

        objReader = myAppCommand.ExecuteReader

        Do While objReader.Read
            If sProjectAccountID = ("" & objReader.Item("id")) Then
                resultsText &= "<option selected value=""" & System.Web.HttpUtility.HtmlEncode("" & objReader.Item("id")) & """>" & System.Web.HttpUtility.HtmlEncode("" & objReader.Item("accountname")) & "</option>"
            Else
                resultsText &= "<option value=""" & System.Web.HttpUtility.HtmlEncode("" & objReader.Item("id")) & """>" & System.Web.HttpUtility.HtmlEncode("" & objReader.Item("accountname")) & "</option>"
            End If
        Loop

        ' The reader and the command are released before the connection is closed.
        objReader.Close()
        myAppCommand.Dispose()

        MyAppDb.Close()

        resultsText &= "</select><br/>"


        spanProjectHostedAccount.InnerHtml = resultsText

    End Sub


    Public Function GetProjectCount(ByVal sRootPath As String) As Integer
        Dim retval As Integer = 0

        Dim sCheckPath As String
        Dim di As New IO.DirectoryInfo(sRootPath)
        Dim aryDirectories() As IO.DirectoryInfo = di.GetDirectories()

        For Each dirFolder As IO.DirectoryInfo In aryDirectories
            sCheckPath = dirFolder.Name
            ' Left with 9 characters compares the whole prefix. Names shorter than 9 characters
            ' can't match, so they go on to the file check.
            If UCase(Left(sCheckPath, 9)) <> "TEMPLATE_" Then
                ' A folder counts if either database file exists. For example, folders Alpha
                ' (data\project.db), Template_Base (data\project.db) and Notes (no data folder)
                ' give a count of 1.
                If IO.File.Exists(sRootPath & sCheckPath & "\data\project.sdf") = True Or IO.File.Exists(sRootPath & sCheckPath & "\data\project.db") = True Then
                    retval += 1
                End If
            End If

        Next

        Return retval

    End Function


End Class
