<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.IntegrityChecker.Integrity" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<div class="dnnForm dnnIntegrityChecker">
    <asp:MultiView ID="trustedMultiView" runat="server">
        <asp:View ID="notTrustedView" runat="server">
            <div class="dnnFormMessage dnnFormValidationSummary"><asp:Label ID="errorTextLabel" runat="server" /></div>
        </asp:View>
        <asp:View ID="trustedView" runat="server">
            <div class="dnnFormMessage dnnFormSuccess"><asp:Label ID="trustedTextLabel" runat="server" /></div>
            <div class="dnnFormItem">
                <dnn:Label ID="issuerLabel" runat="server" Text="Signed by" />
                <asp:Label ID="issuerTextLabel" runat="server" />
            </div>
            <div class="dnnFormItem">
                <dnn:Label ID="issuerLocationLabel" runat="server" Text="Signer location" />
                <asp:Label ID="issuerLocationTextLabel" runat="server" />
            </div>
        </asp:View>
    </asp:MultiView>
    <div id="divExpand" runat="server" visible="false">
        <h3><asp:Label ID="lblUnModified" runat="server" /></h3>
        <ul class="unmodifiedFiles">
            <asp:Repeater ID="unmodifiedFilesList" runat="server"><ItemTemplate><li><%# Eval("RelativePath") %></li></ItemTemplate></asp:Repeater>
        </ul>
        <h3><asp:Label ID="lblModified" runat="server" /></h3>
        <ul class="modifiedFiles">
            <asp:Repeater ID="modifiedFilesList" runat="server"><ItemTemplate><li><%# Eval("RelativePath") %></li></ItemTemplate></asp:Repeater>
        </ul>
        <h3><asp:Label ID="lblMissing" runat="server" /></h3>
        <ul class="missingFiles">
            <asp:Repeater ID="missingFilesList" runat="server"><ItemTemplate><li><%# Eval("RelativePath") %></li></ItemTemplate></asp:Repeater>
        </ul>
        <h3><asp:Label ID="lblNew" runat="server" /></h3>
        <ul class="newFiles">
            <asp:Repeater ID="newFileList" runat="server"><ItemTemplate><li><%# HttpUtility.HtmlEncode((string)Container.DataItem) %></li></ItemTemplate></asp:Repeater>
        </ul>
    </div>
</div>
