<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Admin.Modules.ModuleTools" %>
<div class="moduleTools">
    <div><label>Module ID</label> <asp:TextBox ID="txtModuleId" runat="server" /></div>
    <div><label>Content (export / import)</label><br /><asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" Rows="8" Columns="80" /></div>
    <div><label>Version (import / upgrade / content version)</label> <asp:TextBox ID="txtVersion" runat="server" /></div>
    <div><label>Changed since (search)</label> <asp:TextBox ID="txtBeginDate" runat="server" /></div>
    <div>
        <asp:LinkButton ID="cmdExport" runat="server" Text="Export" CausesValidation="false" />
        <asp:LinkButton ID="cmdImport" runat="server" Text="Import" CausesValidation="false" />
        <asp:LinkButton ID="cmdIndex" runat="server" Text="Search Documents" CausesValidation="false" />
        <asp:LinkButton ID="cmdUpgrade" runat="server" Text="Upgrade" CausesValidation="false" />
        <asp:LinkButton ID="cmdPublish" runat="server" Text="Publish Version" CausesValidation="false" />
        <asp:LinkButton ID="cmdRollBack" runat="server" Text="Roll Back To Version" CausesValidation="false" />
        <asp:LinkButton ID="cmdDeleteVersion" runat="server" Text="Delete Version" CausesValidation="false" />
    </div>
    <asp:Label ID="lblMessage" runat="server" CssClass="moduleToolsMessage" />
    <asp:Repeater ID="rptDocuments" runat="server">
        <ItemTemplate><div class="searchDocument"><b><%# Eval("UniqueKey") %></b> <%# Eval("Title") %>: <%# Server.HtmlEncode((string)Eval("Description")) %></div></ItemTemplate>
    </asp:Repeater>
</div>
