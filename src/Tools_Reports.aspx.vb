Option Strict On
Imports System.IO
Imports System.Data.SqlClient
Public Class Tools_Reports
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sAction As String, sRootPath As String, sProjectName As String, sReportsRootPath As String, sReportName As String, sFileType As String, sFullName As String, sHTML As String
        Dim sDirectoryName As String = ""
        Dim sOldDirectory As String = ""
        sRootPath = _Misc.GetRoot_FromEngine(Request)
        sProjectName = Request.Form("projectname")
        Dim iIndent As Integer
        ' Lists every .aspx and .rpt file under "_engine\<action> reports\", for example "user
        ' reports". Each folder gets a category heading, and each file gets a clickable link.
        If _Misc.SessionOK(sRootPath, sProjectName, Page) = True Then
            sAction = Request.Form("action") & " reports"
            sReportsRootPath = sRootPath & "_engine\" & sAction & "\"
            sFileType = "*.*"
            Dim sEngineRootPath As String = Path.GetFullPath(sRootPath & "_engine\")
            Dim dir As New DirectoryInfo(sReportsRootPath)
            Dim ReportFiles As FileInfo() = New FileInfo() {}
            ' Files are read only when the resolved reports folder lies inside the _engine folder.
            ' Any other posted action gives an empty list.
            If dir.FullName.StartsWith(sEngineRootPath, StringComparison.OrdinalIgnoreCase) Then
                ReportFiles = dir.GetFiles(sFileType, SearchOption.AllDirectories)
            End If
            For Each Filer As System.IO.FileInfo In ReportFiles
                ' The extension match is case-sensitive, so ".ASPX" is skipped.
                If Filer.Extension = ".aspx" Or Filer.Extension = ".rpt" Then
                    sReportName = Filer.Name.Substring(0, Filer.Name.LastIndexOf("."))
                    sDirectoryName = Filer.Directory.FullName.Replace("/", "\").Substring(Filer.Directory.FullName.Replace("/", "\").IndexOf("_engine\" & sAction) + Len(sAction) + 8)
                    If Left(sDirectoryName, 1) = "\" Then sDirectoryName = Right(sDirectoryName, Len(sDirectoryName) - 1)
                    ' Files directly in the root give "", which equals the starting value, so they
                    ' get no heading and an indent of 0.
                    If sDirectoryName <> sOldDirectory Then
                        sOldDirectory = sDirectoryName
                        ' The indent counts the separators: "Finance\Q1" gives 1, or 15px.
                        iIndent = sOldDirectory.Split("\"c).Length - 1
                        sHTML &= "<div class=""SystemReportCategory"" style='padding-left:" & 15 * iIndent & "px;'>" & Filer.Directory.Name & "</div>"
                    End If

                    ' For example, "user reports\Finance\Sales.aspx" becomes "user
                    ' reports~Finance~Sales.aspx" inside the sethash argument.
                    sFullName = Filer.FullName.Replace("/", "\").Substring(Filer.FullName.Replace("/", "\").IndexOf("_engine\") + 8)
                    sFullName = sFullName.Replace("\", "~")
                    sHTML &= "<div class=""SystemReportLink"" style='padding-left:" & 15 * iIndent & "px;' onclick=""sethash('report_" & sFullName & "')"">" & sReportName & "</div>"
                End If
            Next

            ' Only the "user" action is titled "Reports". Any other action is shown as "Admin
            ' Reports".
            If LCase(sAction) = "user reports" Then
                ReportsHeading.InnerHtml = "Reports"
            Else
                ReportsHeading.InnerHtml = "Admin Reports"
            End If
            divSystemReportList.InnerHtml = sHTML

        End If
    End Sub
End Class
