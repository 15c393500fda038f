<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Admin.Scheduler.ViewSchedule" %>
<%-- Stand-in for the platform's scheduler page (host only): schedule items, their last runs, "Run Now". --%>
<asp:Label ID="lblMessage" runat="server" CssClass="scheduleMessage" />
<asp:Repeater ID="rptSchedule" runat="server">
    <ItemTemplate>
        <div class="scheduleItem">
            <h3><%# Eval("FriendlyName") %></h3>
            <div><%# Eval("TypeFullName") %> - every <%# Eval("TimeLapse") %><%# Eval("TimeLapseMeasurement") %>, <%# (bool)Eval("Enabled") ? "enabled" : "disabled" %></div>
            <asp:LinkButton ID="cmdRunNow" runat="server" CommandName="RunNow" CommandArgument='<%# Eval("ScheduleID") %>' Text="Run Now" CausesValidation="false" />
            <asp:GridView ID="grdHistory" runat="server" CssClass="scheduleHistory" DataSource='<%# GetHistory((int)Eval("ScheduleID")) %>' />
        </div>
    </ItemTemplate>
</asp:Repeater>
