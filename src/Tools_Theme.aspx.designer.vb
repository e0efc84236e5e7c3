Option Strict On
Option Explicit On


Partial Public Class Tools_Theme

    '''<summary>
    '''imgDeleteTheme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgDeleteTheme As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtThemeName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtThemeName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divThemeFields_employeepanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divThemeFields_employeepanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divThemeFields_assetpanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divThemeFields_assetpanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divThemeFields_deskpanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divThemeFields_deskpanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtThemeCSS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtThemeCSS As Global.System.Web.UI.HtmlControls.HtmlTextArea
End Class
