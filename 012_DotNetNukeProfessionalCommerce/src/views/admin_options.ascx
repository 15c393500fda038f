<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_settings" %>
<h3 class="apFirstRun">Welcome to your new store: check its settings.</h3>
<!-- #include file="admin_settings.inc" -->
