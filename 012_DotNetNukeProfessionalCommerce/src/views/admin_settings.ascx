<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_settings" %>
<!-- #include file="admin_settings.inc" -->
