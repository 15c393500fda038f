<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.LicenseActivation.ViewLicx" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<div class="licenseActivation">
    <p class="licxHelp"><%= GetControlHelp() %></p>
    <div id="dorvatorLicenseList" runat="server">
        <dnn:DorvatorGrid ID="dgLicense" runat="server" CssClass="dnnGrid">
            <MasterTableView DataKeyNames="LicenseID">
                <Columns>
                    <telerik:GridBoundColumn DataField="HostName" HeaderText="Server" />
                    <telerik:GridBoundColumn DataField="Environment" HeaderText="Type" />
                    <telerik:GridBoundColumn DataField="Email" HeaderText="Account" />
                    <telerik:GridBoundColumn DataField="Invoice" HeaderText="Invoice" />
                    <telerik:GridTemplateColumn HeaderText="Status">
                        <ItemTemplate><%# GetLicenseStatus((DotNetNuke.Professional.LicenseActivation.Licensing.License)Container.DataItem) %></ItemTemplate>
                    </telerik:GridTemplateColumn>
                    <telerik:GridTemplateColumn HeaderText="Actions">
                        <ItemTemplate>
                            <asp:Button ID="cmdRenew" runat="server" CommandName="Renew" Text="Renew" CausesValidation="false"
                                Visible='<%# EnableRenew(Container.DataItem) %>' />
                            <asp:Button ID="cmdDeactivate" runat="server" CommandName="Deactivate" Text="Deactivate" CausesValidation="false"
                                OnClientClick='<%# DeleteWarning %>' />
                        </ItemTemplate>
                    </telerik:GridTemplateColumn>
                </Columns>
            </MasterTableView>
        </dnn:DorvatorGrid>
        <ul class="dnnActions">
            <li><asp:LinkButton ID="cmdAddLicense" runat="server" CssClass="dorvatorPrimaryAction" Text="Add licence" CausesValidation="false" /></li>
            <li><asp:LinkButton ID="cmdExtendTrial" runat="server" CssClass="dorvatorSecondaryAction" Text="Extend trial" CausesValidation="false" /></li>
            <li><asp:LinkButton ID="cmdActivateTrial" runat="server" CssClass="dorvatorSecondaryAction" Text="Activate trial extension" CausesValidation="false" /></li>
        </ul>
    </div>
    <div id="licxTabs" runat="server" visible="false">
        <div id="onlinetab" runat="server">
            <p><dnn:Label ID="plTrialLicense" runat="server" Text="Trial licence" /> <asp:CheckBox ID="chkTrialLicense" runat="server" AutoPostBack="true" /></p>
            <div id="divAccount" runat="server">
                <p><dnn:Label ID="plAccount" runat="server" Text="Account e-mail" /> <asp:TextBox ID="txtAccount" runat="server" />
                    <asp:RequiredFieldValidator ID="valAccount" runat="server" ControlToValidate="txtAccount" ValidationGroup="Online" Display="Dynamic" CssClass="dnnFormMessage dnnFormError" /></p>
                <p><dnn:Label ID="plInvoice" runat="server" Text="Invoice" /> <asp:TextBox ID="txtInvoice" runat="server" />
                    <asp:RequiredFieldValidator ID="valInvoice" runat="server" ControlToValidate="txtInvoice" ValidationGroup="Online" Display="Dynamic" CssClass="dnnFormMessage dnnFormError" /></p>
            </div>
            <p><dnn:Label ID="plSelectLicenseType" runat="server" Text="Licence type" /> <asp:DropDownList ID="lstLicenseType" runat="server" /></p>
            <p><dnn:Label ID="plMachine" runat="server" Text="Server" /> <asp:DropDownList ID="lstServers" runat="server" />
                <span id="LblSelectedServerAppName" runat="server"></span>
                <asp:DropDownList ID="lstServerAppNames" runat="server" style="display:none" /></p>
            <p><asp:Label ID="lblCheckLicense" runat="server" /></p>
            <ul class="dnnActions">
                <li><asp:LinkButton ID="cmdAutoActivation" runat="server" CssClass="dorvatorPrimaryAction" Text="Activate online" ValidationGroup="Online" /></li>
                <li><asp:LinkButton ID="cmdGenLicenseKey" runat="server" CssClass="dorvatorSecondaryAction" Text="Activate manually" ValidationGroup="Online" /></li>
                <li><asp:LinkButton ID="cmdGoBackOnline" runat="server" CssClass="dorvatorSecondaryAction" Text="Back" CausesValidation="false" /></li>
            </ul>
        </div>
        <div id="manualtab" runat="server">
            <p><dnn:Label ID="plServerId" runat="server" Text="Server id" /> <asp:TextBox ID="txtServerId" runat="server" TextMode="MultiLine" ReadOnly="true" /></p>
            <p><dnn:Label ID="plActivationKey" runat="server" Text="Activation key" /> <asp:TextBox ID="txtActivationKey" runat="server" TextMode="MultiLine" />
                <asp:RequiredFieldValidator ID="valActivationKey" runat="server" ControlToValidate="txtActivationKey" ValidationGroup="Manual" Display="Dynamic" ErrorMessage="Paste the activation key." /></p>
            <ul class="dnnActions">
                <li><asp:LinkButton ID="cmdUpload" runat="server" CssClass="dorvatorPrimaryAction" Text="Activate" ValidationGroup="Manual" /></li>
                <li><asp:LinkButton ID="cmdCancel" runat="server" CssClass="dorvatorSecondaryAction" Text="Cancel" CausesValidation="false" /></li>
            </ul>
        </div>
        <div id="extendtab" runat="server">
            <p><asp:Label ID="lblExtendTrial" runat="server" Text="Ask for a longer trial." /></p>
            <p><dnn:Label ID="plEmail" runat="server" Text="E-mail" /> <asp:TextBox ID="txtEmail" runat="server" />
                <asp:RequiredFieldValidator ID="valEmail" runat="server" ControlToValidate="txtEmail" ValidationGroup="Extend" Display="Dynamic" /></p>
            <p><dnn:Label ID="plCompany" runat="server" Text="Company" /> <asp:TextBox ID="txtCompany" runat="server" /></p>
            <p><dnn:Label ID="plFirstName" runat="server" Text="First name" /> <asp:TextBox ID="txtFirstName" runat="server" />
                <asp:RequiredFieldValidator ID="valFirstname" runat="server" ControlToValidate="txtFirstName" ValidationGroup="Extend" Display="Dynamic" /></p>
            <p><dnn:Label ID="plLastName" runat="server" Text="Last name" /> <asp:TextBox ID="txtLastName" runat="server" />
                <asp:RequiredFieldValidator ID="valLastname" runat="server" ControlToValidate="txtLastName" ValidationGroup="Extend" Display="Dynamic" /></p>
            <ul class="dnnActions">
                <li><asp:LinkButton ID="cmdRequestExtension" runat="server" CssClass="dorvatorPrimaryAction" Text="Send request" ValidationGroup="Extend" /></li>
                <li><asp:LinkButton ID="cmdGoBackExtend" runat="server" CssClass="dorvatorSecondaryAction" Text="Back" CausesValidation="false" /></li>
            </ul>
        </div>
        <div id="activatetab" runat="server">
            <p><asp:Label ID="Label1" runat="server" Text="Paste the trial extension key that you received." /></p>
            <p><dnn:Label ID="plLicenseKey" runat="server" Text="Trial key" /> <asp:TextBox ID="txtLicenseKey" runat="server" TextMode="MultiLine" />
                <asp:RequiredFieldValidator ID="valLicenseKey" runat="server" ControlToValidate="txtLicenseKey" ValidationGroup="Trial" Display="Dynamic" ErrorMessage="Paste the trial key." /></p>
            <ul class="dnnActions">
                <li><asp:LinkButton ID="cmdActivateExtension" runat="server" CssClass="dorvatorPrimaryAction" Text="Activate" ValidationGroup="Trial" /></li>
                <li><asp:LinkButton ID="cmdGoBackActivate" runat="server" CssClass="dorvatorSecondaryAction" Text="Back" CausesValidation="false" /></li>
            </ul>
        </div>
    </div>
</div>
