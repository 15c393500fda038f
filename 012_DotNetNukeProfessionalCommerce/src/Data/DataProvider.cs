// The store's data provider base: the abstract operations that SqlDataProvider implements, and the
// provider instance the controllers call through DataProvider.Instance().
using System;
using System.Data;
using DotNetNuke.Professional.Commerce.Files;

namespace DotNetNuke.Professional.Commerce.Data
{
	/// <summary>
	/// Every operation here is abstract, so callers depend only on these signatures. Returned
	/// readers are turned into objects by the callers, as FileController does with CBO.FillObject
	/// and CBO.FillCollection.
	/// </summary>
	public abstract class DataProvider
	{
		/// <summary>
		/// Holds the single provider created on first use; only Instance sets it, so it stays for
		/// the life of the application domain.
		/// </summary>
		private static DataProvider _provider;

		/// <summary>
		/// The first call creates a SqlDataProvider, and every later call hands back that same
		/// object. The concrete provider is therefore fixed in code here.
		/// </summary>
		public static DataProvider Instance()
		{
			if (_provider == null)
			{
				_provider = new SqlDataProvider();
			}
			return _provider;
		}

		/// <summary>
		/// User lookups: a text search within one portal, and a user's stored addresses by user id.
		/// </summary>
		public abstract IDataReader Users_Search(int PortalId, string Search);
		public abstract IDataReader Users_Addresses(int UserId);
		/// <summary>
		/// The short CartSave takes only the cart's identity: cart id, shopper guid, portal and
		/// user. The long one also carries both addresses, the order guid and the cart-level
		/// discount with its id. Both return an int.
		/// </summary>
		public abstract int CartSave(int CartId, Guid ShopperId, int PortalId, int UserId);
		public abstract int CartSave(int CartId, Guid ShopperId, int PortalId, int UserId, string BillingAddress, string ShippingAddress, System.Guid OrderId, decimal Discount, int DiscountId);
		/// <summary>
		/// Cart-level changes are keyed by cart id and portal, while item-level changes below are
		/// keyed by the order item's guid alone.
		/// </summary>
		public abstract void CartUpdateDate(int CartId, int PortalId);
		public abstract void CartUpdateDiscount(int CartId, int PortalId, decimal Discount, int DiscountId);
		public abstract void CartItemUpdateDiscount(System.Guid OrderItemId, decimal SubTotal, decimal Discount, int DiscountId);
		public abstract void CartUpdateOrderItemData(System.Guid OrderItemId, string Properties);
		/// <summary>
		/// Quantity and discount go in the same call, so the item's discount has to be passed again
		/// whenever its quantity changes.
		/// </summary>
		public abstract void CartQuantityChange(Guid OrderItemId, int QTY, decimal Discount);
		public abstract void CartDeleteItem(Guid OrderItemId);
		/// <summary>
		/// A cart is read by its id together with the portal, as in CartUpdateDate.
		/// </summary>
		public abstract IDataReader CartGet(int CartId, int PortalId);
		/// <summary>
		/// The product's whole state goes in one call, so every field must be supplied on each
		/// save, not only the changed ones; the product is identified by its guid within a portal
		/// and module.
		/// </summary>
		public abstract void Product_Save(Guid ProductId, int PortalId, int ModuleId, int ProductGroupId, string ProductSKU, string ProductName, string ProductDescription, decimal Price, decimal Cost, decimal Retail, bool Active, string AddToRoles, int SendEmailTemplate, string CustomAction, bool Taxable, decimal ShipFee, int ProductType, bool RequireShipAddress, bool Visible, string AllowedRoles, string Instructions, bool InstructionsEnabled, string ProductDetailPage, int RecLength, string RecInterval, int RecOccurances);
		/// <summary>
		/// The two flags widen the list to all products and to deleted ones.
		/// </summary>
		public abstract IDataReader Product_List(int PortalId, int ModuleId, bool ShowAll, bool ShowDeleted);
		/// <summary>
		/// Products can be fetched either by guid or by SKU string, both within a portal and
		/// module.
		/// </summary>
		public abstract System.Data.IDataReader Product_Get(int PortalId, int ModuleId, System.Guid ProductId);
		public abstract System.Data.IDataReader Product_Get(int PortalId, int ModuleId, string ProductSku);
		/// <summary>
		/// Deletion and sorting flags are ints rather than bools here (PermDelete, SortDirection,
		/// and DeleteProducts for groups).
		/// </summary>
		public abstract void Product_Delete(int PortalId, int ModuleId, Guid ProductId, int PermDelete);
		public abstract void Product_ChangeSort(int PortalId, int ModuleId, Guid ProductId, int SortDirection);
		public abstract IDataReader Product_Performance(int PortalId, int ModuleId, Guid ProductId);
		/// <summary>
		/// Product groups use int ids, unlike products, and ProductGroup_Save returns one.
		/// </summary>
		public abstract int ProductGroup_Save(int ProductGroupId, int PortalId, int ModuleId, string GroupName);
		public abstract IDataReader ProductGroup_List(int PortalId, int ModuleId);
		public abstract IDataReader ProductGroup_Get(int PortalId, int ModuleId, int ProductGroupId);
		public abstract void ProductGroup_Delete(int PortalId, int ModuleId, int ProductGroupId, int DeleteProducts);
		public abstract void ProductGroup_ChangeSort(int ModuleId, int ProductGroupId, int SortDirection);
		/// <summary>
		/// A temporary order line records the product's SKU and name beside its guid, along with
		/// the price, sub total and discount.
		/// </summary>
		public abstract void OrderTemp_Add(string SessionId, int UserId, Guid ProductId, int Qty, decimal Price, decimal SubTotal, decimal Discount, int DiscountId, string Note, Guid ShopperId, string ProductSku, string ProductName);
		public abstract void OrderTemp_Delete(string SessionId);
		public abstract IDataReader OrderTemp_List(Guid SessionId);
		/// <summary>
		/// GrandTotal is a parameter of its own beside its parts (sub total, tax, discount, misc,
		/// shipping), so the caller supplies the total. The call returns the order's guid.
		/// </summary>
		public abstract Guid Order_Save(Guid OrderId, string InvoiceNumber, int ModuleId, int PortalId, int UserId, DateTime PurchaseDate, string PaymentMethod, string PaymentRef, string PaymentCustom1, string PaymentCustom2, decimal SubTotal, decimal Tax, decimal Disc, decimal Misc, decimal Shipping, decimal GrandTotal, string OrderNote, int OrderStatus, string CustomerName, string Source, int SalesRepId, DateTime DatePaid, bool IsPaid, int CustomerId, int DiscountId, string ShippingAddress, string BillingAddress, bool IsDeleted);
		/// <summary>
		/// Takes the shopper guid, the user and the target order guid together.
		/// </summary>
		public abstract void Order_MoveDetails(Guid ShopperId, int UserId, System.Guid OrderId);
		/// <summary>
		/// Admin lists page by PageIndex and PageSize with a sort column and direction;
		/// Orders_Search and Discount_Search below page by RowIndex and MaxRows instead.
		/// </summary>
		public abstract IDataReader Orders_List(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, string Search, int Status);
		public abstract IDataReader Orders_ListByCustomer(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, int CustomerId, int Status);
		public abstract IDataReader Orders_Get(int ModuleId, int PortalId, System.Guid OrderId);
		/// <summary>
		/// Lookup by invoice number also takes the user id, alongside module and portal.
		/// </summary>
		public abstract IDataReader Orders_GetByInvoice(int ModuleId, int PortalId, string OrderNumber, int UserId);
		public abstract void Orders_Delete(int PortalId, int ModuleId, Guid OrderId);
		public abstract IDataReader OrderDetails_List(Guid OrderId);
		public abstract IDataReader OrderDetails_ListByProductIdForUser(int PortalId, Guid ProductId, int UserId);
		public abstract IDataReader OrderDetails_Get(Guid OrderDetailsId, Guid OrderId);
		public abstract void OrderDetails_Delete(Guid OrderId, Guid OrderDetailsId);
		/// <summary>
		/// Saving an order line returns its guid; orderData is a free string beside the numeric
		/// fields.
		/// </summary>
		public abstract Guid OrderDetails_Save(Guid OrderId, Guid OrderDetailsId, Guid ProductId, decimal Price, int QTY, decimal Disc, decimal Misc, decimal SubTotal, string Note, string orderData);
		public abstract IDataReader OrderStatus_List(int PortalId, int ModuleId);
		public abstract IDataReader OrderStatus_Get(int PortalId, int OrderStatusId);
		public abstract void OrderStatus_Delete(int PortalId, int OrderStatusId);
		public abstract int OrderStatus_Save(int PortalId, int ModuleId, int OrderStatusId, string DisplayText);
		/// <summary>
		/// Each log entry ties an action name, a status and a note to both the order and the
		/// shopper.
		/// </summary>
		public abstract void OrderLog_Save(System.Guid OrderId, System.Guid ShopperId, string ActionName, int Status, string Note);
		public abstract IDataReader OrderLog_List(Guid OrderId);
		/// <summary>
		/// Counts a user's orders of one product inside a date window, the same kind of window that
		/// Discount_AddReqProduct takes for each required product.
		/// </summary>
		public abstract int Orders_GetHistoryCount(int UserId, Guid ProductId, DateTime QualStartDate, DateTime QualEndDate);
		public abstract IDataReader Orders_Search(int PortalId, int RowIndex, int MaxRows, string SortColumn, string SortDirection, string Query, int PaidOnly);
		/// <summary>
		/// A discount carries both a fixed amount and a percent, per-user and total usage limits,
		/// the running usage count, and an optional code with a flag for whether the code is
		/// required.
		/// </summary>
		public abstract int Discount_Save(int DiscountId, int PortalId, int ModuleId, DateTime StartDate, DateTime EndDate, string Description, decimal DiscountAmount, decimal DiscountPercent, int UserMaxUsage, int TotalMaxUsage, int TotalUsageCount, bool Active, int Restriction, string DiscountCode, bool DiscountCodeRequired);
		public abstract int Discount_UserUsageCount(int UserId, int DiscountId);
		public abstract IDataReader Discount_Get(int DiscountId, int PortalId, int ModuleId);
		public abstract IDataReader Discount_List ( int PortalId, int ModuleId, int PageIndex, int PageSize, string Sort, string SortColumn, string Search);
		public abstract IDataReader Discount_ListReqProducts(int DiscountId);
		public abstract IDataReader Discount_ListProducts(int DiscountId);
		public abstract void Discount_DeleteReqProduct(int DiscountId, int RestrictId);
		public abstract void Discount_AddReqProduct(int DiscountId, Guid ProductId, DateTime QualifyStartDate, DateTime QualifyEndDate);
		public abstract void Discount_Delete(int DiscountId, int PortalId, int ModuleId);
		/// <summary>
		/// Finds a discount from a product, a user and a code together.
		/// </summary>
		public abstract IDataReader Discount_FindDiscount(Guid ProductId, int UserId, string DiscountCode);
		public abstract void Discount_AddProduct(int DiscountId, Guid ProductId, int PortalId, int ModuleId);
		public abstract void Discount_DeleteProduct(int DiscountId, Guid ProductId);
		public abstract IDataReader Discount_GetByCode(string DiscountCode, int PortalId, int ModuleId);
		/// <summary>
		/// Takes only the discount id.
		/// </summary>
		public abstract void Discount_UpdateUsage(int DiscountId);
		/// <summary>
		/// Required roles are added and removed by role id, in the same way that required products
		/// are handled by product guid.
		/// </summary>
		public abstract IDataReader Discount_ListReqRoles(int DiscountId);
		public abstract void Discount_DeleteReqRoles(int DiscountId, int RoleId);
		public abstract void Discount_AddReqRoles(int DiscountId, int RoleId);
		public abstract IDataReader Discount_Search(int PortalId, int RowIndex, int MaxRows, string SortColumn, string SortDirection, string Query, bool ActiveOnly);
		public abstract IDataReader Discount_ForProduct(int PortalId, Guid ProductId);
		/// <summary>
		/// Custom property definitions are grouped by an object type and an owner key string within
		/// a portal.
		/// </summary>
		public abstract IDataReader ListProperties(int PortalId, int ObjectType, string ObjectOwnerKey);
		public abstract IDataReader GetProperties(int PropertyDefId, int PortalId);
		public abstract int SaveProperty(int PropertyDefId, int ObjectType, string ObjectOwnerKey, int PortalId, string PropertyName, string DataType, bool IsRequired, string ValidationExpression, int SortPriority, string DefaultValue, bool IsEnabled);
		/// <summary>
		/// Takes the same grouping as ListProperties: portal, object type and owner key.
		/// </summary>
		public abstract void SortRebuild(int PortalId, int ObjectType, string ObjectOwnerKey);
		public abstract void DeleteProperty(int PortalId, int PropertyDefId);
		/// <summary>
		/// A tax rate is saved with an identifier and a qualifier string. Rates are then looked up
		/// from the four address parts: city, state, postal code and country.
		/// </summary>
		public abstract int Tax_Save(int TaxItemId, int PortalId, int ModuleId, int TaxIdentifier, string TaxQualifier, decimal TaxRate);
		public abstract IDataReader Tax_List(int PortalId, int ModuleId);
		public abstract IDataReader Tax_Get(int PortalId, int TaxItemId);
		public abstract void Tax_Delete(int PortalId, int TaxItemId);
		public abstract IDataReader Tax_GetRates(int PortalId, int ModuleId, string City, string State, string PostalCode, string Country);
		/// <summary>
		/// Every dashboard query takes only a PortalId; none of them is narrowed by module through
		/// its parameters.
		/// </summary>
		public abstract IDataReader Dash_RecentCustomers(int PortalId);
		public abstract IDataReader Dash_RecentOrders(int PortalId);
		public abstract IDataReader Dash_QuickSummary(int PortalId);
		public abstract IDataReader Dash_PendingOrders(int PortalId);
		public abstract IDataReader Dash_SalesByMonth(int PortalId);
		public abstract IDataReader Dash_MonthBestProducts(int PortalId);
		/// <summary>
		/// Mail templates carry a type, a system flag, a title, a subject and the body text.
		/// </summary>
		public abstract int Templates_Save(int TemplateId, int PortalId, int ModuleId, int TemplateType, bool IsSystem, string Title, string Subject, string Template);
		public abstract IDataReader Templates_Get(int TemplateId, int PortalId, int ModuleId);
		public abstract IDataReader Templates_List(int PortalId, int ModuleId);
		public abstract void Templates_Delete(int TemplateId, int PortalId, int ModuleId);
		/// <summary>
		/// Takes the whole FileInfo and returns the file's guid, which FileController.FileSave
		/// passes straight back.
		/// </summary>
		public abstract Guid FileSave(FileInfo fi);
		public abstract IDataReader FileGet(Guid FileId);
		/// <summary>
		/// Download lookup takes the user as well as the file.
		/// </summary>
		public abstract IDataReader FileGetForDownload(Guid FileId, int UserId);
		/// <summary>
		/// FileAddToProduct returns a Guid, and both FileGetByKey and FilesSaveLog take a Guid
		/// FileProductKey.
		/// </summary>
		public abstract IDataReader FileGetByKey(Guid FileProductKey);
		public abstract IDataReader FilesListByProduct(Guid ProductId);
		public abstract IDataReader FilesListForUser(int UserId);
		/// <summary>
		/// Order-based file lists also take the user id, by invoice number or by order line.
		/// </summary>
		public abstract IDataReader FilesListByOrder(string InvoiceNumber, int UserId);
		public abstract IDataReader FilesListByOrderDetail(Guid OrderDetailsId, int UserId);
		public abstract void FilesDelete(Guid FileId);
		public abstract void FilesSaveLog(Guid FileId, Guid FileProductKey, int UserId, string IpAddress, string UserAgent, string Referrer);
		public abstract Guid FileAddToProduct(Guid FileId, Guid ProductId, DateTime PurchaseDate);
		/// <summary>
		/// Takes SQL text and returns a reader over its result.
		/// </summary>
		public abstract IDataReader ExecuteSQL(string sql);
		/// <summary>
		/// Settings are name/value strings per portal and module; Settings_Get returns a single
		/// value as a string.
		/// </summary>
		public abstract IDataReader Settings_List(int PortalId, int ModuleId);
		public abstract string Settings_Get(int PortalId, int ModuleId, string SettingName);
		public abstract void Settings_Delete(int PortalId, int ModuleId, string SettingName);
		public abstract void Settings_Save(int PortalId, int ModuleId, string SettingName, string SettingValue);
	}
}
