Option Strict On
Option Explicit On


Partial Public Class Tools

    '''<summary>
    '''EditMenuButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditMenuButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divContentsButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divContentsButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnEditContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEditContents As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''menutree control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents menutree As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''contentsJSON control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents contentsJSON As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
