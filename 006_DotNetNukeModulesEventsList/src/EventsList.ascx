<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.EventsList.EventsList" %>
<asp:Label ID="lblConfigure" runat="server" Visible="false" Text="Open the module's settings to choose an events module and the fields to list." />
<asp:DataGrid ID="lstEvents" runat="server" AutoGenerateColumns="false" ShowHeader="false" CssClass="EventsList">
    <Columns>
        <asp:BoundColumn DataField="EventDateBegin" HeaderText="Date" DataFormatString="{0:yyyy-MM-dd}" />
        <asp:BoundColumn DataField="EventTimeBegin" HeaderText="Time" DataFormatString="{0:HH:mm}" />
        <asp:BoundColumn DataField="EventName" HeaderText="Event" />
        <asp:BoundColumn DataField="EventDesc" HeaderText="Description" />
    </Columns>
</asp:DataGrid>
<asp:Label ID="NoScheduledEvents" runat="server" />
<asp:DropDownList ID="cboTimeZone" runat="server" Visible="false" />
