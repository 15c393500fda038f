<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.EditDocumentVersion" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<div id="divEditDocumentVersion" runat="server" class="dlPane" style="display:none">
<Anthem:Panel ID="pnlDL" runat="server">
  <table id="tbNav1" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblPageSize" runat="server" /> <Anthem:DropDownList ID="cboPageSize" runat="server" AutoCallBack="true" OnSelectedIndexChanged="cboPageSize_SelectedIndexChanged" /></td>
    <td align="right">
      <Anthem:ImageButton ID="imgFirstTop" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgPreviousTop" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <Anthem:DropDownList ID="cboJumpToPageTop" runat="server" AutoCallBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <Anthem:ImageButton ID="imgNextTop" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgLastTop" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" />
    </td></tr></table>
  <asp:Label ID="lblDocumentGrid" runat="server" CssClass="Normal" />
  <Anthem:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true"
      CssClass="dlGrid" Width="100%" OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" />
    <HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:ImageButton ID="cmdRestore" runat="server" CommandName="Restore" />
          <asp:ImageButton ID="cmdDestroy" runat="server" CommandName="Destroy" />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn HeaderText="DocumentName" DataField="DocumentName" SortExpression="DocumentName" />
      <asp:BoundColumn HeaderText="DocumentSize" DataField="DocumentSize" SortExpression="DocumentSize" />
      <asp:BoundColumn HeaderText="Modified" DataField="DocumentDate_ModifiedFormatted" SortExpression="DocumentDate_Modified" />
      <asp:BoundColumn HeaderText="ModifiedBy" DataField="DORVATORUserFullName_Modified" SortExpression="DORVATORUserFullName_Modified" />
      <asp:TemplateColumn HeaderText="Download">
        <ItemTemplate><asp:HyperLink ID="lnkDownload" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </Anthem:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td>
    <td align="right">
      <Anthem:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <Anthem:DropDownList ID="cboJumpToPage" runat="server" AutoCallBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <Anthem:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" />
    </td></tr></table>
  <Anthem:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" OnClick="cmdCancel_Click" />
</Anthem:Panel>
</div>
