Partial Public Class Tools_SQLServerSettings

    '''<summary>
    '''txtSQLServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSQLServer As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''sqlservers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sqlservers As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkWindowsAuthentication control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkWindowsAuthentication As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''divSQLCredentials control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSQLCredentials As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtSQLUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSQLUsername As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtSQLPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSQLPassword As Global.System.Web.UI.HtmlControls.HtmlInputPassword

    '''<summary>
    '''btnSaveSQLServerSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSaveSQLServerSettings As Global.System.Web.UI.HtmlControls.HtmlButton
End Class
