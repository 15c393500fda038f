<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.FileDownloader" %>
<asp:Button ID="btnDownload" runat="server" CssClass="CommandButton" OnClick="btnDownload_Click" />
