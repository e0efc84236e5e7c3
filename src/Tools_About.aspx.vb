Imports System.Diagnostics
Partial Public Class Tools_About
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        GetRoot_FromEngine(Request)

        ' Details are filled in only when the session is valid for the posted project.
        If SessionOK(GetRoot_FromEngine(Request), Request.Form("projectname"), Me.Page) = True Then
            Me.spanAbout_AppName.InnerHtml = Application("AppName")
            Me.spanAbout_Edition.InnerHtml = Session("appedition")
            ' The version comes from the ProductVersion of the running assembly's file.
            Me.spanAbout_Version.InnerHtml = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion
            ' UCase makes the key check case-insensitive; an evaluation key replaces the edition
            ' text set above with the same edition plus " (Evaluation)".
            If UCase(Application("key")) = "EVAL" Then
                Me.spanAbout_Edition.InnerHtml = Session("appedition") & " (Evaluation)"
            End If
        End If
    End Sub

End Class
