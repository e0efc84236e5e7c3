Partial Public Class Tools_SecurityGroupDetail

    '''<summary>
    '''btnSecGroupSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSecGroupSave As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''spanSecurityGroupHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanSecurityGroupHeading As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtSecurityGroupid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSecurityGroupid As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtSecurityGroupName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSecurityGroupName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divAdminGroupNote control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divAdminGroupNote As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divPermissionsList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divPermissionsList As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divBookingRules control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divBookingRules As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtBookingMaxAdvanceDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBookingMaxAdvanceDays As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtBookingMaxActive control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBookingMaxActive As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divSyncProtection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSyncProtection As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkProtectFromSync control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkProtectFromSync As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''lblHidePagesHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHidePagesHeading As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''contentsJSON control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents contentsJSON As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDeleteSecurityGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDeleteSecurityGroup As Global.System.Web.UI.HtmlControls.HtmlButton
End Class
