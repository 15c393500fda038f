<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Help.Help" %>
<asp:Panel ID="pnlList" runat="server">
    <h3><asp:Label ID="lblCategoryName" runat="server" /></h3>
    <p><asp:Label ID="lblCategoryDescription" runat="server" /></p>
    <asp:DataList ID="lstTutorials" runat="server">
        <ItemTemplate>
            <asp:HyperLink ID="viewOrderUp" runat="server" Text="Up" Visible="<%# IsEditable %>" />
            <asp:HyperLink ID="viewOrderDown" runat="server" Text="Down" Visible="<%# IsEditable %>" />
            <a class="tutorial" href="<%# FormatURL((int)Eval("TutorialID")) %>"><%# Eval("Title") %></a>
            <asp:HyperLink runat="server" Text="Edit" NavigateUrl='<%# EditTutorialURL(Eval("TutorialID").ToString()) %>' Visible="<%# IsEditable %>" />
            <div><%# Eval("ShortDesc") %></div>
        </ItemTemplate>
    </asp:DataList>
    <asp:ImageButton ID="cmdRefresh" runat="server" ImageUrl="~/images/refresh.gif" AlternateText="Renumber" />
</asp:Panel>
<asp:Panel ID="pnlDetail" runat="server" Visible="false">
    <h3><asp:Label ID="lblTitle" runat="server" /></h3>
    <div><asp:Label ID="lblDescription" runat="server" /></div>
    <asp:HyperLink ID="hypPrevious" runat="server" Text="Previous" />
    <asp:HyperLink ID="hypBack" runat="server" Text="Back" />
    <asp:HyperLink ID="hypNext" runat="server" Text="Next" />
    <asp:HyperLink ID="DetailEditLink" runat="server" Text="Edit" />
</asp:Panel>
