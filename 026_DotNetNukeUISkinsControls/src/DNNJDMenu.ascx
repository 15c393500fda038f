<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.UI.Skins.Controls.DNNJDMenu" %>
<asp:Literal ID="ltContent" runat="server" />
