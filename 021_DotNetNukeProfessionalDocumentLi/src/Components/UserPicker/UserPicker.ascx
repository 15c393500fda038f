<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.UserPicker" %>
<div class="dlUserLetters"><asp:Repeater ID="repUserLetterFilter" runat="server"><ItemTemplate><a href="<%# GetUserLetterFilterURL(Container.DataItem, "0") %>"><%# Container.DataItem %></a> </ItemTemplate></asp:Repeater></div>
<asp:Label ID="lblMessage" runat="server" CssClass="NormalRed" />
<asp:Label ID="lblDocument" runat="server" CssClass="Normal" />
  <table id="tbNav1" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblPageSize" runat="server" /> <asp:DropDownList ID="cboPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboPageSize_SelectedIndexChanged" /></td>
    <td align="right"><asp:ImageButton ID="imgFirstTop" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPreviousTop" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPageTop" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNextTop" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLastTop" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <asp:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true" CssClass="dlGrid" Width="100%"
      OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" /><HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:BoundColumn HeaderText="Username" DataField="Username" SortExpression="Username" />
      <asp:BoundColumn HeaderText="DisplayName" DataField="DisplayName" SortExpression="DisplayName" />
      <asp:BoundColumn HeaderText="Email" DataField="Email" SortExpression="Email" />
      <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmdSelect" runat="server" CommandArgument="Select" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td>
    <td align="right"><asp:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPage" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
