<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_discounts_list" %>
<div class="apList" id="apList-discounts"><input type="text" id="apSearch-discounts" /> <a href="#" onclick="return apListLoad('discounts');">Search</a>
<table class="apListTable"><tbody id="apListBody-discounts"></tbody></table></div>
<script type="text/javascript">apListLoad('discounts');</script>
