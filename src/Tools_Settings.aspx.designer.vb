Option Strict On
Option Explicit On


Partial Public Class Tools_Settings

    '''<summary>
    '''txtSettings_CustomHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_CustomHeader As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtSettings_BrowserTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_BrowserTitle As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtSettings_MapKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_MapKey As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtSettings_MaxSearchRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_MaxSearchRows As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divTimezoneSelect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divTimezoneSelect As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDateFormatSelect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDateFormatSelect As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divBookingRetention control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divBookingRetention As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDeskIconPicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDeskIconPicker As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divSettings_APIKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSettings_APIKey As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnSettings_CreateAPIKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSettings_CreateAPIKey As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''imgSettings_DeleteApiKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSettings_DeleteApiKey As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''btnSettings_Theme control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSettings_Theme As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''divThemeMenuItems control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divThemeMenuItems As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDatabaseType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDatabaseType As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnConvertToSQL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnConvertToSQL As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''diviCalList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents diviCalList As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkSettings_ShowSideMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_ShowSideMenu As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_Restricted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_Restricted As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_AllowFieldHTML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_AllowFieldHTML As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_AutoRefresh control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_AutoRefresh As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_RestrictBookings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_RestrictBookings As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''divSSOSection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSSOSection As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtSettings_AzureClientID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_AzureClientID As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtSettings_AzureTenant control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_AzureTenant As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''selSettings_AzureCloud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents selSettings_AzureCloud As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''txtSettings_AzureClientSecret control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_AzureClientSecret As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''chkSettings_SSOEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_SSOEnabled As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_SSOFallback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_SSOFallback As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_SSOAutoProvision control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_SSOAutoProvision As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''txtSettings_SSOEmailField control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSettings_SSOEmailField As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''chkSettings_TeamsPresence control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_TeamsPresence As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''chkSettings_TeamApprovals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSettings_TeamApprovals As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''divEmailSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divEmailSettings As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
