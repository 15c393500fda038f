<%@ Control Language="C#" AutoEventWireup="false" Inherits="IxraNo.Providers.Navigation.MenuTemplate" %>
<div class="menuTemplateError">This menu cannot be shown.</div>
