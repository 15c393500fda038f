<%@ Page Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.UserPickerPage" %>
<%@ Register TagPrefix="dl" TagName="UserPicker" Src="UserPicker.ascx" %>
<html>
<head runat="server"><title>Users</title><asp:PlaceHolder ID="CSS" runat="server" /></head>
<body class="dlUserPicker">
<form id="Form" runat="server">
  <dl:UserPicker ID="dlUserPicker" runat="server" />
  <asp:HyperLink ID="lnkClose" runat="server" NavigateUrl="javascript:window.close()" CssClass="CommandButton" />
</form>
</body>
</html>
