<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_products_edit" %>
<%@ Import Namespace="DotNetNuke.Professional.Commerce.Utilities" %>
<asp:Literal ID="litScripts" runat="server" />
<div class="apProductEdit" id="apProductEdit">
<input type="hidden" name="ProductId" value="<%= sProductId %>" />
<label>SKU <input type="text" name="ProductSKU" value="<%= HttpUtility.HtmlAttributeEncode(Product.ProductSKU) %>" /></label>
<label>Name <input type="text" name="ProductName" value="<%= HttpUtility.HtmlAttributeEncode(Product.ProductName) %>" /></label>
<label>Description <textarea name="ProductDescription" rows="4" cols="50"><%= HttpUtility.HtmlEncode(Product.ProductDescription) %></textarea></label>
<label>Price (<%= formatSample %>) <input type="text" name="Price" value="<%= Format.FormatMoney(Product.Price, Settings.Currency, false) %>" /></label>
<label>Group <select name="ProductGroupId"><%= ProductGroups.Replace("value=\"" + Product.ProductGroupId + "\">", "value=\"" + Product.ProductGroupId + "\" selected=\"selected\">") %></select></label>
<label>Receipt mail <select name="SendEmailTemplate"><%= EmailTemplates.Replace("value=\"" + Product.SendEmailTemplate + "\">", "value=\"" + Product.SendEmailTemplate + "\" selected=\"selected\">") %></select></label>
<label>Custom action <input type="text" name="CustomAction" value="<%= HttpUtility.HtmlAttributeEncode(Product.CustomAction) %>" /></label>
<label><input type="checkbox" name="Taxable" value="true"<%= Product.Taxable ? " checked=\"checked\"" : "" %> /> Taxable</label>
<label>Shipping fee <input type="text" name="ShipFee" value="<%= Format.FormatMoney(Product.ShipFee, Settings.Currency, false) %>" /></label>
<label><input type="checkbox" name="Active" value="true"<%= Product.Active ? " checked=\"checked\"" : "" %> /> Active</label>
<label><input type="checkbox" name="Visible" value="true"<%= Product.Visible ? " checked=\"checked\"" : "" %> /> Visible</label>
<label>After purchase <textarea name="PostOrderInstructions" rows="3" cols="50"><%= HttpUtility.HtmlEncode(Uri.UnescapeDataString(Product.PostOrderInstructions ?? string.Empty)) %></textarea></label>
<label><input type="checkbox" name="InstructionsEnabled" value="true"<%= Product.InstructionsEnabled ? " checked=\"checked\"" : "" %> /> Show instructions</label>
<a href="#" onclick="return apProductSave();"><img src="<%= AddIcon %>" alt="" /> Save</a> <span id="apProductMsg" data-refused="[RESX:Product:Error:NotSaved]"></span>
<% if (SupportsARB) { %><p>The payment gateway takes recurring payments.</p><% } %>
</div>
