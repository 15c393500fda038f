<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.EventsList.EventsListSettings" %>
<table>
    <tr><td><asp:Label ID="Label4" runat="server" Text="Events module" /></td>
        <td colspan="3"><asp:DropDownList ID="ddlPortalEvents" runat="server" /></td></tr>
    <tr><td><asp:Label ID="plAvailable" runat="server" Text="Available fields" /></td>
        <td><asp:ListBox ID="lstAvailable" runat="server" SelectionMode="Multiple" Rows="4" /></td>
        <td><asp:LinkButton ID="cmdAdd" runat="server" Text="&gt;" /><br />
            <asp:LinkButton ID="cmdAddAll" runat="server" Text="&gt;&gt;" /><br />
            <asp:LinkButton ID="cmdRemove" runat="server" Text="&lt;" /><br />
            <asp:LinkButton ID="cmdRemoveAll" runat="server" Text="&lt;&lt;" /></td>
        <td><asp:Label ID="plSelected" runat="server" Text="Selected fields" /><br />
            <asp:ListBox ID="lstAssigned" runat="server" SelectionMode="Multiple" Rows="4" /></td></tr>
    <tr><td><input type="radio" id="rblSelectionTypeDays" name="SelectionType" value="DAYS" runat="server" />
            <asp:Label ID="Label5" runat="server" Text="Days before today" /></td>
        <td><asp:TextBox ID="txtDaysBefore" runat="server" Text="0" Columns="4" /></td>
        <td><asp:Label ID="Label6" runat="server" Text="Days after today" /></td>
        <td><asp:TextBox ID="txtDaysAfter" runat="server" Text="30" Columns="4" /></td></tr>
    <tr><td><input type="radio" id="rblSelectionTypeEvents" name="SelectionType" value="EVENTS" runat="server" />
            <asp:Label ID="Label8" runat="server" Text="Number of events" /></td>
        <td><asp:TextBox ID="txtNumEvents" runat="server" Text="5" Columns="4" /></td>
        <td><asp:Label ID="Label9" runat="server" Text="Within days" /></td>
        <td><asp:TextBox ID="txtEventDays" runat="server" Text="365" Columns="4" /></td></tr>
    <tr><td><asp:Label ID="Label10" runat="server" Text="Show header" /></td>
        <td colspan="3"><asp:RadioButtonList ID="rblShowHeader" runat="server" RepeatDirection="Horizontal">
            <asp:ListItem Value="No">No</asp:ListItem>
            <asp:ListItem Value="Yes">Yes</asp:ListItem>
        </asp:RadioButtonList></td></tr>
    <tr><td colspan="4"><asp:CheckBox ID="chkToolTip" runat="server" Text="Show the description as tooltip" /></td></tr>
</table>
