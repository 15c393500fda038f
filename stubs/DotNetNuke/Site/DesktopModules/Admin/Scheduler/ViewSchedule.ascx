<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Admin.Scheduler.ViewSchedule" %>
<%-- Stand-in for the platform's scheduler page (host only): schedule items, their last runs, "Run Now". --%>
<asp:Label ID="lblMessage" runat="server" CssClass="scheduleMessage" />
<asp:Repeater ID="rptSchedule" runat="server">
    <ItemTemplate>
        <div class="scheduleItem">
            <h3><%# Eval("FriendlyName") %></h3>
            <div><%# Eval("TypeFullName") %> - every <%# Eval("TimeLapse") %><%# Eval("TimeLapseMeasurement") %>, <%# (bool)Eval("Enabled") ? "enabled" : "disabled" %></div>
            <asp:LinkButton ID="cmdRunNow" runat="server" CommandName="RunNow" CommandArgument='<%# Eval("ScheduleID") %>' Text="Run Now" CausesValidation="false" />
            <asp:GridView ID="grdHistory" runat="server" CssClass="scheduleHistory" AutoGenerateColumns="false" DataSource='<%# GetHistory((int)Eval("ScheduleID")) %>'>
                <Columns>
                    <asp:BoundField DataField="ScheduleHistoryID" HeaderText="ScheduleHistoryID" />
                    <asp:BoundField DataField="StartDate" HeaderText="StartDate" />
                    <asp:BoundField DataField="EndDate" HeaderText="EndDate" />
                    <asp:BoundField DataField="Succeeded" HeaderText="Succeeded" />
                    <%-- The notes are markup: the tasks write <br/> between them and encode what they quote. --%>
                    <asp:BoundField DataField="LogNotes" HeaderText="LogNotes" HtmlEncode="false" />
                </Columns>
            </asp:GridView>
        </div>
    </ItemTemplate>
</asp:Repeater>
