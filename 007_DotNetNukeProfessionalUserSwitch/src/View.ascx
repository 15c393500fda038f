<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.UserSwitcher.View" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.WebControls" Assembly="DotNetNuke" %>
<div class="userSwitcher">
    <p>
        <asp:TextBox ID="txtSearch" runat="server" />
        <asp:DropDownList ID="ddlSearchType" runat="server" />
        <asp:LinkButton ID="btnSearch" runat="server" CssClass="dorvatorSecondaryAction" Text="Search" />
    </p>
    <p class="letters">
        <asp:Repeater ID="rptLetterSearch" runat="server">
            <ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# FilterURL((string)Container.DataItem, "1") %>' Text='<%# Container.DataItem %>' /></ItemTemplate>
            <SeparatorTemplate>&nbsp;</SeparatorTemplate>
        </asp:Repeater>
    </p>
    <asp:DataGrid ID="grdUsers" runat="server" AutoGenerateColumns="false" CssClass="dnnGrid" GridLines="None">
        <Columns>
            <dnn:ImageCommandColumn CommandName="Impersonate" KeyField="UserID" />
            <asp:TemplateColumn>
                <ItemTemplate><asp:Image ID="imgOnline" runat="server" ImageUrl="images/online.gif" AlternateText="Online" /></ItemTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="Username" HeaderText="Username" />
            <asp:BoundColumn DataField="FirstName" HeaderText="FirstName" />
            <asp:BoundColumn DataField="LastName" HeaderText="LastName" />
            <asp:BoundColumn DataField="DisplayName" HeaderText="DisplayName" />
            <asp:TemplateColumn HeaderText="Email">
                <ItemTemplate><%# DisplayEmail((string)Eval("Email")) %></ItemTemplate>
            </asp:TemplateColumn>
            <asp:TemplateColumn HeaderText="CreatedDate">
                <ItemTemplate><%# DisplayDate((DateTime)Eval("Membership.CreatedDate")) %></ItemTemplate>
            </asp:TemplateColumn>
        </Columns>
    </asp:DataGrid>
    <dnn:PagingControl ID="ctlPagingControl" runat="server" />
</div>
