<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.admin_dashboard" %>
<div class="apDashboard">
<h3>Quick summary</h3><div class="apQuickStats"><asp:Literal ID="litQuickStats" runat="server" /></div>
<h3>Recent purchases</h3><div class="apRecentSales"><asp:Literal ID="litRecentSales" runat="server" /></div>
<h3>Recent customers</h3><div class="apRecentCustomers"><asp:Literal ID="litRecentCustomers" runat="server" /></div>
<h3>Pending orders</h3><div class="apPendingOrders"><asp:Literal ID="litPendingOrders" runat="server" /></div>
<h3>Best products this month</h3><div class="apTopProducts"><asp:Literal ID="litTopProducts" runat="server" /></div>
</div>
