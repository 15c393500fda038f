<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibrarySettings" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<div class="dlSettings">
  <div class="dlRow"><asp:Panel ID="pnError" runat="server" Visible="false"><asp:Label ID="lblError" runat="server" CssClass="NormalRed" /></asp:Panel></div>
  <div class="dlRow"><dnn:Label ID="plMode" runat="server" ControlName="cboMode" resourcekey="plMode" /> <asp:DropDownList ID="cboMode" runat="server" OnSelectedIndexChanged="cboMode_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><dnn:Label ID="plModeToggle" runat="server" ControlName="chxModeToggle" resourcekey="plModeToggle" /> <asp:CheckBox ID="chxModeToggle" runat="server" OnCheckedChanged="chxModeToggle_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><dnn:Label ID="plRestrictFolder" runat="server" ControlName="cboRestrictFolder" resourcekey="plRestrictFolder" /> <asp:DropDownList ID="cboRestrictFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /></div>
  <div class="dlRow"><dnn:Label ID="plRestrictCategory" runat="server" ControlName="cboRestrictCategory" resourcekey="plRestrictCategory" /> <asp:DropDownList ID="cboRestrictCategory" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></div>
  <div class="dlRow"><dnn:Label ID="plTreeStyle" runat="server" ControlName="cboTreeStyle" resourcekey="plTreeStyle" /> <asp:DropDownList ID="cboTreeStyle" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plHideTree" runat="server" ControlName="chxHideTree" resourcekey="plHideTree" /> <asp:CheckBox ID="chxHideTree" runat="server" OnCheckedChanged="chxHideTree_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><dnn:Label ID="plHorizontalScroll" runat="server" ControlName="chxHorizontalScroll" resourcekey="plHorizontalScroll" /> <asp:CheckBox ID="chxHorizontalScroll" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plDisplayNavigation" runat="server" ControlName="chxDisplayNavigation" resourcekey="plDisplayNavigation" /> <asp:CheckBox ID="chxDisplayNavigation" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plItemsPerPage" runat="server" ControlName="cboItemsPerPage" resourcekey="plItemsPerPage" /> <asp:DropDownList ID="cboItemsPerPage" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plGridLayout" runat="server" ControlName="ddlGridLayout" resourcekey="plGridLayout" /> <asp:DropDownList ID="ddlGridLayout" runat="server" DataTextField="name" DataValueField="value" /></div>
  <div class="dlRow"><dnn:Label ID="plThumbnailBackColor" runat="server" ControlName="txtThumbnailBackColor" resourcekey="plThumbnailBackColor" /> <asp:TextBox ID="txtThumbnailBackColor" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblSortBy" runat="server" resourcekey="lblSortBy" /></div>
  <table class="dlSortBy">
    <tr><th></th><th><asp:Label ID="lblDisplay" runat="server" resourcekey="lblDisplay" /></th><th><asp:Label ID="lblSortByAsc" runat="server" resourcekey="lblSortByAsc" /></th><th><asp:Label ID="lblSortByDesc" runat="server" resourcekey="lblSortByDesc" /></th></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentName" runat="server" resourcekey="plDisplayDocumentName" /></td><td></td><td><input type="radio" id="rdoSortByDocumentNameAsc" name="dlSortBy" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentNameDesc" name="dlSortBy" runat="server" /></td></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentIcon" runat="server" ControlName="chxDisplayDocumentIcon" resourcekey="plDisplayDocumentIcon" /></td><td><asp:CheckBox ID="chxDisplayDocumentIcon" runat="server" /></td><td></td><td></td></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentDescription" runat="server" ControlName="chxDisplayDocumentDescription" resourcekey="plDisplayDocumentDescription" /></td><td><asp:CheckBox ID="chxDisplayDocumentDescription" runat="server" /></td><td></td><td></td></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentSize" runat="server" ControlName="chxDisplayDocumentSize" resourcekey="plDisplayDocumentSize" /></td><td><asp:CheckBox ID="chxDisplayDocumentSize" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentSizeAsc" name="dlSortBy" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentSizeDesc" name="dlSortBy" runat="server" /></td></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentUploaded" runat="server" ControlName="chxDisplayDocumentUploaded" resourcekey="plDisplayDocumentUploaded" /></td><td><asp:CheckBox ID="chxDisplayDocumentUploaded" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentUploadedAsc" name="dlSortBy" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentUploadedDesc" name="dlSortBy" runat="server" /></td></tr>
    <tr><td><dnn:Label ID="plDisplayDocumentModified" runat="server" ControlName="chxDisplayDocumentModified" resourcekey="plDisplayDocumentModified" /></td><td><asp:CheckBox ID="chxDisplayDocumentModified" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentModifiedAsc" name="dlSortBy" runat="server" /></td><td><input type="radio" id="rdoSortByDocumentModifiedDesc" name="dlSortBy" runat="server" /></td></tr>
  </table>
  <div class="dlRow"><asp:Label ID="lblDisplayLength" runat="server" resourcekey="lblDisplayLength" /> <asp:TextBox ID="txtDisplayLength" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plRootFolderSync" runat="server" ControlName="cmdRootFolderSync" resourcekey="plRootFolderSync" /> <asp:ImageButton ID="cmdRootFolderSync" runat="server" OnClick="cmdRootFolderSync_Click" /></div>
  <div class="dlRow"><asp:HyperLink ID="lnkRootFolderSyncLog" runat="server" resourcekey="lnkRootFolderSyncLog" /></div>
  <div class="dlRow"><dnn:Label ID="plRootFolder" runat="server" ControlName="rdoRootFolderMode" resourcekey="plRootFolder" /> <asp:RadioButtonList ID="rdoRootFolderMode" runat="server" OnSelectedIndexChanged="rdoRootFolderMode_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboRootFolder" runat="server" OnSelectedIndexChanged="cboRootFolder_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:TextBox ID="txtRootFolder" runat="server" /></div>
  <div class="dlRow"><asp:ImageButton ID="cmdRootFolderEnable" runat="server" OnClick="cmdRootFolderEnable_Click" /></div>
  <div class="dlRow"><dnn:Label ID="plSecureFiles" runat="server" ControlName="chxSecureFiles" resourcekey="plSecureFiles" /> <asp:CheckBox ID="chxSecureFiles" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plBigUploads" runat="server" ControlName="chxBigUploads" resourcekey="plBigUploads" /> <asp:CheckBox ID="chxBigUploads" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plEnableWebDav" runat="server" ControlName="chxEnableWebDav" resourcekey="plEnableWebDav" /> <asp:CheckBox ID="chxEnableWebDav" runat="server" /></div>
  <div class="dlRow"><asp:ImageButton ID="cmdEnableWebDavCheck" runat="server" OnClick="cmdEnableWebDavCheck_Click" /></div>
  <div class="dlRow"><asp:Label ID="lblEnableWebDavCheck" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plAllowedExtensionsAdd" runat="server" ControlName="rblExtensions" resourcekey="plAllowedExtensionsAdd" /> <asp:RadioButtonList ID="rblExtensions" runat="server" OnSelectedIndexChanged="rblExtensions_SelectedIndexChanged" AutoPostBack="true" RepeatDirection="Horizontal"><asp:ListItem Value="All">All</asp:ListItem><asp:ListItem Value="Selected">Selected</asp:ListItem></asp:RadioButtonList></div>
  <asp:Panel ID="pnAllowedExtensions" runat="server">
  <div class="dlRow"><asp:Label ID="lbExtensionsDisabled" runat="server" resourcekey="lbExtensionsDisabled" /></div>
  <div class="dlRow"><asp:Label ID="lbExtensionsEnabled" runat="server" resourcekey="lbExtensionsEnabled" /></div>
  <div class="dlRow"><asp:ListBox ID="lstDisabledExtensionsList" runat="server" SelectionMode="Multiple" Rows="8" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsAllowAll" runat="server" CommandName="AllowAll" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsAllowSelected" runat="server" CommandName="AllowSelected" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsBlockSelected" runat="server" CommandName="BlockSelected" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsBlockAll" runat="server" CommandName="BlockAll" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ListBox ID="lstAllowedExtensionsList" runat="server" SelectionMode="Multiple" Rows="8" /></div>
  <div class="dlRow"><asp:Label ID="lblAllowedExtensionsMessage" runat="server" /></div>
  </asp:Panel>
  <div class="dlRow"><dnn:Label ID="plConfirmDownload" runat="server" ControlName="chxConfirmDownload" resourcekey="plConfirmDownload" /> <asp:CheckBox ID="chxConfirmDownload" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plDisplayMedia" runat="server" ControlName="chxDisplayMedia" resourcekey="plDisplayMedia" /> <asp:CheckBox ID="chxDisplayMedia" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plBoxSize" runat="server" ControlName="ddlBoxSize" resourcekey="plBoxSize" /> <asp:DropDownList ID="ddlBoxSize" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plVersioningEnabled" runat="server" ControlName="chxVersioningEnabled" resourcekey="plVersioningEnabled" /> <asp:CheckBox ID="chxVersioningEnabled" runat="server" OnCheckedChanged="chxVersioningEnabled_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><dnn:Label ID="plVersioningMaxNumber" runat="server" ControlName="txtVersioningMaxNumber" resourcekey="plVersioningMaxNumber" /> <asp:TextBox ID="txtVersioningMaxNumber" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plDORVATORSearchEnabled" runat="server" ControlName="chxDORVATORSearchEnabled" resourcekey="plDORVATORSearchEnabled" /> <asp:CheckBox ID="chxDORVATORSearchEnabled" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plStatsLogDays" runat="server" ControlName="txtStatsLogDays" resourcekey="plStatsLogDays" /> <asp:TextBox ID="txtStatsLogDays" runat="server" /></div>
  <div class="dlRow"><dnn:Label ID="plModuleStyle" runat="server" ControlName="ddlModuleStyle" resourcekey="plModuleStyle" /> <asp:DropDownList ID="ddlModuleStyle" runat="server" DataTextField="name" DataValueField="value" /></div>
</div>
