<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_product_list" %>
<%@ Register TagPrefix="ap" Namespace="DotNetNuke.Professional.Commerce.Controls" Assembly="DotNetNuke.Professional.Commerce" %>
<div class="apProductList"><ap:ProductRepeater ID="rptProducts" runat="server" /></div>
<p class="apCartLink"><a href="<%= NavigateUrl(TabId, "", new string[] { "apv=cart" }) %>">Cart</a></p>
