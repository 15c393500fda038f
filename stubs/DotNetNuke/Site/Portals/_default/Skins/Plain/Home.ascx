<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.Skins.Skin" %>
<%@ Register TagPrefix="dnn" TagName="MENU" Src="~/Admin/Skins/DNNJDMenu.ascx" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.Skins.Controls" Assembly="DotNetNuke" %>
<div class="skin">
    <div class="header"><asp:PlaceHolder ID="UserPane" runat="server" /></div>
    <div class="nav"><dnn:Nav ID="dnnNav" runat="server" /></div>
    <div class="menu"><dnn:MENU ID="dnnMENU" runat="server" separator="" displaychild="true" /></div>
    <asp:PlaceHolder ID="MessagePane" runat="server" />
    <div id="ContentPane" runat="server" class="ContentPane"></div>
</div>
