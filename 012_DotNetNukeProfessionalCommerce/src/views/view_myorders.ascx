<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_myorders" %>
<table class="apMyOrders"><tr><th>Order</th><th>Date</th><th>Total</th><th>Paid</th></tr>
<asp:Repeater ID="rptMyOrders" runat="server"><ItemTemplate>
<tr><td class="apInvoice"><%# Eval("InvoiceNumber") %></td><td><%# Eval("PurchaseDate") %></td><td><%# FormatMoney(Convert.ToDecimal(Eval("GrandTotal"))) %></td><td><%# Convert.ToBoolean(Eval("IsPaid")) ? "Yes" : "No" %></td></tr>
</ItemTemplate></asp:Repeater></table>
