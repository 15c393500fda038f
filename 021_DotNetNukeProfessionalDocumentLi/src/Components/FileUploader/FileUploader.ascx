<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.FileUploader" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="nu" Namespace="DotNetNuke.Professional.Brettle.Web.NeatUpload" Assembly="DotNetNuke.Professional.Brettle.Web.NeatUpload" %>
<div id="tbFileUpload" class="dlUpload">
  <div class="dlRow"><asp:Label ID="DocumentFile" runat="server" CssClass="SubHead" /> <asp:Label ID="DocumentFileHelp" runat="server" CssClass="Help" />
    <input type="file" id="fileUpload" runat="server" /><nu:InputFile ID="bigFileUpload" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentUnzip" runat="server" CssClass="SubHead" /> <asp:Label ID="DocumentUnzipHelp" runat="server" CssClass="Help" /> <asp:CheckBox ID="chxDocumentUnzip" runat="server" /></div>
  <div class="dlRow"><asp:Label ID="DocumentOverwrite" runat="server" CssClass="SubHead" /> <asp:Label ID="DocumentOverwriteHelp" runat="server" CssClass="Help" /> <asp:CheckBox ID="chxDocumentOverwrite" runat="server" /></div>
  <div id="progressBarItem" runat="server" class="dlRow"><asp:Label ID="UploadProgress" runat="server" CssClass="SubHead" /> <asp:Label ID="UploadProgressHelp" runat="server" CssClass="Help" /> <nu:ProgressBar ID="progressBarId" runat="server" /></div>
  <div class="dlRow"><dnn:CommandButton ID="cmdUpload" runat="server" /> <dnn:CommandButton ID="cmdCancel" runat="server" /></div>
</div>
