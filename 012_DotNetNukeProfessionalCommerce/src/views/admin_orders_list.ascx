<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_orders_list" %>
<div class="apList" id="apList-orders"><input type="text" id="apSearch-orders" /> <a href="#" onclick="return apListLoad('orders');">Search</a>
<table class="apListTable"><tbody id="apListBody-orders"></tbody></table></div>
<script type="text/javascript">apListLoad('orders');</script>
