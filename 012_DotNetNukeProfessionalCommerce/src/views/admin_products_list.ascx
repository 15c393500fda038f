<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_products_list" %>
<div class="apList" id="apList-products"><input type="text" id="apSearch-products" /> <a href="#" onclick="return apListLoad('products');">Search</a>
<table class="apListTable"><tbody id="apListBody-products"></tbody></table></div>
<script type="text/javascript">apListLoad('products');</script>
