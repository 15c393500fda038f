<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibrarySettings" %>
<div class="dlSettings">
  <div class="dlRow"><asp:Panel ID="pnError" runat="server" Visible="false"><asp:Label ID="lblError" runat="server" CssClass="NormalRed" /></asp:Panel></div>
  <div class="dlRow"><asp:DropDownList ID="cboMode" runat="server" OnSelectedIndexChanged="cboMode_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxModeToggle" runat="server" OnCheckedChanged="chxModeToggle_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboRestrictFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboRestrictCategory" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboTreeStyle" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxHideTree" runat="server" OnCheckedChanged="chxHideTree_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxHorizontalScroll" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayNavigation" runat="server" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboItemsPerPage" runat="server" /></div>
  <div class="dlRow"><asp:DropDownList ID="ddlGridLayout" runat="server" DataTextField="name" DataValueField="value" /></div>
  <div class="dlRow"><asp:TextBox ID="txtThumbnailBackColor" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblSortBy" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDisplay" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblSortByAsc" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblSortByDesc" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDisplayLength" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentNameAsc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentNameDesc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><asp:TextBox ID="txtDisplayLength" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayDocumentIcon" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayDocumentDescription" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayDocumentSize" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentSizeAsc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentSizeDesc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayDocumentUploaded" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentUploadedAsc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentUploadedDesc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayDocumentModified" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentModifiedAsc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><input type="radio" id="rdoSortByDocumentModifiedDesc" name="dlSortBy" runat="server" /></div>
  <div class="dlRow"><asp:ImageButton ID="cmdRootFolderSync" runat="server" OnClick="cmdRootFolderSync_Click" /></div>
  <div class="dlRow"><asp:HyperLink ID="lnkRootFolderSyncLog" runat="server" /></div>
  <div class="dlRow"><asp:RadioButtonList ID="rdoRootFolderMode" runat="server" OnSelectedIndexChanged="rdoRootFolderMode_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:DropDownList ID="cboRootFolder" runat="server" OnSelectedIndexChanged="cboRootFolder_SelectedIndexChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:TextBox ID="txtRootFolder" runat="server" /></div>
  <div class="dlRow"><asp:ImageButton ID="cmdRootFolderEnable" runat="server" OnClick="cmdRootFolderEnable_Click" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxSecureFiles" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxBigUploads" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxEnableWebDav" runat="server" /></div>
  <div class="dlRow"><asp:ImageButton ID="cmdEnableWebDavCheck" runat="server" OnClick="cmdEnableWebDavCheck_Click" /></div>
  <div class="dlRow"><asp:Label ID="lblEnableWebDavCheck" runat="server" /></div>
  <div class="dlRow"><asp:RadioButtonList ID="rblExtensions" runat="server" OnSelectedIndexChanged="rblExtensions_SelectedIndexChanged" AutoPostBack="true" RepeatDirection="Horizontal"><asp:ListItem Value="All">All</asp:ListItem><asp:ListItem Value="Selected">Selected</asp:ListItem></asp:RadioButtonList></div>
  <asp:Panel ID="pnAllowedExtensions" runat="server">
  <div class="dlRow"><asp:Label ID="lbExtensionsDisabled" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lbExtensionsEnabled" runat="server" /></div>
  <div class="dlRow"><asp:ListBox ID="lstDisabledExtensionsList" runat="server" SelectionMode="Multiple" Rows="8" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsAllowAll" runat="server" CommandName="AllowAll" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsAllowSelected" runat="server" CommandName="AllowSelected" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsBlockSelected" runat="server" CommandName="BlockSelected" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ImageButton ID="btnExtensionsBlockAll" runat="server" CommandName="BlockAll" OnClick="btnExtensionsMove_Click" /></div>
  <div class="dlRow"><asp:ListBox ID="lstAllowedExtensionsList" runat="server" SelectionMode="Multiple" Rows="8" /></div>
  <div class="dlRow"><asp:Label ID="lblAllowedExtensionsMessage" runat="server" /></div>
  </asp:Panel>
  <div class="dlRow"><asp:CheckBox ID="chxConfirmDownload" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDisplayMedia" runat="server" /></div>
  <div class="dlRow"><asp:DropDownList ID="ddlBoxSize" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxVersioningEnabled" runat="server" OnCheckedChanged="chxVersioningEnabled_CheckedChanged" AutoPostBack="true" /></div>
  <div class="dlRow"><asp:TextBox ID="txtVersioningMaxNumber" runat="server" /></div>
  <div class="dlRow"><asp:CheckBox ID="chxDORVATORSearchEnabled" runat="server" /></div>
  <div class="dlRow"><asp:TextBox ID="txtStatsLogDays" runat="server" /></div>
  <div class="dlRow"><asp:DropDownList ID="ddlModuleStyle" runat="server" DataTextField="name" DataValueField="value" /></div>
</div>
