<%@ Page AutoEventWireup="false" Inherits="ObbeLia.HostedAccountDetail1" %>
<div id="HostedAccountDetail" runat="server" class="HostedAccountDetail">
    <label for="txtHostedAccountName">Account name (email)</label>
    <input type="text" id="txtHostedAccountName" runat="server" class="form-control" />
    <label for="txtHostedPassword">Password</label>
    <input type="text" id="txtHostedPassword" runat="server" class="form-control" autocomplete="new-password" />
    <label for="txtHostedFullName">Full name</label>
    <input type="text" id="txtHostedFullName" runat="server" class="form-control" />
    <label for="txtHostedCompany">Company</label>
    <input type="text" id="txtHostedCompany" runat="server" class="form-control" />
    <div id="divHostedProfileAdminFields" runat="server" class="HostedProfileAdminFields">
        <label for="txtHostedPayment">Payment</label>
        <input type="text" id="txtHostedPayment" runat="server" class="form-control" />
        <label for="txtHostedPaypalCode">PayPal code</label>
        <input type="text" id="txtHostedPaypalCode" runat="server" class="form-control" />
        <label for="txtHostedTrialStart">Trial start</label>
        <input type="text" id="txtHostedTrialStart" runat="server" class="form-control" />
        <label for="lstHostedEdition">Edition</label>
        <select id="lstHostedEdition" runat="server" class="form-control">
            <option>Standard Edition</option>
            <option>Professional Edition</option>
            <option>Enterprise Edition</option>
        </select>
    </div>
    <div class="HostedAccountStatus">Status:</div>
    <div id="divHostedAccountStatus" runat="server"></div>
    <button type="button" class="btn btn-primary" onclick="SaveHostedAccountDetails()">Save</button>
    <div id="divDeleteHostedAccountLink" runat="server" class="DeleteHostedAccountLink"><a href="#" onclick="DeleteHostedAccount();return false;">Delete this account</a></div>
</div>
