<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.EditDocument" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<div id="divEditDocument" runat="server" class="dlPane" style="display:none">
<Anthem:Panel ID="pnlDL" runat="server">
  <div class="dlRow"><asp:Label ID="lblTitleFileEdition" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblTitleModerate" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentNameHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:TextBox ID="txtDocumentName" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentFolder" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentFolderHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:DropDownList ID="cboDocumentFolder" runat="server" DataTextField="FolderName" DataValueField="FolderId" /></div>
  <div class="dlRow"><asp:Label ID="DocumentCategories" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentCategoriesHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:CheckedListBox ID="clbDocumentCategories" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDescription" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDescriptionHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:TextBox ID="txtDocumentDescription" runat="server" TextMode="MultiLine" Rows="5" Columns="50" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDateExpiration" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentDateExpirationHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:Calendar ID="calDocumentDateExpiration" runat="server" OnVisibleMonthChanged="calDocumentDateExpiration_VisibleMonthChanged" OnSelectionChanged="calDocumentDateExpiration_SelectionChanged" /></div>
  <div class="dlRow"><Anthem:LinkButton ID="cmdClearExpirationDate" runat="server" OnClick="cmdClearExpirationDate_Click" /></div>
  <div class="dlRow"><Anthem:Label ID="lblExpirationDateCleared" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentUploaded" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentUploadedHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocDateUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrNmUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrFlNmUp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentModified" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentModifiedHelp" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocDateMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrNmMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="lblDocUsrFlNmMod" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentVersions" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentVersionsHelp" runat="server" /></div>
  <div class="dlRow"><Anthem:ImageButton ID="cmdDocVerView" runat="server" OnClick="cmdDocVerView_Click" /></div>
  <div class="dlRow"><Anthem:ImageButton ID="cmdDocVerAdd" runat="server" OnClick="cmdDocVerAdd_Click" /></div>
  <div class="dlRow"><Anthem:LinkButton ID="cmdUpdate" runat="server" OnClick="cmdUpdate_Click" /></div>
  <div class="dlRow"><Anthem:LinkButton ID="cmdCancel" runat="server" OnClick="cmdCancel_Click" /></div>
  <div class="dlRow"><Anthem:LinkButton ID="cmdDelete" runat="server" OnClick="cmdDelete_Click" /></div>
</Anthem:Panel>
</div>
