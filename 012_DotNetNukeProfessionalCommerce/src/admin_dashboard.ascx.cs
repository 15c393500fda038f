/*
 * Builds the control panel dashboard as five HTML fragments, one for each literal. Page_Load calls
 * one builder per panel. Each builder runs its own DataProvider query for the current portal,
 * appends a table row per reader row to a StringBuilder, and closes the reader. Header and message
 * text is written as [RESX:key] tokens rather than translated strings. The panels share no state,
 * so their order in Page_Load only sets the order in which the queries run.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Professional.Commerce
{
	public class admin_dashboard : CommerceControlPanelBase
	{
		#region " Private Members "		
		
		protected System.Web.UI.WebControls.Literal litRecentSales;
		protected System.Web.UI.WebControls.Literal litRecentCustomers;
		protected System.Web.UI.WebControls.Literal litTopProducts;
		protected System.Web.UI.WebControls.Literal litQuickStats;
		protected System.Web.UI.WebControls.Literal litPendingOrders;
		
		#endregion
		
		#region " Page Events "
		protected void Page_Load(object sender, EventArgs e)
		{
			// Each literal's Text is replaced with a freshly built table on every load, postbacks
			// included.
			litRecentSales.Text = GetRecentSales();
			litRecentCustomers.Text = GetRecentCustomers();
			litQuickStats.Text = GetQuickStats();
			litPendingOrders.Text = GetPendingOrders();
			litTopProducts.Text = GetTopProducts();
		}
		#endregion
       
		#region " Private Methods "
		
		/// <summary>
		/// Recent orders panel: each row shows the purchase date, the URL-decoded product name, the
		/// formatted grand total and a details link. The link passes OrderId and the
		/// admin_orders_edit view name to the client-side LoadView call.
		/// </summary>
		private string GetRecentSales()
		{
			System.Text.StringBuilder sb = new System.Text.StringBuilder();	
			int Count = 0;
			// then Content
			sb.Append("<table class=\"dashInner\" cellpadding=\"2\" width=\"100%\">");
			sb.Append("<tr><td class=\"dashHD\">[RESX:Date]</td><td class=\"dashHD\">[RESX:Product]</td><td align=\"right\" class=\"dashHD\">[RESX:GrandTotal]</td><td></td></tr>");
			
			IDataReader dr = Data.DataProvider.Instance().Dash_RecentOrders(PortalId);
			
			while (dr.Read()) {
				sb.Append("<tr>");
				sb.Append("<td class=\"dashRow\">" + FormatDateTime(Convert.ToDateTime(dr["PurchaseDate"]), true) + "</td>");
				sb.Append("<td class=\"dashRow\">" + HttpUtility.UrlDecode(dr["ProductName"].ToString(), Encoding.Default) + "</td>");
				sb.Append("<td align=\"right\" class=\"dashRow\">" + FormatMoney(Convert.ToDecimal(dr["GrandTotal"])) + "</td>");
				sb.Append("<td class=\"dashRow\" align=\"right\"><a href=\"javascript:void(0);\" onclick=\"LoadView('admin_orders_edit','" + dr["OrderId"].ToString() + "');\">details</a></td>");
				sb.Append("</tr>");
				Count++;
			}
			
			dr.Close();
			
			// Count only records whether any row was read; with zero rows, a single NoOrders
			// message row stands in for the data rows.
			if (Count == 0)
			{
				sb.Append("<tr><td colspan=\"3\" class=\"dashRow\">[RESX:NoOrders]</td></tr>");
			}
			
			sb.Append("</table>");
			
			return sb.ToString();
		}
		
		private string GetRecentCustomers()
        {
			System.Text.StringBuilder sb = new System.Text.StringBuilder();	
			int Count = 0;
			// then Content
			sb.Append("<table class=\"dashInner\" cellpadding=\"2\" width=\"100%\">");
			sb.Append("<tr><td class=\"dashHD\">[RESX:Date]</td><td class=\"dashHD\">[RESX:Name]</td><td class=\"dashHD\">[RESX:Email]</td><td></td></tr>");

			IDataReader dr = Data.DataProvider.Instance().Dash_RecentCustomers(PortalId);
			
			while (dr.Read()) {
				sb.Append("<tr>");
				sb.Append("<td class=\"dashRow\">" + FormatDateTime(Convert.ToDateTime(dr["CreatedOnDate"]), true) + "</td>");
				// The full name is URL-decoded first and then HTML-encoded, so a stored
				// John%20Smith displays as John Smith.
				sb.Append("<td class=\"dashRow\">" + HttpUtility.HtmlEncode(HttpUtility.UrlDecode(dr["FullName"].ToString(), Encoding.Default)) + "</td>");
				// The address is attribute-encoded inside href and text-encoded in the link body,
				// because the two contexts need different escaping.
				sb.Append("<td class=\"dashRow\"><a href=\"mailto:" + HttpUtility.HtmlAttributeEncode(dr["Email"].ToString()) + "\">" + HttpUtility.HtmlEncode(dr["Email"].ToString()) + "</a></td>");
				sb.Append("<td class=\"dashRow\" align=\"right\"><a href=\"javascript:void(0);\" onclick=\"LoadView('admin_customers_view','" + dr["UserId"].ToString() + "');\">details</a></td>");
				sb.Append("</tr>");
				Count++;
			}
			
			dr.Close();
			
			if (Count == 0)
			{
				sb.Append("<tr><td colspan=\"3\" class=\"dashRow\">[RESX:NoCustomers]</td></tr>");
			}
			
			sb.Append("</table>");
			return sb.ToString();
        }
		
		/// <summary>
		/// Each summary row read adds four label and amount rows for the day, month, quarter and
		/// year totals. If the query returns no row, the table is empty.
		/// </summary>
		private string GetQuickStats()
        {
			System.Text.StringBuilder sb = new System.Text.StringBuilder();	
			
			sb.Append("<table class=\"dashInner\" cellpadding=\"2\" width=\"100%\">");
			IDataReader dr = Data.DataProvider.Instance().Dash_QuickSummary(PortalId);
			
			while (dr.Read()) {
				sb.Append("<tr><td class=\"dashRow\">[RESX:Today]</td><td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["DayTotal"])) + "</td></tr>");
				sb.Append("<tr><td class=\"dashRow\">[RESX:Month]</td><td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["MonthTotal"])) + "</td></tr>");
				sb.Append("<tr><td class=\"dashRow\">[RESX:Quarter]</td><td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["QuarterTotal"])) + "</td></tr>");
				sb.Append("<tr><td class=\"dashRow\">[RESX:Year]</td><td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["YearTotal"])) + "</td></tr>");
			}
			
			dr.Close();
			
			sb.Append("</table>");
			return sb.ToString();
		}
		
		private string GetPendingOrders()
        {
			System.Text.StringBuilder sb = new System.Text.StringBuilder();	
			// The fixed 215px height with overflow:auto makes a long pending list scroll inside
			// the panel instead of stretching the dashboard.
			sb.Append("<div class=\"dashinner\" style=\"height:215px;overflow:auto;\">");
			sb.Append("<table cellpadding=\"2\" width=\"100%\">");
            sb.Append("<tr><td class=\"dashHD\">[RESX:OrderNumber]</td><td class=\"dashHD\" align=\"center\">[RESX:DaysPending]</td><td align=\"right\" class=\"dashHD\">[RESX:GrandTotal]</td></tr>");				
			IDataReader dr = Data.DataProvider.Instance().Dash_PendingOrders(PortalId);
			
			// This panel has no empty-state row, so when no orders are pending only the header row
			// is shown.
			while (dr.Read()) {
				sb.Append("<tr><td class=\"dashRow\">" + dr["InvoiceNumber"].ToString() + "</td><td class=\"dashRow\" align=\"center\">" + dr["DaysPending"].ToString() + "</td><td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["GrandTotal"])) + "</td></tr>");  
			}
			
			dr.Close();
            
			sb.Append("</table></div>");
			return sb.ToString();
		}
		
		/// <summary>
		/// Best sellers from Dash_MonthBestProducts, showing the URL-decoded name, units sold and
		/// TotalAmount for each product.
		/// </summary>
		private string GetTopProducts() {
			System.Text.StringBuilder sb = new System.Text.StringBuilder();	
			int Count = 0;
			// then Content
			sb.Append("<table class=\"dashInner\" cellpadding=\"2\" width=\"100%\">");
			sb.Append("<tr><td class=\"dashHD\">[RESX:Product]</td><td class=\"dashHD\" align=\"center\">[RESX:UnitsSold]</td><td class=\"dashHD\" align=\"right\">[RESX:GrandTotal]</td></tr>");
			
			IDataReader dr = Data.DataProvider.Instance().Dash_MonthBestProducts(PortalId);
			
			while (dr.Read()) {
				sb.Append("<tr>");
				sb.Append("<td class=\"dashRow\">" + HttpUtility.UrlDecode(dr["ProductName"].ToString(), Encoding.Default) + "</td>");
				sb.Append("<td class=\"dashRow\" align=\"center\">" + dr["UnitsSold"].ToString() + "</td>");
				sb.Append("<td class=\"dashRow\" align=\"right\">" + FormatMoney(Convert.ToDecimal(dr["TotalAmount"])) + "</td>");
				sb.Append("</tr>");
				Count++;
			}
			
			dr.Close();
			
			if (Count == 0)
			{
				// Unlike the orders and customers panels, the empty-state row here carries no
				// message text.
				sb.Append("<tr><td colspan=\"3\" class=\"dashRow\"></td></tr>");
			}
			sb.Append("</table>");
			return sb.ToString();
		}
		
		#endregion
	}
}
