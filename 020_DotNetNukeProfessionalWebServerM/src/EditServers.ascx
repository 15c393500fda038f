<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.WebServerManager.EditServers" %>
<div class="webServerManager">
    <h3><asp:Label runat="server" Text="Web servers" /></h3>
    <asp:DataList ID="lstServers" runat="server" DataKeyField="ServerID" CssClass="dnnGrid"
        OnItemDataBound="OnServersItemDataBound" OnEditCommand="OnServersEditCommand" OnCancelCommand="OnServersCancelCommand"
        OnUpdateCommand="OnServersUpdateCommand" OnDeleteCommand="OnServersDeleteCommand">
        <HeaderTemplate>Server | URL | Enabled | App name | Last activity</HeaderTemplate>
        <ItemTemplate>
            <span class="serverName"><%# Eval("ServerName") %></span> |
            <span class="serverUrl"><%# Eval("Url") %></span> |
            <span class="serverEnabled"><%# Eval("Enabled") %></span> |
            <%# Eval("IISAppName") %> | <%# Eval("LastActivityDate") %>
            <asp:LinkButton runat="server" CommandName="Edit" Text="Edit" />
            <asp:LinkButton runat="server" CommandName="Delete" Text="Delete" />
        </ItemTemplate>
        <EditItemTemplate>
            <span class="serverName"><%# Eval("ServerName") %></span>
            <asp:DropDownList ID="lstAliases" runat="server" />
            <asp:CheckBox ID="chkEnabled" runat="server" Checked='<%# Eval("Enabled") %>' Text="Enabled" />
            <asp:LinkButton runat="server" CommandName="Update" Text="Update" />
            <asp:LinkButton runat="server" CommandName="Cancel" Text="Cancel" />
        </EditItemTemplate>
    </asp:DataList>
    <h3><asp:Label runat="server" Text="Caching" /></h3>
    <p>Caching provider: <asp:DropDownList ID="CachingProviders" runat="server" /></p>
    <p><asp:CheckBox ID="chkWebFarm" runat="server" Enabled="false" Text="Web farm" /> <asp:CheckBox ID="chkUseIISAppName" runat="server" Enabled="false" Text="Use the application name" /></p>
    <p><asp:LinkButton ID="SaveProvider" runat="server" CssClass="dorvatorPrimaryAction" Text="Save" /></p>
    <h3><asp:Label runat="server" Text="Cache" /></h3>
    <p>Server: <asp:Label ID="lblServer" runat="server" /></p>
    <p>Memory limit: <asp:Label ID="lblLimit" runat="server" /></p>
    <p>Private bytes limit: <asp:Label ID="lblPrivateBytes" runat="server" /></p>
    <p>Items: <asp:Label ID="lblCount" runat="server" /></p>
    <div id="rowItems" runat="server" visible="false">Item: <asp:DropDownList ID="cboItems" runat="server" AutoPostBack="true" /></div>
    <div id="rowKey" runat="server" visible="false">Key: <asp:Label ID="lblKey" runat="server" /></div>
    <div id="rowValue" runat="server" visible="false">Value: <asp:Label ID="lblValue" runat="server" /></div>
    <div id="rowSize" runat="server" visible="false">Size: <asp:Label ID="lblSize" runat="server" /></div>
    <p><asp:LinkButton ID="cmdLoad" runat="server" CssClass="dorvatorSecondaryAction" Text="Load cached items" /></p>
    <div id="rowExpire" runat="server" visible="false"><asp:LinkButton ID="cmdExpire" runat="server" CssClass="dorvatorSecondaryAction" Text="Expire item" /></div>
</div>
