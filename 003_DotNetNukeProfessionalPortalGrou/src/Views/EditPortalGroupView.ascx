<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.PortalGroups.Views.EditPortalGroupView" %>
<%@ Register TagPrefix="dnn" Assembly="DotNetNuke" Namespace="DotNetNuke.Web.UI.WebControls" %>
<%@ Register TagPrefix="dnnui" Assembly="DotNetNuke" Namespace="DotNetNuke.UI.WebControls" %>
<div class="dnnForm">
    <div id="addPortalGroupMessage" runat="server" class="dnnFormMessage">Choose the master portal and a name for the new group.</div>
    <div><label>Name</label> <asp:TextBox ID="nameTextBox" runat="server" /></div>
    <div><label>Description</label> <asp:TextBox ID="descriptionTextBox" runat="server" /></div>
    <div><label>Master Portal</label> <asp:Label ID="masterPortal" runat="server" /><asp:DropDownList ID="availablePortalsList" runat="server" DataValueField="PortalID" DataTextField="PortalName" /></div>
    <div id="domainRow" runat="server"><label>Authentication Domain</label> <asp:TextBox ID="domainTextBox" runat="server" /></div>
    <div id="memberPortalsRow" runat="server">
        <label>Member Portals</label>
        <div id="noPortals" runat="server">No portal is available to add.</div>
        <dnnui:DualListBox ID="portalsDualListBox" runat="server" DataValueField="PortalID" DataTextField="PortalName" />
        <div><label>Copy Users</label> <asp:CheckBox ID="copyUsers" runat="server" /></div>
    </div>
    <dnn:DorvatorProgressManager ID="progressManager" runat="server" />
    <dnn:DorvatorProgressArea ID="managePortalProgressArea" runat="server" />
    <ul class="dnnActions">
        <li><asp:LinkButton ID="createButton" runat="server" Text="Create" /></li>
        <li><asp:LinkButton ID="updateButton" runat="server" Text="Update" /></li>
        <li><asp:LinkButton ID="deleteButton" runat="server" Text="Delete" CausesValidation="false" /></li>
        <li><asp:HyperLink ID="cancelHyperLink" runat="server" Text="Cancel" /></li>
    </ul>
</div>
