<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_customers_view" %>
<div class="apCustomer">
<% if (Customer != null) { %>
<h3 class="apCustomerName"><%= HttpUtility.HtmlEncode(Customer.DisplayName) %> (<%= HttpUtility.HtmlEncode(Customer.Username) %>)</h3>
<p><%= HttpUtility.HtmlEncode(Customer.Email) %> &middot; member since <%= MemberSince %></p>
<% } %>
<h4>Roles</h4><ul class="apRoles"><asp:Repeater ID="rptRoles" runat="server"><ItemTemplate><li><%# Eval("RoleName") %></li></ItemTemplate></asp:Repeater></ul>
<h4>Orders</h4><table class="apOrders"><asp:Repeater ID="rptOrders" runat="server"><ItemTemplate>
<tr><td class="apInvoice"><a href="#" onclick="return LoadView('admin_orders_edit', '<%# Eval("OrderId") %>');"><%# Eval("InvoiceNumber") %></a></td><td><%# FormatDate(Convert.ToString(Eval("PurchaseDate"))) %></td><td><%# FormatMoney(Convert.ToDecimal(Eval("GrandTotal"))) %></td></tr>
</ItemTemplate></asp:Repeater></table>
</div>
