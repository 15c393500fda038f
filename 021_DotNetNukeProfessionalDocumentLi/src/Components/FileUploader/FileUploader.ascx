<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.FileUploader" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="nu" Namespace="DotNetNuke.Professional.Brettle.Web.NeatUpload" Assembly="DotNetNuke.Professional.Brettle.Web.NeatUpload" %>
<table id="tbFileUpload" class="dlUpload">
  <tr><td class="SubHead"><asp:Label ID="DocumentFile" runat="server" /><br /><asp:Label ID="DocumentFileHelp" runat="server" CssClass="Help" /></td>
      <td><input type="file" id="fileUpload" runat="server" /><nu:InputFile ID="bigFileUpload" runat="server" /></td></tr>
  <tr><td class="SubHead"><asp:Label ID="DocumentUnzip" runat="server" /><br /><asp:Label ID="DocumentUnzipHelp" runat="server" CssClass="Help" /></td>
      <td><asp:CheckBox ID="chxDocumentUnzip" runat="server" /></td></tr>
  <tr><td class="SubHead"><asp:Label ID="DocumentOverwrite" runat="server" /><br /><asp:Label ID="DocumentOverwriteHelp" runat="server" CssClass="Help" /></td>
      <td><asp:CheckBox ID="chxDocumentOverwrite" runat="server" /></td></tr>
  <tr id="progressBarItem" runat="server"><td class="SubHead"><asp:Label ID="UploadProgress" runat="server" /><br /><asp:Label ID="UploadProgressHelp" runat="server" CssClass="Help" /></td>
      <td><nu:ProgressBar ID="progressBarId" runat="server" /></td></tr>
  <tr><td colspan="2"><dnn:CommandButton ID="cmdUpload" runat="server" /> <dnn:CommandButton ID="cmdCancel" runat="server" /></td></tr>
</table>
