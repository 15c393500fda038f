<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.UploadDocument" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<div id="divUploadDocument" runat="server" class="dlPane" style="display:none">
<Anthem:Panel ID="pnlDL" runat="server">
  <div class="Head"><asp:Label ID="lblTitleFileUpload" runat="server" /> <asp:Label ID="lblTitleModerate" runat="server" CssClass="NormalRed" /></div>
  <table id="tbFileUplaod" width="100%"><tr><td>
  <Anthem:PlaceHolder ID="plhIFrame" runat="server"><iframe id="ifFileUpload" runat="server" frameborder="0" width="100%" height="220" scrolling="auto"></iframe></Anthem:PlaceHolder>
  </td></tr></table>
</Anthem:Panel>
</div>
