<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_paypal" %>
<p class="apPayPal">Sending you to PayPal&hellip;</p>
