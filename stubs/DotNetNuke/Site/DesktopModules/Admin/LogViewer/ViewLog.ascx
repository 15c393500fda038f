<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Admin.LogViewer.ViewLog" %>
<%-- Stand-in for the platform's Log Viewer (admin page): the latest event log entries. --%>
<asp:Repeater ID="rptLog" runat="server">
    <HeaderTemplate><table class="eventLog"><tr><th>Date</th><th>Type</th><th>User</th><th>Details</th></tr></HeaderTemplate>
    <ItemTemplate><tr><td><%# Eval("LogCreateDate") %></td><td><%# Eval("LogTypeKey") %></td><td><%# Server.HtmlEncode((string)Eval("LogUserName")) %></td><td><%# Server.HtmlEncode((string)Eval("LogProperties.Summary")) %></td></tr></ItemTemplate>
    <FooterTemplate></table></FooterTemplate>
</asp:Repeater>
