Imports System.Data.SQLite
Imports System.Web.HttpContext

Partial Public Class Tools
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim db As Object
        Dim sRoot As String
        Dim jsonContents As String = ""
        Dim jsonContents2 As String = ""
        Dim sProjectName As String
        Dim isEditMode As Boolean

        sProjectName = Request.Form("projectname")
        sRoot = GetRoot_FromEngine(Request)
        isEditMode = CBool(Request.Form("isEditMode"))

        ' The page is built only for a valid session; otherwise the controls are left unfilled.
        If SessionOK(sRoot, sProjectName, Me.Page) = True Then
            ' Without Edit_Side_Menu, both button sets are removed, the tree is padded to make up
            ' for them, and edit mode is forced off whatever was posted.
            If Session(sProjectName & "_Permissions").Edit_Side_Menu = False Then
                'User cannot modify tree, so hide buttons
                Me.Page.Controls.Remove(EditMenuButtons)
                Me.Page.Controls.Remove(btnEditContents)
                menutree.Style("padding-top") = "25px"
                isEditMode = False
            Else
                'User can modify. 
                If isEditMode Then
                    'Hide 'Edit Contents' button
                    Me.Page.Controls.Remove(btnEditContents)
                Else
                    'Hide 'Save/Cancel' buttons
                    Me.Page.Controls.Remove(EditMenuButtons)
                End If
            End If

            ' The database is opened only after the permission checks and stays open until the
            ' JSON is fully built.
            Call opendb(db, sRoot, sProjectName)

            jsonContents = "<script>"
            jsonContents = jsonContents & "var Contents_SOURCE = "
            jsonContents2 = _Contents.GetContentsJSON(db)
            ' The attribute pass takes the base contents JSON as input, so it has to run after
            ' GetContentsJSON.
            jsonContents2 = _Contents.GetContentsJSON_AddAttributes(jsonContents2, db)

            ' Hidden items are filtered out only when the user both lacks Edit_Side_Menu and is
            ' not named "admin"; LCase makes the name check case-insensitive.
            If Session(sProjectName & "_Permissions").Edit_Side_Menu = False And LCase(Session(sProjectName & "_username")) <> "admin" Then
                'Without control of contents, remove hidden groups the user's security group may not see.
                jsonContents2 = _Contents.GetContentsJSON_NoHidden(jsonContents2, Page.Session(sProjectName & "_securitygroupid"), db)
            End If

            ' The result is a script block such as <script>var Contents_SOURCE = [...];</script>,
            ' which defines the tree data as a page variable.
            jsonContents = jsonContents & jsonContents2
            jsonContents = jsonContents & ";"
            jsonContents = jsonContents & "</script>"
            Me.contentsJSON.InnerHtml = jsonContents

            db.Close()

        End If
    End Sub


End Class
