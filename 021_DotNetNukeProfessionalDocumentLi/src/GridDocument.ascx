<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.GridDocument" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<div id="divGridDocument" runat="server" class="dlPane" style="display:none">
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
  <asp:Label ID="lblDocumentGrid" runat="server" CssClass="Normal" Visible="false" />
  <asp:Repeater ID="repFolder" runat="server" Visible="false">
    <ItemTemplate><div class="dlSubFolder"><a href="javascript:void(0)" onclick="selectTreeNode('<%# GetTreeNodeFolderId(Eval("FolderId")) %>')"><%# Eval("FolderName") %></a></div></ItemTemplate>
  </asp:Repeater>
  <asp:Repeater ID="repCategory" runat="server" Visible="false">
    <ItemTemplate><div class="dlSubCategory"><a href="javascript:void(0)" onclick="selectTreeNode('<%# GetTreeNodeCategoryId(Eval("CategoryId")) %>')"><%# Eval("CategoryName") %></a></div></ItemTemplate>
  </asp:Repeater>
  <Anthem:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true"
      CssClass="dlGrid" Width="100%" OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" />
    <HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:TemplateColumn>
        <HeaderTemplate><asp:ImageButton ID="cmdAdd" runat="server" CommandArgument="Add" /></HeaderTemplate>
        <ItemTemplate>
          <asp:ImageButton ID="cmdEdit" runat="server" CommandArgument="Edit" />
          <asp:ImageButton ID="cmdVersions" runat="server" CommandArgument="Versions" />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="DocumentIcon">
        <ItemTemplate><asp:Image ID="DocumentIcon" runat="server" ImageUrl='<%# SetIconUrl(Eval("DocumentName")) %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="DocumentName" SortExpression="DocumentName">
        <ItemTemplate><asp:HyperLink ID="lnkDocumentName" runat="server" CssClass="dlDocumentName" Text='<%# SetDisplayLength(Eval("DocumentName")) %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="DocumentDescription">
        <ItemTemplate><asp:Label ID="DocumentDescription" runat="server" Text='<%# Eval("DocumentDescription") %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="DocumentSize" SortExpression="DocumentSize">
        <ItemTemplate><asp:Label ID="DocumentSize" runat="server" Text='<%# Eval("DocumentSize") %>' /><asp:Label ID="lblDocumentSize" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Uploaded" SortExpression="DocumentDate_Uploaded">
        <ItemTemplate><asp:Label ID="Uploaded" runat="server" Text='<%# Eval("DocumentDate_UploadedFormatted") %>' /> <asp:Label ID="lblUploaded" runat="server" Text='<%# Eval("DORVATORUserFullName_Uploaded") %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Modified" SortExpression="DocumentDate_Modified">
        <ItemTemplate><asp:Label ID="Modified" runat="server" Text='<%# Eval("DocumentDate_ModifiedFormatted") %>' /> <asp:Label ID="lblModified" runat="server" Text='<%# Eval("DORVATORUserFullName_Modified") %>' /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Track">
        <HeaderTemplate><asp:ImageButton ID="cmdTrack" runat="server" CommandArgument="Track" /></HeaderTemplate>
        <ItemTemplate><asp:ImageButton ID="cmdTrackDoc" runat="server" CommandArgument="TrackDoc" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Download">
        <ItemTemplate><asp:HyperLink ID="lnkDownload" runat="server" /><asp:HyperLink ID="lnkWebDav" runat="server" /><asp:HyperLink ID="lnkPlayThumbnail" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </Anthem:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%">
    <tr><td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td></tr>
    <tr id="trNav2" runat="server"><td align="right">
      <Anthem:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <Anthem:DropDownList ID="cboJumpToPage" runat="server" AutoCallBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <Anthem:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" />
      <Anthem:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" />
    </td></tr></table>
</Anthem:Panel>
</div>
