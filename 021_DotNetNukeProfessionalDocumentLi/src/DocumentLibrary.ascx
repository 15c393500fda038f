<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.DocumentLibrary" %>
<%@ Register TagPrefix="dl" TagName="EditCategory" Src="clsEditCategory.ascx" %>
<%@ Register TagPrefix="dl" TagName="EditDocument" Src="EditDocument.ascx" %>
<%@ Register TagPrefix="dl" TagName="UploadDocument" Src="UploadDocument.ascx" %>
<%@ Register TagPrefix="dl" TagName="EditDocumentVersion" Src="EditDocumentVersion.ascx" %>
<table class="dlDocumentLibrary" width="100%"><tr>
  <td class="dlTreePane" valign="top">
    <asp:Literal ID="litFolderTree" runat="server" />
    <asp:Literal ID="litCategoryTree" runat="server" />
  </td>
  <td class="dlDetailPane" valign="top">
    <div id="dlStatus" class="NormalRed"></div>
    <asp:PlaceHolder ID="plhGrid" runat="server" />
    <asp:Panel ID="pnlPanes" runat="server">
      <dl:EditCategory ID="ctlEditCategory" runat="server" />
      <dl:EditDocument ID="ctlEditDocument" runat="server" />
      <dl:UploadDocument ID="ctlUploadDocument" runat="server" />
      <dl:EditDocumentVersion ID="ctlEditDocumentVersion" runat="server" />
    </asp:Panel>
  </td>
</tr></table>
