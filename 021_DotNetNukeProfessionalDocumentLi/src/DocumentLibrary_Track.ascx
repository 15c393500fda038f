<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibraryTrack" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnnweb" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<div id="divDocumentLibrary" runat="server" class="dlList">
  <div class="dlRow"><asp:HyperLink ID="cmdBack" resourcekey="cmdBack" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFilterOptions" resourcekey="lblFilterOptions" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFolder" resourcekey="lblFolder" runat="server" /> <asp:DropDownList ID="cboFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdViewTrack" resourcekey="cmdViewTrack" runat="server" OnClick="cmdViewTrack_Click" /></div>
  <div class="dlRow"><asp:Label ID="lblMessage" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocument" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetTabName" runat="server" /> <asp:Label ID="lblDetTabNameValue" runat="server" /></div>
  <table id="tbNav1" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblPageSize" runat="server" /> <asp:DropDownList ID="cboPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboPageSize_SelectedIndexChanged" /></td>
    <td align="right"><asp:ImageButton ID="imgFirstTop" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPreviousTop" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPageTop" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNextTop" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLastTop" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <asp:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true" CssClass="dlGrid" Width="100%"
      OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" /><HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:BoundColumn HeaderText="FolderHierarchy" DataField="FolderHierarchy" SortExpression="FolderHierarchy" />
      <asp:BoundColumn HeaderText="DocumentName" DataField="DocumentName" SortExpression="DocumentName" />
      <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmdTrack" runat="server" CommandArgument="Track" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td>
    <td align="right"><asp:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPage" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
</div>
