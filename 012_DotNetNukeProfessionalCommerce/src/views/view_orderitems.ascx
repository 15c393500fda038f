<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_orderitems" %>
<table class="apCart">
<tr><th>Product</th><th>Qty</th><th>Price</th><th>Sub-total</th><th></th></tr>
<asp:Repeater ID="rptOrder" runat="server"><ItemTemplate>
<tr class="apCartItem" data-item="<%# Container.DataItem is System.Data.IDataRecord ? ((System.Data.IDataRecord)Container.DataItem)["OrderItemId"] : "" %>" data-sku="<%# Eval("ProductSKU") %>">
<td class="apName"><%# HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(Eval("ProductName")))) %><%# GetOrderData(Convert.ToString(Eval("ProductSKU")), Container.DataItem is System.Data.IDataRecord ? Convert.ToString(((System.Data.IDataRecord)Container.DataItem)["OrderData"]) : ((DotNetNuke.Professional.Commerce.OrderDetailsInfo)Container.DataItem).OrderItemData.OuterXml) %></td>
<td class="apQty"><a href="#" onclick="return cartQty(this, -1);">-</a> <span><%# Eval("Qty") %></span> <a href="#" onclick="return cartQty(this, 1);">+</a></td>
<td class="apPrice"><%# FormatMoney(Convert.ToDecimal(Eval("Price"))) %></td>
<td class="apSubTotal"><%# FormatMoney(Convert.ToDecimal(Eval("SubTotal"))) %></td>
<td><a href="#" onclick="return cartDelete(this);">Delete</a></td>
</tr>
</ItemTemplate></asp:Repeater>
</table>
<div class="apTotals" id="apTotals"></div>
<div class="apDiscountCode"><input type="text" id="apdisc" /> <a href="#" onclick="return cartDiscount();">Apply</a> <span id="apdiscmsg" data-invalid="[RESX:InvalidCode]"></span></div>
<p><a href="<%= ProductsUrl %>">Continue shopping</a> <a class="apCheckout" href="<%= CheckOutUrl %>">Checkout</a></p>
<script type="text/javascript">cartRefresh();</script>
