<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.Commerce.View" %>
<div class="dorvatorCart"><asp:PlaceHolder ID="plhContent" runat="server" /></div>
