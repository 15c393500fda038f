/*
 * Maps each overridden DataProvider call of the commerce module onto one SQL Server stored
 * procedure, or onto raw SQL text for ExecuteSQL. The constructor reads the default provider of
 * the "data" configuration section once. It takes the connection string from the site
 * configuration first and the provider attribute second, and gives the owner and qualifier their
 * separators. Each method except ExecuteSQL builds the procedure name as NamePrefix plus a fixed
 * suffix and passes connectionString and its arguments to SqlHelper. Readers go back to the caller
 * to consume and close, scalar saves go back converted to int or Guid, and the rest return
 * nothing.
 */
using DotNetNuke.Professional.Commerce.Files;
using System;
using System.Data;
using Microsoft.ApplicationBlocks.Data;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Framework.Providers;

namespace DotNetNuke.Professional.Commerce.Data
{
	/// <summary>
	/// Holds no state beyond the readonly values set in the constructor; each method hands
	/// SqlHelper the connection string, which builds its own connection and command for that call.
	/// </summary>
	public class SqlDataProvider : DataProvider
	{
		#region Private Members

	    /// <summary>
	    /// Section key passed to GetProviderConfiguration; the default provider of that section
	    /// supplies every attribute the constructor reads.
	    /// </summary>
	    private const string ProviderType = "data";
		/// <summary>
		/// Last segment of every procedure prefix, placed after owner and qualifier, so a suffix
		/// such as "Cart_Save" is sent as "Commerce_Cart_Save" when owner and qualifier are empty.
		/// </summary>
		private const string ModuleQualifier = "Commerce_";
		private readonly string _connectionString;
		private readonly string _providerPath;
		private readonly string _objectQualifier;
		private readonly string _databaseOwner;

		/// <summary>
		/// Field initializers run before the constructor body, so this configuration is already
		/// loaded when the constructor indexes its Providers table.
		/// </summary>
		private readonly ProviderConfiguration _providerConfiguration =
			ProviderConfiguration.GetProviderConfiguration(ProviderType);

		#endregion
		#region Constructors

		public SqlDataProvider()
		{
			// Read the configuration specific information for this provider
			var objProvider = (Provider)(_providerConfiguration.Providers[_providerConfiguration.DefaultProvider]);

            //  Read the attributes for this provider

            //  Get Connection string from web.config
            _connectionString = Config.GetConnectionString();

            // The site connection string takes precedence; the provider's own connectionString
            // attribute is used only when that value is null or empty.
            if (string.IsNullOrEmpty(_connectionString))
			{
                // Use connection string specified in provider
                _connectionString = objProvider.Attributes["connectionString"];
            }

            // Read as configured and only exposed through ProviderPath; no separator is added to
            // it.
            _providerPath = objProvider.Attributes["providerPath"];
			_objectQualifier = objProvider.Attributes["objectQualifier"];
		    // A null or empty qualifier stays as it is, so the prefix gets no qualifier segment at
		    // all.
		    if (!string.IsNullOrEmpty(_objectQualifier))
		    {
                // Ordinal check avoids culture rules; "shop" becomes "shop_" while "shop_" is left
                // unchanged, so the underscore is never doubled.
                if (!_objectQualifier.EndsWith("_", StringComparison.Ordinal))
                {
                    _objectQualifier += "_";
                }				
		    }

			_databaseOwner = objProvider.Attributes["databaseOwner"];
		    // Same rule as the qualifier but with a dot, so the owner becomes a schema prefix:
		    // "dbo" turns into "dbo." and "dbo." stays as it is.
		    if (!string.IsNullOrEmpty(_databaseOwner))
		    {
                if (!_databaseOwner.EndsWith(".", StringComparison.Ordinal))
                {
                    _databaseOwner += ".";
                }			    
		    }
			
		}
		#endregion
		#region Properties

	    /// <summary>
	    /// Every method below passes this value as SqlHelper's first argument; it holds whichever
	    /// of the two connection string sources the constructor settled on.
	    /// </summary>
	    public string connectionString
		{
			get
			{
				return _connectionString;
			}
		}
		public string ProviderPath
		{
			get
			{
				return _providerPath;
			}
		}
		/// <summary>
		/// Includes the trailing underscore added in the constructor when the configured value was
		/// non-empty.
		/// </summary>
		public string ObjectQualifier
		{
			get
			{
				return _objectQualifier;
			}
		}

