<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.PortalGroups.Views.PortalGroupListView" %>
<%@ Register TagPrefix="dnn" Assembly="DotNetNuke" Namespace="DotNetNuke.Web.UI.WebControls" %>
<%@ Register TagPrefix="telerik" Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" %>
<div id="noPortalGroupsMessage" runat="server" class="dnnFormMessage">There are no portal groups.</div>
<dnn:DorvatorGrid ID="groupsGrid" runat="server">
    <MasterTableView DataKeyNames="PortalGroupId">
        <Columns>
            <telerik:GridTemplateColumn UniqueName="EditItem">
                <ItemTemplate><asp:HyperLink ID="editLink" runat="server" Text="Edit" /></ItemTemplate>
            </telerik:GridTemplateColumn>
            <telerik:GridBoundColumn DataField="PortalGroupName" HeaderText="Name" />
            <telerik:GridBoundColumn DataField="PortalGroupDescription" HeaderText="Description" />
            <telerik:GridBoundColumn DataField="AuthenticationDomain" HeaderText="Authentication Domain" />
        </Columns>
    </MasterTableView>
</dnn:DorvatorGrid>
<div id="buttonRow" runat="server" class="dnnActions"><asp:HyperLink ID="createButton" runat="server" Text="Create New Group" /></div>
<div id="notEnoughPortalsMessage" runat="server" class="dnnFormMessage">A group needs at least two portals that are in no group.</div>
