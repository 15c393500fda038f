<%@ Page Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.PayPalIPN" %>
<html><body><form id="form1" runat="server"></form></body></html>