		/// <summary>
		/// Includes the trailing dot added in the constructor, so code that joins names from it
		/// must not add another separator.
		/// </summary>
		public string DatabaseOwner
		{
			get
			{
				return _databaseOwner;
			}
		}
        /// <summary>
        /// Full procedure name prefix. For example, owner "dbo" and qualifier "dorvator" give
        /// "dbo.dorvator_Commerce_", and with neither set it is just "Commerce_".
        /// </summary>
        private string NamePrefix
        {
            // Rebuilt on each access from readonly fields, so it gives the same text for the life
            // of the instance; string concatenation treats a null part as empty.
            get
            {
                return DatabaseOwner + ObjectQualifier + ModuleQualifier;
            }
        }

        #endregion

		#region Private Methods

		/// <summary>
		/// Uses DotNetNuke's Null helper to send DBNull.Value, and so SQL NULL, when the field
		/// holds the platform's null marker; other values pass through unchanged. Order_Save routes
		/// DatePaid through it.
		/// </summary>
		private static object GetNull(object Field)
		{
			return Null.GetNull(Field, DBNull.Value);
		}
		#endregion

		#region Overrides

		#region "User Methods"

		/// <summary>
		/// SqlHelper looks up the procedure's parameters and assigns these values by position, not
		/// by name, so argument order here must match the procedure's declaration order. The
		/// returned reader keeps its connection open until the caller closes or disposes it.
		/// </summary>
		public override IDataReader Users_Search(int PortalId, string Search)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Users_Search",
                PortalId, Search);
		}

		/// <summary>
		/// The method name and the procedure name differ; the user id is the only argument and
		/// fills the procedure's first parameter.
		/// </summary>
		public override IDataReader Users_Addresses(int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString, NamePrefix + "Customers_GetAddresses", UserId);
		}

		#endregion

		#region "Cart"

        /// <summary>
        /// Delegates to the full overload with neutral values: empty address strings, Guid.Empty
        /// for the order, a zero discount and -1 as the discount id. Only the cart, shopper, portal
        /// and user identity are supplied by the caller.
        /// </summary>
        public override int CartSave(int CartId, Guid ShopperId, int PortalId, int UserId)
        {
            return CartSave(CartId, ShopperId, PortalId, UserId, string.Empty, string.Empty, Guid.Empty, 0M, -1);
        }

        /// <summary>
        /// Returns the procedure's scalar result as the cart id; Convert.ToInt32 turns a null
        /// result (no row) into 0 and throws InvalidCastException on DBNull. The nine arguments are
        /// bound by position, so reordering parameters here changes which column receives which
        /// value.
        /// </summary>
        public override int CartSave(int CartId, Guid ShopperId, int PortalId, int UserId, string BillingAddress, string ShippingAddress, System.Guid OrderId, decimal Discount, int DiscountId)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Cart_Save",
                CartId, ShopperId, PortalId, UserId, BillingAddress, ShippingAddress, OrderId, Discount, DiscountId));
		}

		/// <summary>
		/// Sends only the cart and portal ids; any date value is produced by the procedure itself,
		/// since none is passed from here.
		/// </summary>
		public override void CartUpdateDate(int CartId, int PortalId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Cart_UpdateDate",
                CartId, PortalId);
		}

		/// <summary>
		/// Discount amount and discount id travel together, so the procedure receives both in one
		/// call.
		/// </summary>
		public override void CartUpdateDiscount(int CartId, int PortalId, decimal Discount, int DiscountId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Cart_UpdateDiscount",
                CartId, PortalId, Discount, DiscountId);
		}

        /// <summary>
        /// SubTotal is passed ahead of Discount and DiscountId; this order must match the
        /// procedure's parameter positions.
        /// </summary>
        public override void CartItemUpdateDiscount(System.Guid OrderItemId, decimal SubTotal, decimal Discount, int DiscountId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Cart_UpdateCartItemDiscount",
                OrderItemId, SubTotal,Discount, DiscountId);
        }

        /// <summary>
        /// Properties is passed as a single string as the caller supplied it; no encoding or
        /// validation happens here.
        /// </summary>
        public override void CartUpdateOrderItemData(System.Guid OrderItemId, string Properties)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Cart_UpdateOrderData",
                OrderItemId, Properties);
        }

        /// <summary>
        /// Quantity and discount are sent in one call, so a quantity change also sets the discount
        /// value the caller passes.
        /// </summary>
        public override void CartQuantityChange(Guid OrderItemId, int QTY, decimal Discount)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderTemp_QtyUpdate",
                OrderItemId, QTY, Discount);
        }

        /// <summary>
        /// Removes one temporary item by its Guid; nothing is returned, so the caller gets no
        /// signal when no row matched.
        /// </summary>
        public override void CartDeleteItem(Guid OrderItemId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderTemp_DeleteItem",
                OrderItemId);
        }

        /// <summary>
        /// Reads one cart by id within a portal; the caller owns the reader and must close it to
        /// release the connection.
        /// </summary>
        public override IDataReader CartGet(int CartId, int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Cart_Get",
                CartId, PortalId);
		}

		#endregion

		#region "Product"

        /// <summary>
        /// A literal 0 sits between AllowedRoles and Instructions and fills a procedure parameter
        /// that callers cannot set; because binding is positional, removing it would shift
        /// Instructions and every later argument into the wrong parameter.
        /// </summary>
        public override void Product_Save(Guid ProductId, int PortalId, int ModuleId, int ProductGroupId, string ProductSKU, string ProductName, string ProductDescription, decimal Price, decimal Cost, decimal Retail, bool Active, string AddToRoles, int SendEmailTemplate, string CustomAction, bool Taxable, decimal ShipFee, int ProductType, bool RequireShipAddress, bool Visible, string AllowedRoles, string Instructions, bool InstructionsEnabled, string ProductDetailPage,
            int RecLength, string RecInterval, int RecOccurances)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Product_Save",
                ProductId, PortalId, ModuleId, ProductGroupId, ProductSKU, ProductName, ProductDescription, Price, Cost, Retail, Active, AddToRoles, SendEmailTemplate, CustomAction, Taxable, ShipFee, ProductType, RequireShipAddress, Visible, AllowedRoles, 0, Instructions, InstructionsEnabled, ProductDetailPage, 
                RecLength, RecInterval, RecOccurances);
        }

        /// <summary>
        /// The two booleans go through unchanged; filtering by ShowAll and ShowDeleted happens
        /// inside the procedure.
        /// </summary>
        public override IDataReader Product_List(int PortalId, int ModuleId, bool ShowAll, bool ShowDeleted)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Product_List",
                PortalId, ModuleId, ShowAll, ShowDeleted);
        }

		/// <summary>
		/// Both Product_Get overloads call the same procedure with four arguments: this one
		/// supplies the id and an empty SKU, the other Guid.Empty and the SKU, so the unused key
		/// arrives as a blank value.
		/// </summary>
		public override System.Data.IDataReader Product_Get(int PortalId, int ModuleId, System.Guid ProductId)
		{
			return SqlHelper.ExecuteReader(connectionString, 
				NamePrefix + "Product_Get",
				PortalId, ModuleId, ProductId, string.Empty);
		}
		/// <summary>
		/// Lookup by SKU; Guid.Empty fills the id slot so the positional parameter list stays the
		/// same as in the id overload.
		/// </summary>
		public override System.Data.IDataReader Product_Get(int PortalId, int ModuleId, string ProductSku)
		{
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Product_Get",
                PortalId, ModuleId, Guid.Empty, ProductSku);
		}

        /// <summary>
        /// PermDelete is an int, not a bool, and goes to the procedure unchanged; its meaning is
        /// decided there.
        /// </summary>
        public override void Product_Delete(int PortalId, int ModuleId, Guid ProductId, int PermDelete)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Product_Delete",
                PortalId, ModuleId, ProductId, PermDelete);
        }

        /// <summary>
        /// SortDirection is passed as an int without range checking; the procedure interprets it.
        /// </summary>
        public override void Product_ChangeSort(int PortalId, int ModuleId, Guid ProductId, int SortDirection)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Product_ChangeSort",
                PortalId, ModuleId, ProductId, SortDirection);
        }

		public override IDataReader Product_Performance(int PortalId, int ModuleId, Guid ProductId)
		{
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Product_Performance",
                PortalId, ModuleId, ProductId);
		}

		#endregion

		#region "Product Group"

		/// <summary>
		/// Returns the group id from the scalar result; a null result becomes 0 and a DBNull result
		/// throws.
		/// </summary>
		public override int ProductGroup_Save(int ProductGroupId, int PortalId, int ModuleId, string GroupName)
		{
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "ProductGroup_Save",
                ProductGroupId, PortalId, ModuleId, GroupName));
		}

		public override IDataReader ProductGroup_List(int PortalId, int ModuleId)
		{
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "ProductGroup_List",
                PortalId, ModuleId);
		}

		public override IDataReader ProductGroup_Get(int PortalId, int ModuleId, int ProductGroupId)
		{
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "ProductGroup_Get",
                PortalId, ModuleId, ProductGroupId);
		}

        /// <summary>
        /// DeleteProducts is passed as an int, so the procedure receives the caller's value as is.
        /// </summary>
        public override void ProductGroup_Delete(int PortalId, int ModuleId, int ProductGroupId, int DeleteProducts)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "ProductGroup_Delete",
                PortalId, ModuleId, ProductGroupId, DeleteProducts);
        }

        /// <summary>
        /// Unlike most methods here this one takes no PortalId; only module, group and direction
        /// are sent.
        /// </summary>
        public override void ProductGroup_ChangeSort(int ModuleId, int ProductGroupId, int SortDirection)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "ProductGroup_ChangeSort",
                ModuleId, ProductGroupId, SortDirection);
        }

		#endregion

		#region "OrderTemp"

		/// <summary>
		/// Twelve arguments bound by position; SessionId is a string here while OrderTemp_List
		/// takes a Guid, and SqlHelper passes each as given.
		/// </summary>
		public override void OrderTemp_Add(string SessionId, int UserId, Guid ProductId, int Qty, decimal Price, decimal SubTotal, decimal Discount, int DiscountId, string Note, Guid ShopperId, string ProductSku, string ProductName)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderTemp_Add",
                SessionId, UserId, ProductId, Qty, Price, SubTotal, Discount, DiscountId, Note, ShopperId, ProductSku, ProductName);
		}

        /// <summary>
        /// Deletes by the same string session key that OrderTemp_Add writes.
        /// </summary>
        public override void OrderTemp_Delete(string SessionId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderTemp_Delete",
                SessionId);
        }

        /// <summary>
        /// Takes the key as a Guid, unlike the string used by OrderTemp_Add and OrderTemp_Delete.
        /// </summary>
        public override IDataReader OrderTemp_List(Guid SessionId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderTemp_List",
                SessionId);
        }

		#endregion

		#region "Order"

        /// <summary>
        /// The (Guid) cast unboxes the scalar, so the procedure must return a uniqueidentifier; a
        /// null result throws NullReferenceException and DBNull throws InvalidCastException instead
        /// of yielding Guid.Empty. DatePaid alone goes through GetNull, so its null marker is
        /// stored as NULL.
        /// </summary>
        public override Guid Order_Save(Guid OrderId, string InvoiceNumber, int ModuleId, int PortalId, int UserId, DateTime PurchaseDate, string PaymentMethod, string PaymentRef, string PaymentCustom1, string PaymentCustom2, decimal SubTotal, decimal Tax, decimal Disc, decimal Misc, decimal Shipping, decimal GrandTotal, string OrderNote, int OrderStatus, string CustomerName, string Source, int SalesRepId, DateTime DatePaid, bool IsPaid, int CustomerId, int DiscountId, string ShippingAddress, string BillingAddress, bool IsDeleted)
        {
            return (Guid)SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Order_Save",
                OrderId, InvoiceNumber, ModuleId, PortalId, UserId, PurchaseDate, PaymentMethod, PaymentRef, PaymentCustom1, PaymentCustom2, SubTotal, Tax, Disc, Misc, Shipping, GrandTotal, OrderNote, OrderStatus, CustomerName, Source, SalesRepId, GetNull(DatePaid), IsPaid, CustomerId, DiscountId, ShippingAddress, BillingAddress, IsDeleted);
        }

        /// <summary>
        /// ShopperId is sent in its default string form (32 hex digits in hyphenated groups, 36
        /// characters) rather than as a Guid, so the procedure's first parameter receives text.
        /// </summary>
        public override void Order_MoveDetails(Guid ShopperId, int UserId, System.Guid OrderId)
        {
            var sql = ShopperId.ToString();
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrdersDetails_From_Temp",
                sql, UserId, OrderId);
        }

        /// <summary>
        /// Paging values and sort text go through unchanged; paging, sorting and searching all
        /// happen in the procedure.
        /// </summary>
        public override IDataReader Orders_List(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, string Search, int Status)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Orders_List",
                ModuleId, PortalId, PageIndex, PageSize, Sort, SortColumn, Search, Status);
		}

        /// <summary>
        /// Same shape as Orders_List, with CustomerId taking the place of the search text.
        /// </summary>
        public override IDataReader Orders_ListByCustomer(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, int CustomerId, int Status)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Orders_ListByCustomer",
                ModuleId, PortalId, PageIndex, PageSize, Sort, SortColumn, CustomerId, Status);
		}
		
        public override IDataReader Orders_Get(int ModuleId, int PortalId, System.Guid OrderId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Orders_Get",
                ModuleId, PortalId, OrderId);
		}

        /// <summary>
        /// The method name and procedure name differ; OrderNumber is passed as a string alongside
        /// UserId.
        /// </summary>
        public override IDataReader Orders_GetByInvoice(int ModuleId, int PortalId, string OrderNumber, int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Orders_GetByOrderNumber",
                ModuleId, PortalId, OrderNumber, UserId);
		}

        public override void Orders_Delete(int PortalId, int ModuleId, Guid OrderId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Orders_Delete",
                PortalId, ModuleId, OrderId);
        }

		#endregion

		#region "OrderDetails"

        /// <summary>
        /// Returns the detail rows of one order; the caller must close the reader.
        /// </summary>
        public override IDataReader OrderDetails_List(Guid OrderId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderDetails_List",
                OrderId);
		}


        /// <summary>
        /// Combines portal, product and user in one lookup, in that positional order.
        /// </summary>
        public override IDataReader OrderDetails_ListByProductIdForUser(int PortalId, Guid ProductId, int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderDetails_ListByProductIdForUser",
                PortalId, ProductId, UserId);
		    
		    
		}

        /// <summary>
        /// The detail id comes before the order id here, while OrderDetails_Delete takes them in
        /// the reverse order.
        /// </summary>
        public override IDataReader OrderDetails_Get(Guid OrderDetailsId, Guid OrderId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderDetails_Get",
                OrderDetailsId, OrderId);
		}

        /// <summary>
        /// OrderId comes first here, the reverse of OrderDetails_Get's parameter order.
        /// </summary>
        public override void OrderDetails_Delete(Guid OrderId, Guid OrderDetailsId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderDetails_Delete",
                OrderId, OrderDetailsId);
        }

        /// <summary>
        /// Same unboxing as Order_Save: the procedure's scalar must be a uniqueidentifier or the
        /// cast throws.
        /// </summary>
        public override Guid OrderDetails_Save(Guid OrderId, Guid OrderDetailsId, Guid ProductId, decimal Price, int QTY, decimal Disc, decimal Misc, decimal SubTotal, string Note, string orderData)
        {
            return (Guid)SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "OrderDetails_Save",
                OrderId, OrderDetailsId, ProductId, Price, QTY, Disc, Misc, SubTotal, Note, orderData);
        }


		#endregion

		#region "OrderStatus"

        /// <summary>
        /// Lists statuses scoped to both portal and module.
        /// </summary>
        public override IDataReader OrderStatus_List(int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderStatus_List",
                PortalId, ModuleId);
        }

        /// <summary>
        /// Status lookup scoped by portal only.
        /// </summary>
        public override IDataReader OrderStatus_Get(int PortalId, int OrderStatusId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "OrderStatus_Get",
                PortalId, OrderStatusId);
        }

        public override void OrderStatus_Delete(int PortalId, int OrderStatusId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderStatus_Delete",
                PortalId, OrderStatusId);
        }

        /// <summary>
        /// Returns ExecuteNonQuery's count of affected rows rather than a key; when the procedure
        /// sets NOCOUNT on, SQL Server reports -1.
        /// </summary>
        public override int OrderStatus_Save(int PortalId, int ModuleId, int OrderStatusId, string DisplayText)
        {
            return SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "OrderStatus_Save",
                PortalId, ModuleId, OrderStatusId, DisplayText);
        }
		#endregion

		#region "OrderLog"

        /// <summary>
        /// As in Order_MoveDetails, ShopperId is sent as its hyphenated string form in the second
        /// position.
        /// </summary>
        public override void OrderLog_Save(System.Guid OrderId, System.Guid ShopperId, string ActionName, int Status, string Note)
        {
            var sql = ShopperId.ToString();
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Orders_PostLog_Save",
                OrderId, sql, ActionName, Status, Note);
        }

		/// <summary>
		/// Reads the log entries written by OrderLog_Save for one order.
		/// </summary>
		public override IDataReader OrderLog_List(Guid OrderId)
		{
		    return SqlHelper.ExecuteReader(connectionString, 
                NamePrefix + "Orders_PostLog_List",
                OrderId);
		}

		#endregion

		#region "Order History / Reports"

		/// <summary>
		/// The scalar count goes through Convert.ToInt32, so a null result reads as 0 and a DBNull
		/// result throws.
		/// </summary>
		public override int Orders_GetHistoryCount(int UserId, Guid ProductId, DateTime QualStartDate, DateTime QualEndDate)
		{
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Orders_SearchHistory",
                UserId, ProductId, QualStartDate, QualEndDate));
		}

        /// <summary>
        /// PaidOnly is an int flag here, while Discount_Search takes its ActiveOnly filter as a
        /// bool.
        /// </summary>
        public override IDataReader Orders_Search(int PortalId, int RowIndex, int MaxRows,
            string SortColumn, string SortDirection, string Query, int PaidOnly)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Orders_Search",
                PortalId, RowIndex, MaxRows, SortColumn, SortDirection, Query, PaidOnly);
        }

		#endregion

		#region "Discount"

		/// <summary>
		/// Fifteen arguments bound by position; TotalUsageCount is sent from the caller as well,
		/// next to the two usage limits.
		/// </summary>
		public override int Discount_Save(int DiscountId, int PortalId, int ModuleId, DateTime StartDate, DateTime EndDate, string Description, decimal DiscountAmount, decimal DiscountPercent, int UserMaxUsage, int TotalMaxUsage, int TotalUsageCount, bool Active, int Restriction, string DiscountCode, bool DiscountCodeRequired)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Discount_Save",
                DiscountId, PortalId ,ModuleId, StartDate, EndDate, Description, DiscountAmount, DiscountPercent,  UserMaxUsage, TotalMaxUsage, TotalUsageCount, Active, Restriction, DiscountCode, DiscountCodeRequired));
		}

		/// <summary>
		/// An absent scalar gives 0 through Convert.ToInt32, which reads the same as a user who has
		/// never used the discount.
		/// </summary>
		public override int Discount_UserUsageCount(int UserId, int DiscountId)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Discounts_GetUserUsageCount",
                UserId, DiscountId));
		}

		public override IDataReader Discount_Get(int DiscountId, int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_Get",
                DiscountId, PortalId, ModuleId);
		}

        /// <summary>
        /// Same paging layout as Orders_List, with Search as the last argument.
        /// </summary>
        public override IDataReader Discount_List
            (
             int PortalId,
             int ModuleId,
             int PageIndex,
             int PageSize,
             string Sort,
             string SortColumn,
             string Search
            )
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_List",
                PortalId, ModuleId, PageIndex, PageSize, Sort, SortColumn, Search);
		}

        public override IDataReader Discount_ListReqProducts(int DiscountId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_ListReqProducts",
                DiscountId);
		}

        public override IDataReader Discount_ListProducts(int DiscountId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_ListProducts",
                DiscountId);
		}

        /// <summary>
        /// Procedure name abbreviates to "DelReqProduct"; RestrictId identifies the row to remove.
        /// </summary>
        public override void Discount_DeleteReqProduct(int DiscountId, int RestrictId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_DelReqProduct",
                DiscountId, RestrictId);
        }

        /// <summary>
        /// Both qualifying dates are passed unchanged, with no GetNull conversion, so they reach
        /// the procedure as given.
        /// </summary>
        public override void Discount_AddReqProduct(int DiscountId, Guid ProductId, DateTime QualifyStartDate, DateTime QualifyEndDate)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_AddReqProduct",
                DiscountId, ProductId, QualifyStartDate, QualifyEndDate);
        }

        /// <summary>
        /// Removes a discount scoped to portal and module; nothing is returned.
        /// </summary>
        public override void Discount_Delete(int DiscountId, int PortalId, int ModuleId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_Delete",
                DiscountId, PortalId, ModuleId);
        }

        /// <summary>
        /// Product, user and code are sent together; choosing the matching discount happens in the
        /// procedure.
        /// </summary>
        public override IDataReader Discount_FindDiscount(Guid ProductId, int UserId, string DiscountCode)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_FindDiscount",
                ProductId, UserId, DiscountCode);
        }

        public override void Discount_AddProduct(int DiscountId, Guid ProductId, int PortalId, int ModuleId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_AddProduct",
                DiscountId, ProductId, PortalId, ModuleId);
        }

        /// <summary>
        /// Removes a product link by discount id and product Guid only, without portal or module.
        /// </summary>
        public override void Discount_DeleteProduct(int DiscountId, Guid ProductId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_DeleteProduct",
                DiscountId, ProductId);
        }

		/// <summary>
		/// The code comes first here, ahead of portal and module.
		/// </summary>
		public override IDataReader Discount_GetByCode(string DiscountCode, int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_GetByCode",
                DiscountCode, PortalId, ModuleId);
		}

        /// <summary>
        /// Sends only the discount id; any counting happens in the procedure.
        /// </summary>
        public override void Discount_UpdateUsage(int DiscountId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_UpdateUsage",
                DiscountId);
        }

        public override IDataReader Discount_ListReqRoles(int DiscountId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_ListReqRoles",
                DiscountId);
		}

        /// <summary>
        /// The method name is plural but the procedure is "DelReqRole" and one role id is passed.
        /// </summary>
        public override void Discount_DeleteReqRoles(int DiscountId, int RoleId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_DelReqRole",
                DiscountId, RoleId);
        }

        public override void Discount_AddReqRoles(int DiscountId, int RoleId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Discount_AddReqRole",
                DiscountId, RoleId);
        }

        /// <summary>
        /// Same layout as Orders_Search, but the last filter is a bool.
        /// </summary>
        public override IDataReader Discount_Search(int PortalId, int RowIndex, int MaxRows,
            string SortColumn, string SortDirection, string Query, bool ActiveOnly)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discounts_Search",
                PortalId, RowIndex, MaxRows, SortColumn, SortDirection, Query, ActiveOnly);
        }

		public override IDataReader Discount_ForProduct(int PortalId, Guid ProductId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Discount_ForProduct",
                PortalId, ProductId);

		}


		#endregion

		#region "PropertyDefinitions"

        /// <summary>
        /// ObjectType and ObjectOwnerKey together pick which set of property definitions is listed.
        /// </summary>
        public override IDataReader ListProperties(int PortalId, int ObjectType, string ObjectOwnerKey)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Properties_List",
                PortalId, ObjectType, ObjectOwnerKey);
        }

        public override IDataReader GetProperties(int PropertyDefId, int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Properties_Get",
                PropertyDefId, PortalId);
        }

        /// <summary>
        /// Argument order differs from the method's parameter order: PortalId and PropertyName are
        /// sent before ObjectType and ObjectOwnerKey to match the procedure's positions, so keep
        /// that order when the signature changes.
        /// </summary>
        public override int SaveProperty(int PropertyDefId, int ObjectType, string ObjectOwnerKey, int PortalId, string PropertyName, string DataType, bool IsRequired, string ValidationExpression, int SortPriority, string DefaultValue, bool IsEnabled)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Properties_Save",
                PropertyDefId, PortalId, PropertyName, ObjectType, ObjectOwnerKey, DataType, IsRequired, ValidationExpression, SortPriority, DefaultValue, IsEnabled));
        }

        /// <summary>
        /// Uses the same portal, type and owner key triple as ListProperties.
        /// </summary>
        public override void SortRebuild(int PortalId, int ObjectType, string ObjectOwnerKey)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Properties_RebuildSort",
                PortalId, ObjectType, ObjectOwnerKey);
        }

        /// <summary>
        /// Portal id comes first here, the reverse of GetProperties.
        /// </summary>
        public override void DeleteProperty(int PortalId, int PropertyDefId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Properties_DeleteDefTopicProp",
                PortalId, PropertyDefId);
        }

		#endregion

		#region "Tax"

        /// <summary>
        /// Returns the tax item id through Convert.ToInt32; a null result becomes 0.
        /// </summary>
        public override int Tax_Save(int TaxItemId, int PortalId, int ModuleId, int TaxIdentifier, string TaxQualifier, decimal TaxRate)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "TaxRates_Save",
                TaxItemId, PortalId, ModuleId, TaxIdentifier, TaxQualifier, TaxRate));
        }

        public override IDataReader Tax_List(int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "TaxRates_List",
                PortalId, ModuleId);
        }

        public override IDataReader Tax_Get(int PortalId, int TaxItemId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "TaxRates_Get",
                PortalId, TaxItemId);
        }

        public override void Tax_Delete(int PortalId, int TaxItemId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "TaxRates_Delete",
                PortalId, TaxItemId);
        }

        /// <summary>
        /// All four address parts go through unchanged; the procedure decides which rates match.
        /// </summary>
        public override IDataReader Tax_GetRates(int PortalId, int ModuleId, string City, string State, string PostalCode, string Country)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "TaxRates_GetRate",
                PortalId, ModuleId, City, State, PostalCode, Country);
        }

		#endregion

		#region "Dashboard"

        /// <summary>
        /// Each dashboard method sends only PortalId and returns the procedure's rows as a reader
        /// for the caller to close.
        /// </summary>
        public override IDataReader Dash_RecentCustomers(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Dashboard_RecentCustomers",
                PortalId);
        }

        public override IDataReader Dash_RecentOrders(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Dashboard_RecentPurchases",
                PortalId);
        }

        public override IDataReader Dash_QuickSummary(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Dashboard_QuickSummary",
                PortalId);
        }

        public override IDataReader Dash_PendingOrders(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Dashboard_PendingOrders",
                PortalId);
        }

        public override IDataReader Dash_SalesByMonth(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "DashBoard_SalesByMonth",
                PortalId);
        }

        public override IDataReader Dash_MonthBestProducts(int PortalId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "DashBoard_MonthBestProducts",
                PortalId);
        }

		#endregion

		#region "Templates"

        /// <summary>
        /// Returns the template id as an int; Title, Subject and Template body are the last three
        /// positional arguments.
        /// </summary>
        public override int Templates_Save(int TemplateId, int PortalId, int ModuleId, int TemplateType, bool IsSystem, string Title, string Subject, string Template)
        {
            return Convert.ToInt32(SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Templates_Save",
                TemplateId, PortalId, ModuleId, TemplateType, IsSystem, Title, Subject,Template));
        }

        public override IDataReader Templates_Get(int TemplateId, int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Templates_Get",
                TemplateId, PortalId, ModuleId);
        }

        public override IDataReader Templates_List(int PortalId, int ModuleId)
        {

            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Templates_List",
                PortalId, ModuleId);
        }

        public override void Templates_Delete(int TemplateId, int PortalId, int ModuleId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Templates_Delete",
                TemplateId, PortalId, ModuleId);
		}




		#endregion

		#region "Files"

        /// <summary>
        /// FileInfo resolves to the type from the imported Commerce.Files namespace; eleven of its
        /// members are read in procedure order, and a null fi throws at the first member access.
        /// The result is unboxed to Guid, as in Order_Save.
        /// </summary>
        public override Guid FileSave(FileInfo fi)
        {
            return (Guid)SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Files_Save",
                fi.FileId, fi.FileName, fi.Title, fi.Description, fi.RequiresAgreement, fi.RequiresRole, fi.IsDeleted, fi.FileData, fi.FileSize, fi.ContentType, fi.PortalId);        
		}

        public override IDataReader FileGet(Guid FileId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_Get",
                FileId);

		}

        /// <summary>
        /// Takes UserId in addition to the file id, unlike FileGet, which takes only the file id.
        /// </summary>
        public override IDataReader FileGetForDownload(Guid FileId, int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_Download",
                FileId, UserId);
        }

        /// <summary>
        /// Looks up by the file-product key rather than by file id.
        /// </summary>
        public override IDataReader FileGetByKey(Guid FileProductKey)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_GetProduct",
                FileProductKey);
        }

        public override IDataReader FilesListByProduct(Guid ProductId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_ListByProduct",
                ProductId);
        }

        public override IDataReader FilesListForUser(int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_UserFiles",
                UserId);
        }

        /// <summary>
        /// Takes the invoice number as a string together with the user id.
        /// </summary>
        public override IDataReader FilesListByOrder(string InvoiceNumber, int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_Order",
                InvoiceNumber, UserId);
        }

        public override IDataReader FilesListByOrderDetail(Guid OrderDetailsId, int UserId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Files_OrderItem",
                OrderDetailsId, UserId);
        }

        public override void FilesDelete(Guid FileId)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Files_Delete",
                FileId);
		}

        /// <summary>
        /// Writes one log row; the request details are passed as strings exactly as the caller
        /// collected them.
        /// </summary>
        public override void FilesSaveLog(Guid FileId, Guid FileProductKey, int UserId, string IpAddress, string UserAgent, string Referrer)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "File_LogSave",
                FileId, FileProductKey, UserId, IpAddress, UserAgent, Referrer);
        }

        /// <summary>
        /// Returns the new key from the scalar result; a result that is not a uniqueidentifier
        /// makes the cast throw.
        /// </summary>
        public override Guid FileAddToProduct(Guid FileId, Guid ProductId, DateTime PurchaseDate)
        {
            return (Guid)SqlHelper.ExecuteScalar(connectionString,
                NamePrefix + "Files_AddToProduct",
                FileId, ProductId, PurchaseDate);
		}

		#endregion

		#region "Misc"

        /// <summary>
        /// Runs the given text as a plain command with no parameters and no NamePrefix, so object
        /// names inside it must already carry any owner and qualifier.
        /// </summary>
        public override IDataReader ExecuteSQL(string sql)
        {
            return SqlHelper.ExecuteReader(connectionString, CommandType.Text, sql);
		}

		#endregion

		#region "Settings"

        public override IDataReader Settings_List(int PortalId, int ModuleId)
        {
            return SqlHelper.ExecuteReader(connectionString,
                NamePrefix + "Settings_List",
                PortalId, ModuleId);
        }

        /// <summary>
        /// Convert.ToString turns both a null scalar (no matching row) and DBNull into an empty
        /// string, so callers see no difference between a missing setting and one stored as empty.
        /// </summary>
        public override string Settings_Get(int PortalId, int ModuleId, string SettingName)
        {
            return Convert.ToString(SqlHelper.ExecuteScalar(connectionString, NamePrefix + "Settings_Get", PortalId, ModuleId, SettingName));
        }
        public override void Settings_Delete(int PortalId, int ModuleId, string SettingName)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Settings_Delete",
                PortalId, ModuleId, SettingName);
        }

        /// <summary>
        /// Setting name and value are sent as strings; whether an existing value is replaced is
        /// decided by the procedure.
        /// </summary>
        public override void Settings_Save(int PortalId, int ModuleId, string SettingName, string SettingValue)
        {
            SqlHelper.ExecuteNonQuery(connectionString,
                NamePrefix + "Settings_Save",
                PortalId, ModuleId, SettingName, SettingValue);
		}


		#endregion

		#endregion
	}
}
