<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Help.HelpEdit" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
    <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" Columns="60" />
        <asp:RequiredFieldValidator ID="valTitle" runat="server" ControlToValidate="txtTitle" ErrorMessage="Title is required." Display="Dynamic" /></td></tr>
    <tr><td>Short description</td><td><dnn:TextEditor ID="teShortDescription" runat="server" />
        <asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="teShortDescription" ErrorMessage="Short description is required." Display="Dynamic" /></td></tr>
    <tr><td>Description</td><td><dnn:TextEditor ID="teDescription" runat="server" />
        <asp:RequiredFieldValidator ID="valDescription" runat="server" ControlToValidate="teDescription" ErrorMessage="Description is required." Display="Dynamic" /></td></tr>
    <tr><td>Key words</td><td><asp:TextBox ID="txtKeyWords" runat="server" Columns="60" /></td></tr>
    <tr><td>Categories</td><td><dnn:DorvatorTree ID="DORVATORTree1" runat="server" /></td></tr>
</table>
<asp:Label ID="lblErrorMessage" runat="server" CssClass="NormalRed" EnableViewState="false" />
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" Text="Update" />
    <asp:LinkButton ID="cmdCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <asp:LinkButton ID="cmdDelete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
</p>
