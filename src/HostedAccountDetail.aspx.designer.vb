Option Strict On
Option Explicit On


Partial Public Class HostedAccountDetail1

    '''<summary>
    '''HostedAccountDetail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HostedAccountDetail As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtHostedAccountName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedAccountName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtHostedPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedPassword As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtHostedFullName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedFullName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtHostedCompany control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedCompany As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divHostedProfileAdminFields control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divHostedProfileAdminFields As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtHostedPayment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedPayment As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtHostedPaypalCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedPaypalCode As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtHostedTrialStart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHostedTrialStart As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''lstHostedEdition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstHostedEdition As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''divHostedAccountStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divHostedAccountStatus As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDeleteHostedAccountLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDeleteHostedAccountLink As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
