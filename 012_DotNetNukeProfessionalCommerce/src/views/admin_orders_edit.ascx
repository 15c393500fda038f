<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_orders_edit" %>
<div class="apOrderEdit" id="apOrderEdit" data-order="<%= OrderId %>">
<script type="text/javascript">var order = <%= Order %>;</script>
<label>Status <select name="OrderStatus"><%= OrderStatuses %></select></label>
<label>Source <select name="Source"><%= OrderSources %></select></label>
<label>Sales rep <select name="SalesRepId"><%= SalesReps %></select></label>
<label>Add product <select name="ProductId"><%= Products %></select></label> <input type="text" name="Qty" value="1" size="3" />
<label>Price <input type="text" name="Price" size="8" /></label> <label>Note <input type="text" name="Note" /></label> <input type="hidden" name="OrderDetailsId" value="" />
<a href="#" onclick="return apOrderAddItem();">Add</a> <a href="#" onclick="return apOrderSave();">Save</a>
<a href="#" onclick="return apOrderActions();">Post order actions</a> <a href="#" onclick="return apOrderDelete();">Delete</a>
<table class="apOrderItems"><tbody id="apOrderItems"></tbody></table>
<script type="text/javascript">apOrderLoad();</script>
<h4>Log</h4><table class="apPostLog"><asp:Repeater ID="rptPostLog" runat="server"><ItemTemplate>
<tr><td><%# Eval("DateCreated") %></td><td><%# Eval("ActionName") %></td><td><%# GetStatus(Convert.ToInt32(Eval("Status"))) %></td><td><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("Note"))) %></td></tr>
</ItemTemplate></asp:Repeater></table>
</div>
