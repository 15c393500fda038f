<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibraryStatsCat" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnnweb" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<div id="divDocumentLibrary" runat="server" class="dlList">
  <div class="dlRow"><asp:HyperLink ID="cmdBack" resourcekey="cmdBack" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFilterOptions" resourcekey="lblFilterOptions" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblUser" resourcekey="lblUser" runat="server" /> <asp:TextBox ID="txtUser" runat="server" /> <a id="cmdUser" resourcekey="cmdUser" runat="server" href="#"></a> <img id="imgUser" runat="server" src="" alt="" /> <asp:CustomValidator ID="valUser" runat="server" ErrorMessage="Unknown user name" ControlToValidate="txtUser" OnServerValidate="ValidateDataUser" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:Label ID="lblDateStart" resourcekey="lblDateStart" runat="server" /> <dnnweb:DorvatorDatePicker ID="datepickerStartDate" runat="server" /> <asp:CompareValidator ID="valDateStartCompare" runat="server" ErrorMessage="The start date is after the end date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /> <asp:CompareValidator ID="valDateStartDataType" runat="server" ErrorMessage="Invalid start date" ControlToValidate="datepickerStartDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:Label ID="lblDateEnd" resourcekey="lblDateEnd" runat="server" /> <dnnweb:DorvatorDatePicker ID="datepickerEndDate" runat="server" /> <asp:CompareValidator ID="valDateEndCompare" runat="server" ErrorMessage="The end date is before the start date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /> <asp:CompareValidator ID="valDateEndDataType" runat="server" ErrorMessage="Invalid end date" ControlToValidate="datepickerEndDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdViewStatistics" resourcekey="cmdViewStatistics" runat="server" OnClick="cmdViewStatistics_Click" /></div>
  <div class="dlRow"><asp:Label ID="lblMessage" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocument" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblCategory" runat="server" /> <asp:Label ID="lblCategoryViews" runat="server" /> <asp:Label ID="lblDetDocumentDownloads" runat="server" /> <asp:Label ID="lblDetDocumentName" runat="server" /></div>
  <table id="tbNav1" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblPageSize" runat="server" /> <asp:DropDownList ID="cboPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboPageSize_SelectedIndexChanged" /></td>
    <td align="right"><asp:ImageButton ID="imgFirstTop" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPreviousTop" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPageTop" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNextTop" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLastTop" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <asp:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true" CssClass="dlGrid" Width="100%"
      OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" /><HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:BoundColumn HeaderText="CategoryHierarchy" DataField="CategoryHierarchy" SortExpression="CategoryHierarchy" />
      <asp:BoundColumn HeaderText="Views" DataField="Views" SortExpression="Views" />
      <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmdDetails" runat="server" CommandArgument="Details" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td>
    <td align="right"><asp:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPage" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <table id="tbDetails" runat="server" class="dlDetails">
    <tr><td><asp:Label ID="lblDetCategoryHierarchy" resourcekey="lblDetCategoryHierarchy" runat="server" /> <asp:Label ID="lblDetCategoryHierarchyValue" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lblDetCategoryViews" resourcekey="lblDetCategoryViews" runat="server" /> <asp:Label ID="lblDetTabName" runat="server" /> <asp:Label ID="lblDetTabNameValue" runat="server" />
    <asp:Repeater ID="repDetDocumentDownloads" runat="server">
      <HeaderTemplate><table class="dlGrid"></HeaderTemplate>
      <ItemTemplate><tr><td><%# Eval("DORVATORUserName") %></td><td><%# Eval("DORVATORUserFullName") %></td><td><%# Eval("TabName") %></td><td><%# Eval("CategoryStatsTimestamp") %></td></tr></ItemTemplate>
      <FooterTemplate></table></FooterTemplate>
    </asp:Repeater>
  </td></tr></table>
</div>
