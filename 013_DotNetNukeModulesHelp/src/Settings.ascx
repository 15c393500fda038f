<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Help.Settings" %>
Category module: <asp:DropDownList ID="cboModuleID" runat="server" />
