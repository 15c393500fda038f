<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_properties" %>
<div class="apProperties">
<input type="hidden" name="approp" value="true" />
<%= sOutput %>
<input type="submit" value="Continue" class="apButton" />
</div>
<script type="text/javascript">var formdefs = window.formdefs || {}; <%= sScripts %></script>
