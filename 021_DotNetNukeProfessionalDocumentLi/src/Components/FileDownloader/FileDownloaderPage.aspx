<%@ Page Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.FileDownloaderPage" %>
<%@ Register TagPrefix="dl" TagName="FileDownloader" Src="FileDownloader.ascx" %>
<html>
<head runat="server"><title>Download</title><asp:PlaceHolder ID="CSS" runat="server" /></head>
<body class="dlDownloader">
<form id="Form" runat="server">
  <div class="Head"><asp:Label ID="lblTitleDownload" runat="server" /></div>
  <div class="Normal"><asp:Label ID="lblDownload" runat="server" /></div>
  <dl:FileDownloader ID="dlFileDownloader" runat="server" />
  <asp:HyperLink ID="lnkClose" runat="server" NavigateUrl="javascript:window.close()" CssClass="CommandButton" />
</form>
</body>
</html>
