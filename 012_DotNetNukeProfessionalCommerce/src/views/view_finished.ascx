<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_finished" %>
<div class="apFinished">
<% if (Order == null) { %><p class="apError">The order could not be found.</p><% } else { %>
<h3>Thank you. Order <span class="apInvoice"><%= Order.InvoiceNumber %></span></h3>
<p>Status: <span class="apPaid"><%= Order.IsPaid ? "Paid" : "Awaiting payment" %></span> (<%= Order.PaymentMethod %>)</p>
<% } %>
<table class="apCart"><tr><th>Product</th><th>Qty</th><th>Sub-total</th></tr>
<asp:Repeater ID="rptOrder" runat="server"><ItemTemplate>
<tr><td><%# HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(Eval("ProductName")))) %><%# GetOrderData(Convert.ToString(Eval("ProductSKU")), ((DotNetNuke.Professional.Commerce.OrderDetailsInfo)Container.DataItem).OrderItemData) %>
<div class="apInstructions"><%# ((DotNetNuke.Professional.Commerce.OrderDetailsInfo)Container.DataItem).ProductInfo == null ? "" : ParseSpecialInstructions(((DotNetNuke.Professional.Commerce.OrderDetailsInfo)Container.DataItem).ProductInfo.PostOrderInstructions, Convert.ToString(Eval("OrderDetailsId"))) %></div></td>
<td><%# Eval("Qty") %></td><td><%# FormatMoney(Convert.ToDecimal(Eval("SubTotal"))) %></td></tr>
</ItemTemplate></asp:Repeater></table>
<% if (Order != null) { %><p>Total: <span class="apGrandTotal"><%= FormatMoney(Order.GrandTotal) %></span></p><% } %>
</div>
