<%@ Page Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.FileUploaderPage" %>
<%@ Register TagPrefix="dl" TagName="FileUploader" Src="FileUploader.ascx" %>
<html>
<head runat="server"><title>Upload</title><asp:PlaceHolder ID="CSS" runat="server" /></head>
<body class="dlUploader">
<form id="Form" runat="server" enctype="multipart/form-data">
  <dl:FileUploader ID="dlFileUploader" runat="server" OnFileUploaderExecuted="FileUploader_FileUploaderExecuted" />
</form>
</body>
</html>
