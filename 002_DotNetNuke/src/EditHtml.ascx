<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.HtmlPro.EditHtml" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<div class="dnnForm dnnEditHtml">
    <div id="ehContent" runat="server">
        <dnn:TextEditor ID="txtContent" runat="server" />
    </div>
    <div id="divSubmittedContent" runat="server" visible="false">
        <asp:Literal ID="litCurrentContentPreview" runat="server" />
    </div>
    <div class="dnnMasterContent"><asp:PlaceHolder ID="placeMasterContent" runat="server" /></div>
    <ul id="divSaveActions" runat="server" class="dnnActions">
        <li><asp:LinkButton ID="cmdClose" runat="server" CssClass="dnnPrimaryAction" resourcekey="cmdClose" /></li>
    </ul>
</div>
<asp:PlaceHolder ID="editHtmlScript" runat="server"><script type="text/javascript">
    window.dorvator = window.dorvator || {};
    window.dorvator.editHtml = {
        contentEditorId: '<%= ContentEditorId %>', basicContentEditorId: '<%= BasicContentEditorId %>', richContentEditorId: '<%= RichContentEditorId %>',
        warningUnSavedChanges: '<%= HttpUtility.JavaScriptStringEncode(WarningUnSavedChangesText) %>', returnUrl: '<%= HttpUtility.JavaScriptStringEncode(ReturnURL) %>',
        showMasterContent: <%= ShowMasterContent ? "true" : "false" %>,
        onCloseButtonClick: function () { window.onbeforeunload = null; }
    };
</script></asp:PlaceHolder>
