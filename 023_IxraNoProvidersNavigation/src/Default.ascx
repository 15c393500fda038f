<%@ Control Language="C#" AutoEventWireup="false" Inherits="IxraNo.Providers.Navigation.MenuTemplate" %>
<div class="menuTemplate">
<asp:Repeater ID="childPages" runat="server" DataSource="<%# ChildMenuNodes(RootNode) %>">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="<%# Eval("NavigateURL") %>"><%# Server.HtmlEncode((string) Eval("Text")) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
</div>
