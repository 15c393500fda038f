<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.HtmlPro.HtmlModule" %>
<div id="lblContent" runat="server" class="Normal dnnHtmlContent"></div>
<asp:Panel ID="InLineEditorScript" runat="server" Visible="false" CssClass="dnnInlineEditor">
    <script type="text/javascript">
        var htmlProInlineEditor = { moduleId: <%= ModuleId %>, tabId: <%= TabId %>, maxFileSize: <%= MaxFileSize %>, canUpload: <%= CanUpload ? "true" : "false" %> };
    </script>
</asp:Panel>
<asp:Panel ID="MakeMasterPagePanel" runat="server" Visible="false" CssClass="dnnMakeMasterPage">
    <a href="#" class="dnnPrimaryAction" onclick="return window.dorvator.htmlPro.makeMasterPage(<%= ModuleId %>, <%= TabId %>);"><%= LocalizeString("MakeMasterPage") %></a>
</asp:Panel>
