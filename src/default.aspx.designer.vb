Option Strict On
Option Explicit On


Partial Public Class _default

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''litCSRFToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litCSRFToken As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litAppIncludes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAppIncludes As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''tdsidebar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdsidebar As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''divManageProjectsHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divManageProjectsHeading As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanManageProjectsLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanManageProjectsLabel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanProductVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanProductVersion As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProductEdition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProductEdition As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanErrorMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanErrorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divMainWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divMainWindow As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectList_Container control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectList_Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divSigninProfile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSigninProfile As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectsButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectsButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divProjectList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjectList As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkPasswordProtect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkPasswordProtect As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkRemovePassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkRemovePassword As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkGenerateBackupCodes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkGenerateBackupCodes As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkConfigureSSO control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkConfigureSSO As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkManageLogout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkManageLogout As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''divHostedButtons control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divHostedButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkshowactive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkshowactive As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkshowtrials control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkshowtrials As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkshowexpired control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkshowexpired As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkshowsizes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkshowsizes As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''spanScripts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanScripts As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
