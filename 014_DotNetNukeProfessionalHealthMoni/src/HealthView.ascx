<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.HealthMonitoring.HealthView" %>
<div class="healthMonitor" data-service="<%= ResolveUrl("HealthMonitor.asmx") %>">
    <p><%= LocalizeString("LastPing") %> <asp:Label ID="lblLastPing" runat="server"><%= LastCheck("HEALTH_MONITOR") %></asp:Label></p>
    <p><%= LocalizeString("LastAppRestart") %> <asp:Label ID="lblLastAppRestart" runat="server"><%= LastCheck("APPLICATION_START") %></asp:Label></p>
    <p><a href="#" class="healthCheckNow dorvatorSecondaryAction"><%= LocalizeString("CheckNow") %></a></p>
    <asp:Repeater ID="dlLog" runat="server">
        <HeaderTemplate><ul class="healthLog"></HeaderTemplate>
        <ItemTemplate><li><span class="NormalBold"><%# Eval("LogCreateDate") %></span><%# GetPropertiesText(Container.DataItem) %></li></ItemTemplate>
        <FooterTemplate></ul></FooterTemplate>
    </asp:Repeater>
    <p><%= GetLogViewerLink() %></p>
    <asp:Panel ID="divNoResults" runat="server">
        <asp:Label ID="lblNoResults" runat="server"><%= LocalizeString("NoResults") %></asp:Label>
    </asp:Panel>
</div>
