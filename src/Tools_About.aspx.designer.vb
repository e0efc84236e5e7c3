Option Strict On
Option Explicit On


Partial Public Class Tools_About

    '''<summary>
    '''spanAbout_AppName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAbout_AppName As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanAbout_Version control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAbout_Version As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanAbout_Edition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAbout_Edition As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanAbout_Company control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAbout_Company As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtAbout_ActivationKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAbout_ActivationKey As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''btnActivate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnActivate As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''spanMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divObbeLiaAbout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divObbeLiaAbout As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
