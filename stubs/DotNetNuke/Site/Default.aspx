<%@ Page Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Framework.DefaultPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Site</title>
    <link rel="stylesheet" type="text/css" href="/Portals/_default/Skins/Plain/skin.css" />
    <asp:PlaceHolder ID="CSS" runat="server" />
</head>
<body>
    <form id="Form" runat="server" enctype="multipart/form-data">
        <asp:PlaceHolder ID="SkinPlaceHolder" runat="server" />
    </form>
</body>
</html>
