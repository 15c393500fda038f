<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.ControlPanel" %>
<%@ Register TagPrefix="ap" Namespace="DotNetNuke.Professional.Commerce.Controls" Assembly="DotNetNuke.Professional.Commerce" %>
<div class="apControlPanel">
<div class="apMenu"><%= MenuItems %></div>
<div id="apCPView"><asp:PlaceHolder ID="plhControlPanel" runat="server" /></div>
<ap:Callback ID="cbShell" runat="server" />
<div class="apFooter"><asp:Label ID="lblProd" runat="server" /><asp:Label ID="lblCopy" runat="server" /></div>
</div>
