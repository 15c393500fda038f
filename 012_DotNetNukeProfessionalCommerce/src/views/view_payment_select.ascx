<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_payment_select" %>
<div class="apPayment">
<table class="apCart"><tr><th>Product</th><th>Qty</th><th>Sub-total</th></tr>
<asp:Repeater ID="rptOrder" runat="server"><ItemTemplate>
<tr><td><%# HttpUtility.HtmlEncode(HttpUtility.UrlDecode(Convert.ToString(Eval("ProductName")))) %></td><td><%# Eval("Qty") %></td><td><%# FormatMoney(Convert.ToDecimal(Eval("SubTotal"))) %></td></tr>
</ItemTemplate></asp:Repeater></table>
<div class="apTotals">
<div>Sub-total: <span class="apSubTotal"><%= sSubTotal %></span></div>
<div>Tax: <span class="apTax"><%= sTax %></span></div>
<div>Shipping: <span class="apShipping"><%= sShipping %></span></div>
<div>Discount: <span class="apDisc"><%= sDiscount %></span> <%= errDisc %></div>
<div>Total: <span class="apGrandTotal"><%= sGrandTotal %></span></div>
</div>
<p class="apError"><asp:Literal ID="litResponse" runat="server" /></p>
<div class="apPayMethods"><input type="hidden" name="appay" id="appay" value="<%= DefaultPaymentOption %>" />
<select id="appay_Method" onchange="paySelect(this.value)"><%= PayMethods %></select></div>
<div data-paypanel="CC" style="<%= DefaultPaymentOption == "CC" ? "" : "display:none" %>">
<asp:Literal ID="litCCImages" runat="server" />
<label>Card number <input type="text" name="appay_CardNumber" /></label>
<label>Expires <select name="appay_ExpMonth"><% for (int m = 1; m <= 12; m++) { %><option value="<%= m %>"><%= m %></option><% } %></select>
<select name="appay_ExpYear"><%= ExpYears %></select></label> <asp:Literal ID="reqExpLiteral" runat="server" />
<label>Security code <input type="text" name="appay_CCV" /></label>
</div>
<div data-paypanel="PO" style="<%= DefaultPaymentOption == "PO" ? "" : "display:none" %>">
<label>Purchase order <input type="text" name="txtPurchaseOrder" /></label> <asp:Label ID="lblPORequired" runat="server" />
</div>
<label>Notes <textarea name="txtNotes" rows="3" cols="40"></textarea></label>
<input type="submit" value="Place order" class="apButton" />
</div>
<script type="text/javascript">var apPayList = document.getElementById('appay_Method'); if (apPayList.options.length > 0) { paySelect(apPayList.value); }</script>
