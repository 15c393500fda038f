<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibraryModerate" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnnweb" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<div id="divDocumentLibrary" runat="server" class="dlList">
  <div class="dlRow"><asp:DropDownList ID="cboDocumentFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboStatus" runat="server" /></div>
  <div class="dlRow"><Anthem:CheckedListBox ID="clbDocumentCategories" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></div>
  <div class="dlRow"><asp:HyperLink ID="cmdBack" runat="server" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateAccept" runat="server" OnClick="cmdModerateAccept_Click" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateCancel" runat="server" OnClick="cmdModerateCancel_Click" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateReject" runat="server" OnClick="cmdModerateReject_Click" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateRevise" runat="server" OnClick="cmdModerateRevise_Click" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateSubmit" runat="server" OnClick="cmdModerateSubmit_Click" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdModerateUpdate" runat="server" OnClick="cmdModerateUpdate_Click" /></div>
  <div class="dlRow"><a id="cmdUser" runat="server" href="#"></a></div>
  <div class="dlRow"><asp:LinkButton ID="cmdViewModerate" runat="server" OnClick="cmdViewModerate_Click" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentCategories" runat="server" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentDescription" runat="server" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentFolder" runat="server" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentModified" runat="server" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentName" runat="server" /></div>
  <div class="dlRow"><dnn:Help ID="hlpDocumentUploaded" runat="server" /></div>
  <div class="dlRow"><img id="imgUser" runat="server" src="" alt="" /></div>
  <div class="dlRow"><asp:Label ID="lblDateEnd" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDateStart" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetDocumentDownloads" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetDocumentName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetDocumentNameValue" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetFolderHierarchy" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetFolderHierarchyValue" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetTabName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDetTabNameValue" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocDateMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocDateUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrFlNmMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrFlNmUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrNmMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrNmUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocument" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentCategories" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentDescription" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentFolder" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentModified" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocumentUploaded" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDownloadDetails" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFilterOptions" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFolder" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblMessage" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblStatusLegend" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblStatusRejected" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblStatusRevise" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblStatusSubmitted" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblTitleFileEdition" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblTitleFileUpload" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblUser" runat="server" /></div>
  <div class="dlRow"><asp:TextBox ID="txtDocumentDescription" runat="server" /></div>
  <div class="dlRow"><asp:TextBox ID="txtDocumentName" runat="server" /></div>
  <div class="dlRow"><asp:TextBox ID="txtUser" runat="server" /></div>
  <div class="dlRow"><asp:CompareValidator ID="valDateEndCompare" runat="server" ErrorMessage="The end date is before the start date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:CompareValidator ID="valDateEndDataType" runat="server" ErrorMessage="Invalid end date" ControlToValidate="datepickerEndDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:CompareValidator ID="valDateStartCompare" runat="server" ErrorMessage="The start date is after the end date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:CompareValidator ID="valDateStartDataType" runat="server" ErrorMessage="Invalid start date" ControlToValidate="datepickerStartDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:CustomValidator ID="valUser" runat="server" ErrorMessage="Unknown user name" ControlToValidate="txtUser" OnServerValidate="ValidateDataUser" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><dnnweb:DorvatorDatePicker ID="datepickerStartDate" runat="server" /></div>
  <div class="dlRow"><dnnweb:DorvatorDatePicker ID="datepickerEndDate" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentNameHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentFolder" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentFolderHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentCategories" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentCategoriesHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDescription" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDescriptionHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentUploaded" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentUploadedHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentModified" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentModifiedHelp" runat="server" /></div>
  <table id="tbNav1" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblPageSize" runat="server" /> <asp:DropDownList ID="cboPageSize" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboPageSize_SelectedIndexChanged" /></td>
    <td align="right"><asp:ImageButton ID="imgFirstTop" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPreviousTop" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPageTop" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNextTop" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLastTop" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <asp:DataGrid ID="dgDocument" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowCustomPaging="true" AllowSorting="true" CssClass="dlGrid" Width="100%"
      OnItemDataBound="dgDocument_ItemDataBound" OnItemCommand="dgDocument_ItemCommand" OnSortCommand="dgDocument_SortCommand">
    <PagerStyle Visible="false" /><HeaderStyle CssClass="dlGridHeader" />
    <Columns>
      <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmdReview" runat="server" CommandName="Review" /> <asp:ImageButton ID="cmdDestroy" runat="server" CommandName="Destroy" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="DocumentModerateStatus" SortExpression="DocumentModerateStatus"><ItemTemplate><span style="background-color:<%# setupDocumentModerateStatusColor(Eval("DocumentModerateStatus")) %>">&nbsp;&nbsp;&nbsp;</span></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn HeaderText="DocumentName" DataField="DocumentName" SortExpression="DocumentName" />
      <asp:BoundColumn HeaderText="FolderName" DataField="FolderName" SortExpression="FolderName" />
      <asp:BoundColumn HeaderText="UploadedBy" DataField="DORVATORUserFullName_Uploaded" SortExpression="DORVATORUserFullName_Uploaded" />
      <asp:BoundColumn HeaderText="Modified" DataField="DocumentDate_ModifiedFormatted" SortExpression="DocumentDate_Modified" />
      <asp:TemplateColumn><ItemTemplate><asp:HyperLink ID="lnkDownload" runat="server" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table id="tbNav2" runat="server" class="dlNav" width="100%"><tr>
    <td><asp:Label ID="lblTotalRecords" runat="server" /> <asp:Label ID="lblRecordCount" runat="server" /> <asp:Label ID="lblPageCount" runat="server" /></td>
    <td align="right"><asp:ImageButton ID="imgFirst" runat="server" CommandArgument="F" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgPrevious" runat="server" CommandArgument="P" OnCommand="imgNavigation_Command" />
      <asp:DropDownList ID="cboJumpToPage" runat="server" AutoPostBack="true" OnSelectedIndexChanged="cboJumpToPage_SelectedIndexChanged" />
      <asp:ImageButton ID="imgNext" runat="server" CommandArgument="N" OnCommand="imgNavigation_Command" /> <asp:ImageButton ID="imgLast" runat="server" CommandArgument="L" OnCommand="imgNavigation_Command" /></td></tr></table>
  <table id="tbDetails" runat="server" class="dlDetails"><tr><td>
    <asp:Repeater ID="repDetDocumentDownloads" runat="server">
      <HeaderTemplate><table class="dlGrid"></HeaderTemplate>
      <ItemTemplate><tr><td><%# Eval("DORVATORUserName") %></td><td><%# Eval("DORVATORUserFullName") %></td><td><%# Eval("TabName") %></td><td><%# Eval("DocumentDate_Modified") %></td></tr></ItemTemplate>
      <FooterTemplate></table></FooterTemplate>
    </asp:Repeater>
  </td></tr></table>
</div>
