<%@ Page AutoEventWireup="false" EnableViewState="false" Inherits="ObbeLia._default" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title>Obbelia - Manage Projects</title>
    <asp:Literal ID="litCSRFToken" runat="server" />
    <asp:Literal ID="litAppIncludes" runat="server" />
</head>
<body class="ManageProjects">
    <form id="form1" runat="server">
        <table class="ManageProjectsLayout" cellspacing="0" cellpadding="0" width="100%">
            <tr>
                <td id="tdsidebar" runat="server" class="ManageProjectsSidebar" valign="top">
                    <div id="divManageProjectsHeading" runat="server" class="ManageProjectsHeading">
                        <span id="spanManageProjectsLabel" runat="server">Obbelia</span>
                        <span class="ManageProjectsVersion">v<span id="spanProductVersion" runat="server"></span></span>
                    </div>
                    <div id="divProductEdition" runat="server" class="ProductEdition"></div>
                    <div class="ManageProjectsLinks">
                        <a id="lnkPasswordProtect" runat="server" href="#" onclick="ShowAssignManagePassword();return false;">Password protect</a>
                        <a id="lnkRemovePassword" runat="server" href="#" onclick="RemoveManagePassword();return false;">Remove password</a>
                        <a id="lnkGenerateBackupCodes" runat="server" href="#" onclick="GenerateManageBackupCodes();return false;">Backup codes</a>
                        <a id="lnkConfigureSSO" runat="server" href="#" onclick="ShowManageSSOSettings();return false;">Single sign-on</a>
                        <a id="lnkManageLogout" runat="server" href="#" onclick="ManageLogout();return false;">Log out</a>
                    </div>
                </td>
                <td valign="top">
                    <span id="spanErrorMsg" runat="server"></span>
                    <div id="divMainWindow" runat="server" class="ManageProjectsMain">
                        <div id="divSigninProfile" runat="server" class="SigninProfile"></div>
                        <div id="divProjectList_Container" runat="server" class="ProjectListContainer">
                            <div id="divProjectsButtons" runat="server" class="ProjectsButtons">
                                <a class="btn btn-primary" href="#" onclick="ShowAddProject();return false;">Add Project</a>
                                <a class="btn btn-default" href="#" onclick="ShowUploadProject();return false;">Upload Project</a>
                            </div>
                            <div id="divHostedButtons" runat="server" class="HostedButtons">
                                <label><input type="checkbox" id="chkshowactive" runat="server" onclick="ApplyHostedFilters()" /> Active</label>
                                <label><input type="checkbox" id="chkshowtrials" runat="server" onclick="ApplyHostedFilters()" /> Trials</label>
                                <label><input type="checkbox" id="chkshowexpired" runat="server" onclick="ApplyHostedFilters()" /> Expired</label>
                                <label><input type="checkbox" id="chkshowsizes" runat="server" onclick="ApplyHostedFilters()" /> Sizes</label>
                                <a class="btn btn-default" href="#" onclick="ShowHostedAccounts();return false;">Accounts</a>
                            </div>
                            <div id="divProjectList" runat="server" class="ProjectList"></div>
                        </div>
                    </div>
                </td>
            </tr>
        </table>
    </form>
    <span id="spanScripts" runat="server"></span>
</body>
</html>
