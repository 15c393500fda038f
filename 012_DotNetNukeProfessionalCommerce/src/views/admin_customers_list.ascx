<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_customers_list" %>
<div class="apList" id="apList-customers"><input type="text" id="apSearch-customers" /> <a href="#" onclick="return apListLoad('customers');">Search</a>
<table class="apListTable"><tbody id="apListBody-customers"></tbody></table></div>
<script type="text/javascript">apListLoad('customers');</script>
