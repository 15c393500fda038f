<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibraryModerate" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnnweb" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<div id="divDocumentLibrary" runat="server" class="dlList">
  <div class="dlRow"><asp:HyperLink ID="cmdBack" resourcekey="cmdBack" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFilterOptions" resourcekey="lblFilterOptions" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblUser" resourcekey="lblUser" runat="server" /> <asp:TextBox ID="txtUser" runat="server" /> <a id="cmdUser" resourcekey="cmdUser" runat="server" href="#"></a> <img id="imgUser" runat="server" src="" alt="" /> <asp:CustomValidator ID="valUser" runat="server" ErrorMessage="Unknown user name" ControlToValidate="txtUser" OnServerValidate="ValidateDataUser" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:Label ID="lblDateStart" resourcekey="lblDateStart" runat="server" /> <dnnweb:DorvatorDatePicker ID="datepickerStartDate" runat="server" /> <asp:CompareValidator ID="valDateStartCompare" runat="server" ErrorMessage="The start date is after the end date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /> <asp:CompareValidator ID="valDateStartDataType" runat="server" ErrorMessage="Invalid start date" ControlToValidate="datepickerStartDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:Label ID="lblDateEnd" resourcekey="lblDateEnd" runat="server" /> <dnnweb:DorvatorDatePicker ID="datepickerEndDate" runat="server" /> <asp:CompareValidator ID="valDateEndCompare" runat="server" ErrorMessage="The end date is before the start date" ControlToValidate="datepickerStartDate" ControlToCompare="datepickerEndDate" Operator="LessThanEqual" Type="Date" CssClass="NormalRed" Display="Dynamic" /> <asp:CompareValidator ID="valDateEndDataType" runat="server" ErrorMessage="Invalid end date" ControlToValidate="datepickerEndDate" Operator="DataTypeCheck" Type="Date" CssClass="NormalRed" Display="Dynamic" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboStatus" runat="server" /></div>
  <div class="dlRow"><asp:LinkButton ID="cmdViewModerate" resourcekey="cmdViewModerate" runat="server" OnClick="cmdViewModerate_Click" /></div>
  <div class="dlRow"><asp:Label ID="lblStatusLegend" resourcekey="lblStatusLegend" runat="server" /> <asp:Label ID="lblStatusSubmitted" resourcekey="lblStatusSubmitted" runat="server" BackColor="Yellow" /> <asp:Label ID="lblStatusRevise" resourcekey="lblStatusRevise" runat="server" BackColor="Orange" /> <asp:Label ID="lblStatusRejected" resourcekey="lblStatusRejected" runat="server" BackColor="Red" /></div>
  <div class="dlRow"><asp:Label ID="lblMessage" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocument" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblFolder" runat="server" /></div>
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
  <table id="tbDetails" runat="server" class="dlDetails">
    <tr><td><asp:Label ID="lblTitleFileEdition" resourcekey="lblTitleFileEdition" runat="server" /> <asp:Label ID="lblTitleFileUpload" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentName" runat="server" /> <asp:TextBox ID="txtDocumentName" runat="server" /> <asp:Label ID="DocumentNameHelp" runat="server" /> <dnn:Help ID="hlpDocumentName" runat="server" /> <asp:Label ID="lblDocumentName" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentFolder" runat="server" /> <asp:DropDownList ID="cboDocumentFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /> <asp:Label ID="DocumentFolderHelp" runat="server" /> <dnn:Help ID="hlpDocumentFolder" runat="server" /> <asp:Label ID="lblDocumentFolder" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentCategories" runat="server" /> <Anthem:CheckedListBox ID="clbDocumentCategories" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /> <asp:Label ID="DocumentCategoriesHelp" runat="server" /> <dnn:Help ID="hlpDocumentCategories" runat="server" /> <asp:Label ID="lblDocumentCategories" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentDescription" runat="server" /> <asp:TextBox ID="txtDocumentDescription" runat="server" /> <asp:Label ID="DocumentDescriptionHelp" runat="server" /> <dnn:Help ID="hlpDocumentDescription" runat="server" /> <asp:Label ID="lblDocumentDescription" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentUploaded" runat="server" /> <asp:Label ID="lblDocDateUp" runat="server" /> <asp:Label ID="lblDocUsrFlNmUp" runat="server" /> <asp:Label ID="lblDocUsrNmUp" runat="server" /> <asp:Label ID="DocumentUploadedHelp" runat="server" /> <dnn:Help ID="hlpDocumentUploaded" runat="server" /> <asp:Label ID="lblDocumentUploaded" runat="server" /></td></tr>
    <tr><td><asp:Label ID="DocumentModified" runat="server" /> <asp:Label ID="lblDocDateMod" runat="server" /> <asp:Label ID="lblDocUsrFlNmMod" runat="server" /> <asp:Label ID="lblDocUsrNmMod" runat="server" /> <asp:Label ID="DocumentModifiedHelp" runat="server" /> <dnn:Help ID="hlpDocumentModified" runat="server" /> <asp:Label ID="lblDocumentModified" runat="server" /></td></tr>
    <tr><td><asp:LinkButton ID="cmdModerateUpdate" resourcekey="cmdModerateUpdate" runat="server" OnClick="cmdModerateUpdate_Click" /> <asp:LinkButton ID="cmdModerateRevise" resourcekey="cmdModerateRevise" runat="server" OnClick="cmdModerateRevise_Click" /> <asp:LinkButton ID="cmdModerateSubmit" resourcekey="cmdModerateSubmit" runat="server" OnClick="cmdModerateSubmit_Click" /> <asp:LinkButton ID="cmdModerateReject" resourcekey="cmdModerateReject" runat="server" OnClick="cmdModerateReject_Click" /> <asp:LinkButton ID="cmdModerateAccept" resourcekey="cmdModerateAccept" runat="server" OnClick="cmdModerateAccept_Click" /> <asp:LinkButton ID="cmdModerateCancel" resourcekey="cmdModerateCancel" runat="server" OnClick="cmdModerateCancel_Click" /></td></tr>
    <tr><td><asp:Label ID="lblDownloadDetails" runat="server" /> <asp:Label ID="lblDetFolderHierarchy" runat="server" /> <asp:Label ID="lblDetFolderHierarchyValue" runat="server" /> <asp:Label ID="lblDetDocumentName" runat="server" /> <asp:Label ID="lblDetDocumentNameValue" runat="server" /> <asp:Label ID="lblDetDocumentDownloads" runat="server" /> <asp:Label ID="lblDetTabName" runat="server" /> <asp:Label ID="lblDetTabNameValue" runat="server" />
    <asp:Repeater ID="repDetDocumentDownloads" runat="server">
      <HeaderTemplate><table class="dlGrid"></HeaderTemplate>
      <ItemTemplate><tr><td><%# Eval("DORVATORUserName") %></td><td><%# Eval("DORVATORUserFullName") %></td><td><%# Eval("TabName") %></td><td><%# Eval("DocumentDate_Modified") %></td></tr></ItemTemplate>
      <FooterTemplate></table></FooterTemplate>
    </asp:Repeater>
  </td></tr></table>
</div>
