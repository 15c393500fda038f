<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_discounts_edit" %>
<%@ Import Namespace="DotNetNuke.Professional.Commerce.Utilities" %>
<asp:Literal ID="litScripts" runat="server" />
<div class="apDiscountEdit" id="apDiscountEdit">
<input type="hidden" name="DiscountId" value="<%= Discount.DiscountId %>" />
<label>Code <input type="text" name="DiscountCode" value="<%= HttpUtility.HtmlAttributeEncode(Discount.DiscountCode) %>" /></label>
<label>Description <input type="text" name="Description" value="<%= HttpUtility.HtmlAttributeEncode(Discount.Description) %>" /></label>
<label>Amount (<%= formatSample %>) <input type="text" name="DiscountAmount" value="<%= Format.FormatMoney(Discount.DiscountAmount, Settings.Currency, false) %>" /></label>
<label>Percent <input type="text" name="DiscountPercent" value="<%= Discount.DiscountPercent %>" /></label>
<label>Starts <input type="text" name="StartDate" value="<%= Discount.StartDate.Year > 1900 ? Discount.StartDate.ToShortDateString() : "" %>" /></label> <label>Ends <input type="text" name="EndDate" value="<%= Discount.EndDate.Year < 9999 ? Discount.EndDate.ToShortDateString() : "" %>" /></label>
<label><input type="checkbox" name="Active" value="true"<%= Discount.Active ? " checked=\"checked\"" : "" %> /> Active</label>
<label><input type="checkbox" name="DiscountCodeRequired" value="true"<%= Discount.DiscountCodeRequired ? " checked=\"checked\"" : "" %> /> Code required</label>
<a href="#" onclick="return apDiscountSave();">Save</a> <span id="apDiscountMsg"></span>
<h4>Restrictions</h4>
<label>Product <select name="productid"><%= products %></select></label>
<label>Role <select name="roleid"><%= roles %></select></label>
<label>Bought from <input type="text" name="qualstart" /></label> <label>until <input type="text" name="qualend" /></label>
<a href="#" onclick="return apRestrict(1);">Product</a> <a href="#" onclick="return apRestrict(2);">Required product</a> <a href="#" onclick="return apRestrict(3);">Required role</a>
<ul id="apRestrictions"></ul>
<script type="text/javascript">apRestrictList(discount.DiscountId > 0 ? restricts : []);</script>
</div>
