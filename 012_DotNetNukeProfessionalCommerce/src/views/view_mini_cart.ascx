<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_mini_cart" %>
<%@ Import Namespace="DotNetNuke.Professional.Commerce.Utilities" %>
<div class="apMiniCart"><a href="<%= NavigateUrl(TabId, "", new string[] { "apv=cart" }) %>">Cart:
<span class="apMiniCount"><%= new DotNetNuke.Professional.Commerce.OrderTempController().OrderTemp_List(ShopperId).Count %></span> items,
<span class="apMiniTotal"><%= FormatMoney(OrderUtils.GetSubTotal(ShopperId)) %></span></a></div>
