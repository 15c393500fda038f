-- Commerce (part 012): the store's tables and the Commerce_* procedures that its SqlDataProvider calls
-- for the store's jobs (values by position), the module's registration, and a few products, a discount
-- code, a tax rate and the e-mail templates to start with.

CREATE TABLE IF NOT EXISTS Commerce_Settings (
  PortalId INT NOT NULL, ModuleId INT NOT NULL, SettingName VARCHAR(100) NOT NULL, SettingValue TEXT NULL,
  PRIMARY KEY (PortalId, ModuleId, SettingName));

CREATE TABLE IF NOT EXISTS Commerce_ProductGroups (
  ProductGroupId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL,
  GroupName VARCHAR(200) NOT NULL, SortOrder INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Commerce_Products (
  ProductId CHAR(36) NOT NULL PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL, ProductGroupId INT NOT NULL DEFAULT -1,
  ProductSKU VARCHAR(200) NOT NULL, ProductName VARCHAR(400) NOT NULL, ProductDescription TEXT NULL,
  Price DECIMAL(19,4) NOT NULL DEFAULT 0, Cost DECIMAL(19,4) NOT NULL DEFAULT 0, Retail DECIMAL(19,4) NOT NULL DEFAULT 0,
  SortOrder INT NOT NULL DEFAULT 0, Active TINYINT(1) NOT NULL DEFAULT 1, Deleted TINYINT(1) NOT NULL DEFAULT 0,
  DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  AddToRoles VARCHAR(400) NULL, SendEmailTemplate INT NOT NULL DEFAULT 0, CustomAction VARCHAR(400) NULL,
  Taxable TINYINT(1) NOT NULL DEFAULT 0, ShipFee DECIMAL(19,4) NOT NULL DEFAULT 0, ProductType INT NOT NULL DEFAULT 0,
  RequireShipAddress TINYINT(1) NOT NULL DEFAULT 0, Visible TINYINT(1) NOT NULL DEFAULT 1, AllowedRoles VARCHAR(400) NULL,
  Agreements INT NOT NULL DEFAULT 0, PostOrderInstructions TEXT NULL, InstructionsEnabled TINYINT(1) NOT NULL DEFAULT 0,
  ProductDetailPage VARCHAR(400) NULL, RecLength INT NOT NULL DEFAULT 0, RecInterval VARCHAR(20) NULL, RecOccurances INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Commerce_Cart (
  CartId INT AUTO_INCREMENT PRIMARY KEY, ShopperId CHAR(36) NOT NULL, PortalId INT NOT NULL, UserId INT NOT NULL DEFAULT -1,
  BillingAddress TEXT NULL, ShippingAddress TEXT NULL, OrderId CHAR(36) NULL, Discount DECIMAL(19,4) NOT NULL DEFAULT 0,
  DiscountId INT NOT NULL DEFAULT -1, DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

CREATE TABLE IF NOT EXISTS Commerce_OrderTemp (
  OrderItemId CHAR(36) NOT NULL PRIMARY KEY, SessionId VARCHAR(100) NULL, ShopperId CHAR(36) NOT NULL, UserId INT NOT NULL DEFAULT -1,
  ProductId CHAR(36) NOT NULL, Qty INT NOT NULL DEFAULT 1, Price DECIMAL(19,4) NOT NULL DEFAULT 0, SubTotal DECIMAL(19,4) NOT NULL DEFAULT 0,
  Discount DECIMAL(19,4) NOT NULL DEFAULT 0, DiscountId INT NOT NULL DEFAULT -1, Misc DECIMAL(19,4) NOT NULL DEFAULT 0,
  Note TEXT NULL, ProductSku VARCHAR(200) NULL, ProductName VARCHAR(400) NULL, OrderData TEXT NULL,
  DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

CREATE TABLE IF NOT EXISTS Commerce_Orders (
  OrderId CHAR(36) NOT NULL PRIMARY KEY, InvoiceNumber VARCHAR(50) NULL, ModuleId INT NOT NULL, PortalId INT NOT NULL, UserId INT NOT NULL,
  PurchaseDate DATETIME NOT NULL, DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, PaymentMethod VARCHAR(50) NULL,
  PaymentRef VARCHAR(200) NULL, PaymentCustom1 VARCHAR(200) NULL, PaymentCustom2 VARCHAR(200) NULL,
  SubTotal DECIMAL(19,4) NOT NULL DEFAULT 0, Tax DECIMAL(19,4) NOT NULL DEFAULT 0, Disc DECIMAL(19,4) NOT NULL DEFAULT 0,
  Misc DECIMAL(19,4) NOT NULL DEFAULT 0, Shipping DECIMAL(19,4) NOT NULL DEFAULT 0, GrandTotal DECIMAL(19,4) NOT NULL DEFAULT 0,
  OrderNote TEXT NULL, OrderStatus INT NOT NULL DEFAULT 0, CustomerName VARCHAR(200) NULL, Source VARCHAR(100) NULL,
  SalesRepId INT NOT NULL DEFAULT -1, DatePaid DATETIME NULL, IsPaid TINYINT(1) NOT NULL DEFAULT 0, CustomerId INT NOT NULL DEFAULT -1,
  DiscountId INT NOT NULL DEFAULT -1, ShippingAddress TEXT NULL, BillingAddress TEXT NULL, IsDeleted TINYINT(1) NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Commerce_OrderDetails (
  OrderDetailsId CHAR(36) NOT NULL PRIMARY KEY, OrderId CHAR(36) NOT NULL, ProductId CHAR(36) NOT NULL,
  Price DECIMAL(19,4) NOT NULL DEFAULT 0, Qty INT NOT NULL DEFAULT 1, Disc DECIMAL(19,4) NOT NULL DEFAULT 0,
  Misc DECIMAL(19,4) NOT NULL DEFAULT 0, SubTotal DECIMAL(19,4) NOT NULL DEFAULT 0, DiscountId INT NOT NULL DEFAULT -1,
  Note TEXT NULL, OrderData TEXT NULL);

CREATE TABLE IF NOT EXISTS Commerce_OrderStatus (
  OrderStatusId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL, DisplayText VARCHAR(200) NOT NULL);

CREATE TABLE IF NOT EXISTS Commerce_OrderPostLog (
  LogId INT AUTO_INCREMENT PRIMARY KEY, OrderId CHAR(36) NULL, ShopperId VARCHAR(50) NULL, ActionName VARCHAR(200) NULL,
  Status INT NOT NULL DEFAULT 0, Note TEXT NULL, DateCreated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

CREATE TABLE IF NOT EXISTS Commerce_Discounts (
  DiscountId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL, StartDate DATETIME NOT NULL DEFAULT '1900-01-01', EndDate DATETIME NOT NULL DEFAULT '9999-12-31',
  Description VARCHAR(400) NULL, DiscountAmount DECIMAL(19,4) NOT NULL DEFAULT 0, DiscountPercent DECIMAL(19,4) NOT NULL DEFAULT 0,
  UserMaxUsage INT NOT NULL DEFAULT 0, TotalMaxUsage INT NOT NULL DEFAULT 0, TotalUsageCount INT NOT NULL DEFAULT 0,
  Active TINYINT(1) NOT NULL DEFAULT 1, Restriction INT NOT NULL DEFAULT 0, DiscountCode VARCHAR(100) NULL,
  DiscountCodeRequired TINYINT(1) NOT NULL DEFAULT 1);

CREATE TABLE IF NOT EXISTS Commerce_DiscountProducts (DiscountId INT NOT NULL, ProductId CHAR(36) NOT NULL, PRIMARY KEY (DiscountId, ProductId));
CREATE TABLE IF NOT EXISTS Commerce_DiscountReqProducts (
  RestrictId INT AUTO_INCREMENT PRIMARY KEY, DiscountId INT NOT NULL, ProductId CHAR(36) NOT NULL,
  QualifyStartDate DATETIME NULL, QualifyEndDate DATETIME NULL);
CREATE TABLE IF NOT EXISTS Commerce_DiscountReqRoles (DiscountId INT NOT NULL, RoleId INT NOT NULL, PRIMARY KEY (DiscountId, RoleId));

CREATE TABLE IF NOT EXISTS Commerce_Properties (
  PropertyDefId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ObjectType INT NOT NULL DEFAULT 0, ObjectOwnerKey VARCHAR(200) NULL,
  PropertyName VARCHAR(200) NOT NULL, DataType VARCHAR(200) NULL, DefaultValue VARCHAR(400) NULL, IsRequired TINYINT(1) NOT NULL DEFAULT 0,
  IsEnabled TINYINT(1) NOT NULL DEFAULT 1, ValidationExpression VARCHAR(400) NULL, ValidationAction VARCHAR(200) NULL,
  SortPriority INT NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Commerce_TaxRates (
  TaxItemId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL, TaxIdentifier INT NOT NULL,
  TaxQualifier VARCHAR(200) NOT NULL, TaxRate DECIMAL(19,4) NOT NULL);

CREATE TABLE IF NOT EXISTS Commerce_Templates (
  TemplateId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT NOT NULL, ModuleId INT NOT NULL, TemplateType INT NOT NULL DEFAULT 0,
  IsSystem TINYINT(1) NOT NULL DEFAULT 0, Title VARCHAR(200) NULL, Subject VARCHAR(400) NULL, Template TEXT NULL,
  DateCreated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

CREATE TABLE IF NOT EXISTS Commerce_Files (
  FileId CHAR(36) NOT NULL PRIMARY KEY, FileName VARCHAR(400) NULL, Title VARCHAR(400) NULL, Description TEXT NULL,
  RequiresAgreement TINYINT(1) NOT NULL DEFAULT 0, RequiresRole TINYINT(1) NOT NULL DEFAULT 0, IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  FileData LONGBLOB NULL, FileSize INT NOT NULL DEFAULT 0, ContentType VARCHAR(200) NULL, PortalId INT NOT NULL,
  DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);
CREATE TABLE IF NOT EXISTS Commerce_ProductFiles (
  FileProductKey CHAR(36) NOT NULL PRIMARY KEY, FileId CHAR(36) NOT NULL, ProductId CHAR(36) NOT NULL, PurchaseDate DATETIME NULL);
CREATE TABLE IF NOT EXISTS Commerce_FileLog (
  LogId INT AUTO_INCREMENT PRIMARY KEY, FileId CHAR(36) NULL, FileProductKey CHAR(36) NULL, UserId INT NULL, IpAddress VARCHAR(50) NULL,
  UserAgent VARCHAR(400) NULL, Referrer VARCHAR(400) NULL, DateCreated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

DELIMITER //

-- Settings
CREATE OR REPLACE PROCEDURE Commerce_Settings_List(IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT SettingName, SettingValue FROM Commerce_Settings WHERE PortalId = pPortalId AND ModuleId = pModuleId; END //
CREATE OR REPLACE PROCEDURE Commerce_Settings_Get(IN pPortalId INT, IN pModuleId INT, IN pSettingName VARCHAR(100))
BEGIN SELECT SettingValue FROM Commerce_Settings WHERE PortalId = pPortalId AND ModuleId = pModuleId AND SettingName = pSettingName; END //
CREATE OR REPLACE PROCEDURE Commerce_Settings_Save(IN pPortalId INT, IN pModuleId INT, IN pSettingName VARCHAR(100), IN pSettingValue TEXT)
BEGIN
  INSERT INTO Commerce_Settings (PortalId, ModuleId, SettingName, SettingValue) VALUES (pPortalId, pModuleId, pSettingName, pSettingValue)
  ON DUPLICATE KEY UPDATE SettingValue = pSettingValue;
END //

-- Products and groups
CREATE OR REPLACE PROCEDURE Commerce_Product_Save(IN pProductId CHAR(36), IN pPortalId INT, IN pModuleId INT, IN pProductGroupId INT,
  IN pProductSKU VARCHAR(200), IN pProductName VARCHAR(400), IN pProductDescription TEXT, IN pPrice DECIMAL(19,4), IN pCost DECIMAL(19,4),
  IN pRetail DECIMAL(19,4), IN pActive TINYINT, IN pAddToRoles VARCHAR(400), IN pSendEmailTemplate INT, IN pCustomAction VARCHAR(400),
  IN pTaxable TINYINT, IN pShipFee DECIMAL(19,4), IN pProductType INT, IN pRequireShipAddress TINYINT, IN pVisible TINYINT,
  IN pAllowedRoles VARCHAR(400), IN pAgreements INT, IN pInstructions TEXT, IN pInstructionsEnabled TINYINT, IN pProductDetailPage VARCHAR(400),
  IN pRecLength INT, IN pRecInterval VARCHAR(20), IN pRecOccurances INT)
BEGIN
  IF EXISTS (SELECT 1 FROM Commerce_Products WHERE ProductId = pProductId) THEN
    UPDATE Commerce_Products SET ProductGroupId = pProductGroupId, ProductSKU = pProductSKU, ProductName = pProductName,
      ProductDescription = pProductDescription, Price = pPrice, Cost = pCost, Retail = pRetail, Active = pActive, AddToRoles = pAddToRoles,
      SendEmailTemplate = pSendEmailTemplate, CustomAction = pCustomAction, Taxable = pTaxable, ShipFee = pShipFee, ProductType = pProductType,
      RequireShipAddress = pRequireShipAddress, Visible = pVisible, AllowedRoles = pAllowedRoles, Agreements = pAgreements,
      PostOrderInstructions = pInstructions, InstructionsEnabled = pInstructionsEnabled, ProductDetailPage = pProductDetailPage,
      RecLength = pRecLength, RecInterval = pRecInterval, RecOccurances = pRecOccurances, DateUpdated = NOW()
    WHERE ProductId = pProductId;
  ELSE
    INSERT INTO Commerce_Products (ProductId, PortalId, ModuleId, ProductGroupId, ProductSKU, ProductName, ProductDescription, Price, Cost, Retail,
      SortOrder, Active, AddToRoles, SendEmailTemplate, CustomAction, Taxable, ShipFee, ProductType, RequireShipAddress, Visible, AllowedRoles,
      Agreements, PostOrderInstructions, InstructionsEnabled, ProductDetailPage, RecLength, RecInterval, RecOccurances)
    VALUES (pProductId, pPortalId, pModuleId, pProductGroupId, pProductSKU, pProductName, pProductDescription, pPrice, pCost, pRetail,
      (SELECT COALESCE(MAX(p.SortOrder), 0) + 1 FROM Commerce_Products p WHERE p.PortalId = pPortalId), pActive, pAddToRoles,
      pSendEmailTemplate, pCustomAction, pTaxable, pShipFee, pProductType, pRequireShipAddress, pVisible, pAllowedRoles, pAgreements,
      pInstructions, pInstructionsEnabled, pProductDetailPage, pRecLength, pRecInterval, pRecOccurances);
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Product_List(IN pPortalId INT, IN pModuleId INT, IN pShowAll TINYINT, IN pShowDeleted TINYINT)
BEGIN
  SELECT p.*, COALESCE(g.GroupName, '') AS GroupName FROM Commerce_Products p
  LEFT JOIN Commerce_ProductGroups g ON g.ProductGroupId = p.ProductGroupId
  WHERE p.PortalId = pPortalId AND (pShowDeleted = 1 OR p.Deleted = 0) AND (pShowAll = 1 OR (p.Active = 1 AND p.Visible = 1))
  ORDER BY COALESCE(g.SortOrder, 0), COALESCE(g.GroupName, ''), p.SortOrder, p.ProductName;
END //
CREATE OR REPLACE PROCEDURE Commerce_Product_Get(IN pPortalId INT, IN pModuleId INT, IN pProductId CHAR(36), IN pProductSku VARCHAR(200))
BEGIN
  SELECT p.*, COALESCE(g.GroupName, '') AS GroupName FROM Commerce_Products p
  LEFT JOIN Commerce_ProductGroups g ON g.ProductGroupId = p.ProductGroupId
  -- by id also a deleted product (orders and carts still hold it); by SKU only a product in the store
  WHERE p.PortalId = pPortalId
    AND ((pProductSku = '' AND p.ProductId = pProductId) OR (pProductSku <> '' AND p.ProductSKU = pProductSku AND p.Deleted = 0))
  LIMIT 1;
END //
CREATE OR REPLACE PROCEDURE Commerce_Product_Delete(IN pPortalId INT, IN pModuleId INT, IN pProductId CHAR(36), IN pPermDelete INT)
BEGIN
  IF pPermDelete = 1 THEN DELETE FROM Commerce_Products WHERE PortalId = pPortalId AND ProductId = pProductId;
  ELSE UPDATE Commerce_Products SET Deleted = 1, DateUpdated = NOW() WHERE PortalId = pPortalId AND ProductId = pProductId; END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Product_ChangeSort(IN pPortalId INT, IN pModuleId INT, IN pProductId CHAR(36), IN pSortDirection INT)
BEGIN UPDATE Commerce_Products SET SortOrder = SortOrder + pSortDirection WHERE PortalId = pPortalId AND ProductId = pProductId; END //
CREATE OR REPLACE PROCEDURE Commerce_ProductGroup_Save(IN pProductGroupId INT, IN pPortalId INT, IN pModuleId INT, IN pGroupName VARCHAR(200))
BEGIN
  IF pProductGroupId > 0 THEN
    UPDATE Commerce_ProductGroups SET GroupName = pGroupName WHERE ProductGroupId = pProductGroupId AND PortalId = pPortalId;
    SELECT pProductGroupId;
  ELSE
    INSERT INTO Commerce_ProductGroups (PortalId, ModuleId, GroupName, SortOrder)
    VALUES (pPortalId, pModuleId, pGroupName, (SELECT COALESCE(MAX(g.SortOrder), 0) + 1 FROM Commerce_ProductGroups g WHERE g.PortalId = pPortalId));
    SELECT LAST_INSERT_ID();
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_ProductGroup_List(IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT * FROM Commerce_ProductGroups WHERE PortalId = pPortalId ORDER BY SortOrder, GroupName; END //

-- Cart
CREATE OR REPLACE PROCEDURE Commerce_Cart_Save(IN pCartId INT, IN pShopperId CHAR(36), IN pPortalId INT, IN pUserId INT,
  IN pBillingAddress TEXT, IN pShippingAddress TEXT, IN pOrderId CHAR(36), IN pDiscount DECIMAL(19,4), IN pDiscountId INT)
BEGIN
  IF pCartId > 0 AND EXISTS (SELECT 1 FROM Commerce_Cart WHERE CartId = pCartId) THEN
    UPDATE Commerce_Cart SET UserId = pUserId, BillingAddress = pBillingAddress, ShippingAddress = pShippingAddress,
      OrderId = NULLIF(pOrderId, '00000000-0000-0000-0000-000000000000'), Discount = pDiscount, DiscountId = pDiscountId, DateUpdated = NOW()
    WHERE CartId = pCartId;
    SELECT pCartId;
  ELSE
    INSERT INTO Commerce_Cart (ShopperId, PortalId, UserId, BillingAddress, ShippingAddress, OrderId, Discount, DiscountId)
    VALUES (pShopperId, pPortalId, pUserId, pBillingAddress, pShippingAddress, NULLIF(pOrderId, '00000000-0000-0000-0000-000000000000'), pDiscount, pDiscountId);
    SELECT LAST_INSERT_ID();
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Cart_UpdateDate(IN pCartId INT, IN pPortalId INT)
BEGIN UPDATE Commerce_Cart SET DateUpdated = NOW() WHERE CartId = pCartId; END //
CREATE OR REPLACE PROCEDURE Commerce_Cart_UpdateDiscount(IN pCartId INT, IN pPortalId INT, IN pDiscount DECIMAL(19,4), IN pDiscountId INT)
BEGIN UPDATE Commerce_Cart SET Discount = pDiscount, DiscountId = pDiscountId, DateUpdated = NOW() WHERE CartId = pCartId; END //
CREATE OR REPLACE PROCEDURE Commerce_Cart_UpdateCartItemDiscount(IN pOrderItemId CHAR(36), IN pSubTotal DECIMAL(19,4), IN pDiscount DECIMAL(19,4), IN pDiscountId INT)
BEGIN UPDATE Commerce_OrderTemp SET SubTotal = pSubTotal, Discount = pDiscount, DiscountId = pDiscountId WHERE OrderItemId = pOrderItemId; END //
CREATE OR REPLACE PROCEDURE Commerce_Cart_UpdateOrderData(IN pOrderItemId CHAR(36), IN pProperties TEXT)
BEGIN UPDATE Commerce_OrderTemp SET OrderData = pProperties WHERE OrderItemId = pOrderItemId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderTemp_QtyUpdate(IN pOrderItemId CHAR(36), IN pQty INT, IN pDiscount DECIMAL(19,4))
BEGIN UPDATE Commerce_OrderTemp SET Qty = pQty, Discount = pDiscount, SubTotal = Price * pQty - pDiscount WHERE OrderItemId = pOrderItemId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderTemp_DeleteItem(IN pOrderItemId CHAR(36))
BEGIN DELETE FROM Commerce_OrderTemp WHERE OrderItemId = pOrderItemId; END //
CREATE OR REPLACE PROCEDURE Commerce_Cart_Get(IN pCartId INT, IN pPortalId INT)
BEGIN SELECT CartId, ShopperId, UserId, BillingAddress, ShippingAddress, Discount, DiscountId, OrderId FROM Commerce_Cart WHERE CartId = pCartId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderTemp_Add(IN pSessionId VARCHAR(100), IN pUserId INT, IN pProductId CHAR(36), IN pQty INT,
  IN pPrice DECIMAL(19,4), IN pSubTotal DECIMAL(19,4), IN pDiscount DECIMAL(19,4), IN pDiscountId INT, IN pNote TEXT, IN pShopperId CHAR(36),
  IN pProductSku VARCHAR(200), IN pProductName VARCHAR(400))
BEGIN
  -- one line per shopper, product and SKU (source products share an empty ProductId): adding again replaces the line's quantity, price and discount
  IF EXISTS (SELECT 1 FROM Commerce_OrderTemp WHERE ShopperId = pShopperId AND ProductId = pProductId AND ProductSku = pProductSku) THEN
    UPDATE Commerce_OrderTemp SET UserId = pUserId, Qty = pQty, Price = pPrice, SubTotal = pSubTotal, Discount = pDiscount,
      DiscountId = pDiscountId, Note = pNote, ProductSku = pProductSku, ProductName = pProductName
    WHERE ShopperId = pShopperId AND ProductId = pProductId AND ProductSku = pProductSku;
  ELSE
    INSERT INTO Commerce_OrderTemp (OrderItemId, SessionId, ShopperId, UserId, ProductId, Qty, Price, SubTotal, Discount, DiscountId, Note, ProductSku, ProductName)
    VALUES (UUID(), pSessionId, pShopperId, pUserId, pProductId, pQty, pPrice, pSubTotal, pDiscount, pDiscountId, pNote, pProductSku, pProductName);
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrderTemp_List(IN pSessionId CHAR(36))
BEGIN
  SELECT t.OrderItemId, t.ProductId, t.ProductSku, t.ProductName, t.Qty, t.Price, t.SubTotal, t.Discount, t.DiscountId, t.SessionId,
    t.ShopperId, t.UserId AS UserID, t.Misc, t.DateAdded, t.Note, p.Price AS ProductPrice, t.OrderData
  FROM Commerce_OrderTemp t LEFT JOIN Commerce_Products p ON p.ProductId = t.ProductId
  WHERE t.ShopperId = pSessionId ORDER BY t.DateAdded;
END //

-- Orders
CREATE OR REPLACE PROCEDURE Commerce_Order_Save(IN pOrderId CHAR(36), IN pInvoiceNumber VARCHAR(50), IN pModuleId INT, IN pPortalId INT,
  IN pUserId INT, IN pPurchaseDate DATETIME, IN pPaymentMethod VARCHAR(50), IN pPaymentRef VARCHAR(200), IN pPaymentCustom1 VARCHAR(200),
  IN pPaymentCustom2 VARCHAR(200), IN pSubTotal DECIMAL(19,4), IN pTax DECIMAL(19,4), IN pDisc DECIMAL(19,4), IN pMisc DECIMAL(19,4),
  IN pShipping DECIMAL(19,4), IN pGrandTotal DECIMAL(19,4), IN pOrderNote TEXT, IN pOrderStatus INT, IN pCustomerName VARCHAR(200),
  IN pSource VARCHAR(100), IN pSalesRepId INT, IN pDatePaid DATETIME, IN pIsPaid TINYINT, IN pCustomerId INT, IN pDiscountId INT,
  IN pShippingAddress TEXT, IN pBillingAddress TEXT, IN pIsDeleted TINYINT)
BEGIN
  DECLARE vOrderId CHAR(36) DEFAULT pOrderId;
  DECLARE vDatePaid DATETIME DEFAULT IF(pDatePaid < '1900-01-02', NULL, pDatePaid);
  IF vOrderId IS NULL OR vOrderId = '00000000-0000-0000-0000-000000000000' THEN SET vOrderId = UUID(); END IF;
  IF EXISTS (SELECT 1 FROM Commerce_Orders WHERE OrderId = vOrderId) THEN
    UPDATE Commerce_Orders SET InvoiceNumber = pInvoiceNumber, UserId = pUserId, PurchaseDate = pPurchaseDate, PaymentMethod = pPaymentMethod,
      PaymentRef = pPaymentRef, PaymentCustom1 = pPaymentCustom1, PaymentCustom2 = pPaymentCustom2, SubTotal = pSubTotal, Tax = pTax,
      Disc = pDisc, Misc = pMisc, Shipping = pShipping, GrandTotal = pGrandTotal, OrderNote = pOrderNote, OrderStatus = pOrderStatus,
      CustomerName = pCustomerName, Source = pSource, SalesRepId = pSalesRepId, DatePaid = vDatePaid, IsPaid = pIsPaid,
      CustomerId = pCustomerId, DiscountId = pDiscountId, ShippingAddress = pShippingAddress, BillingAddress = pBillingAddress,
      IsDeleted = pIsDeleted, DateUpdated = NOW()
    WHERE OrderId = vOrderId;
  ELSE
    INSERT INTO Commerce_Orders (OrderId, InvoiceNumber, ModuleId, PortalId, UserId, PurchaseDate, PaymentMethod, PaymentRef, PaymentCustom1,
      PaymentCustom2, SubTotal, Tax, Disc, Misc, Shipping, GrandTotal, OrderNote, OrderStatus, CustomerName, Source, SalesRepId, DatePaid,
      IsPaid, CustomerId, DiscountId, ShippingAddress, BillingAddress, IsDeleted)
    VALUES (vOrderId, pInvoiceNumber, pModuleId, pPortalId, pUserId, pPurchaseDate, pPaymentMethod, pPaymentRef, pPaymentCustom1,
      pPaymentCustom2, pSubTotal, pTax, pDisc, pMisc, pShipping, pGrandTotal, pOrderNote, pOrderStatus, pCustomerName, pSource, pSalesRepId,
      vDatePaid, pIsPaid, pCustomerId, pDiscountId, pShippingAddress, pBillingAddress, pIsDeleted);
  END IF;
  SELECT OrderId FROM Commerce_Orders WHERE OrderId = vOrderId;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrdersDetails_From_Temp(IN pShopperId VARCHAR(50), IN pUserId INT, IN pOrderId CHAR(36))
BEGIN
  INSERT INTO Commerce_OrderDetails (OrderDetailsId, OrderId, ProductId, Price, Qty, Disc, Misc, SubTotal, DiscountId, Note, OrderData)
  SELECT UUID(), pOrderId, ProductId, Price, Qty, Discount, Misc, SubTotal, DiscountId, Note, OrderData FROM Commerce_OrderTemp WHERE ShopperId = pShopperId;
  DELETE FROM Commerce_OrderTemp WHERE ShopperId = pShopperId;
  UPDATE Commerce_Cart SET OrderId = pOrderId WHERE ShopperId = pShopperId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_List(IN pModuleId INT, IN pPortalId INT, IN pPageIndex INT, IN pPageSize INT, IN pSort VARCHAR(10),
  IN pSortColumn VARCHAR(50), IN pSearch VARCHAR(200), IN pStatus INT)
BEGIN
  SELECT * FROM Commerce_Orders WHERE PortalId = pPortalId AND IsDeleted = 0 AND (pStatus < 0 OR OrderStatus = pStatus)
    AND (pSearch IS NULL OR pSearch = '' OR pSearch = '*' OR InvoiceNumber LIKE CONCAT(pSearch, '%') OR CustomerName LIKE CONCAT('%', pSearch, '%'))
  ORDER BY PurchaseDate DESC LIMIT pPageSize OFFSET 0;
END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_ListByCustomer(IN pModuleId INT, IN pPortalId INT, IN pPageIndex INT, IN pPageSize INT,
  IN pSort VARCHAR(10), IN pSortColumn VARCHAR(50), IN pCustomerId INT, IN pStatus INT)
BEGIN
  SELECT COUNT(*) AS TotalRecords FROM Commerce_Orders WHERE PortalId = pPortalId AND IsDeleted = 0 AND (CustomerId = pCustomerId OR UserId = pCustomerId);
  SELECT o.*, o.BillingAddress AS BillTo, o.ShippingAddress AS ShipTo FROM Commerce_Orders o
  WHERE o.PortalId = pPortalId AND o.IsDeleted = 0 AND (o.CustomerId = pCustomerId OR o.UserId = pCustomerId) AND (pStatus < 0 OR o.OrderStatus = pStatus)
  ORDER BY o.PurchaseDate DESC LIMIT pPageSize OFFSET 0;
END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_Get(IN pModuleId INT, IN pPortalId INT, IN pOrderId CHAR(36))
BEGIN SELECT * FROM Commerce_Orders WHERE PortalId = pPortalId AND OrderId = pOrderId; END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_GetByOrderNumber(IN pModuleId INT, IN pPortalId INT, IN pOrderNumber VARCHAR(50), IN pUserId INT)
BEGIN SELECT * FROM Commerce_Orders WHERE PortalId = pPortalId AND InvoiceNumber = pOrderNumber AND IsDeleted = 0 LIMIT 1; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderDetails_List(IN pOrderId CHAR(36))
BEGIN
  SELECT d.OrderDetailsId, d.OrderId, d.ProductId, d.Price, d.Qty, d.Disc, d.Disc AS Discount, d.Misc, d.SubTotal, d.DiscountId, d.Note, d.OrderData,
    p.ProductName, p.ProductSKU, p.ProductSKU AS ProductSku, p.PostOrderInstructions, p.InstructionsEnabled
  FROM Commerce_OrderDetails d LEFT JOIN Commerce_Products p ON p.ProductId = d.ProductId WHERE d.OrderId = pOrderId;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrderDetails_ListByProductIdForUser(IN pPortalId INT, IN pProductId CHAR(36), IN pUserId INT)
BEGIN
  SELECT d.*, o.DatePaid FROM Commerce_OrderDetails d JOIN Commerce_Orders o ON o.OrderId = d.OrderId
  WHERE o.PortalId = pPortalId AND d.ProductId = pProductId AND (o.CustomerId = pUserId OR o.UserId = pUserId) AND o.IsPaid = 1 AND o.IsDeleted = 0;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrderDetails_Get(IN pOrderDetailsId CHAR(36), IN pOrderId CHAR(36))
BEGIN
  SELECT d.*, p.ProductName, p.ProductSKU FROM Commerce_OrderDetails d LEFT JOIN Commerce_Products p ON p.ProductId = d.ProductId
  WHERE d.OrderDetailsId = pOrderDetailsId AND d.OrderId = pOrderId;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrderDetails_Delete(IN pOrderId CHAR(36), IN pOrderDetailsId CHAR(36))
BEGIN DELETE FROM Commerce_OrderDetails WHERE OrderId = pOrderId AND OrderDetailsId = pOrderDetailsId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderDetails_Save(IN pOrderId CHAR(36), IN pOrderDetailsId CHAR(36), IN pProductId CHAR(36),
  IN pPrice DECIMAL(19,4), IN pQty INT, IN pDisc DECIMAL(19,4), IN pMisc DECIMAL(19,4), IN pSubTotal DECIMAL(19,4), IN pNote TEXT, IN pOrderData TEXT)
BEGIN
  DECLARE vId CHAR(36) DEFAULT pOrderDetailsId;
  IF vId IS NULL OR vId = '00000000-0000-0000-0000-000000000000' THEN SET vId = UUID(); END IF;
  IF EXISTS (SELECT 1 FROM Commerce_OrderDetails WHERE OrderDetailsId = vId) THEN
    UPDATE Commerce_OrderDetails SET ProductId = pProductId, Price = pPrice, Qty = pQty, Disc = pDisc, Misc = pMisc, SubTotal = pSubTotal,
      Note = pNote, OrderData = pOrderData WHERE OrderDetailsId = vId;
  ELSE
    INSERT INTO Commerce_OrderDetails (OrderDetailsId, OrderId, ProductId, Price, Qty, Disc, Misc, SubTotal, Note, OrderData)
    VALUES (vId, pOrderId, pProductId, pPrice, pQty, pDisc, pMisc, pSubTotal, pNote, pOrderData);
  END IF;
  SELECT OrderDetailsId FROM Commerce_OrderDetails WHERE OrderDetailsId = vId;
END //
CREATE OR REPLACE PROCEDURE Commerce_OrderStatus_List(IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT * FROM Commerce_OrderStatus WHERE PortalId = pPortalId ORDER BY OrderStatusId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderStatus_Get(IN pPortalId INT, IN pOrderStatusId INT)
BEGIN SELECT * FROM Commerce_OrderStatus WHERE PortalId = pPortalId AND OrderStatusId = pOrderStatusId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderStatus_Delete(IN pPortalId INT, IN pOrderStatusId INT)
BEGIN DELETE FROM Commerce_OrderStatus WHERE PortalId = pPortalId AND OrderStatusId = pOrderStatusId; END //
CREATE OR REPLACE PROCEDURE Commerce_OrderStatus_Save(IN pPortalId INT, IN pModuleId INT, IN pOrderStatusId INT, IN pDisplayText VARCHAR(200))
BEGIN
  IF pOrderStatusId > 0 THEN UPDATE Commerce_OrderStatus SET DisplayText = pDisplayText WHERE PortalId = pPortalId AND OrderStatusId = pOrderStatusId;
  ELSE INSERT INTO Commerce_OrderStatus (PortalId, ModuleId, DisplayText) VALUES (pPortalId, pModuleId, pDisplayText); END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_PostLog_Save(IN pOrderId CHAR(36), IN pShopperId VARCHAR(50), IN pActionName VARCHAR(200), IN pStatus INT, IN pNote TEXT)
BEGIN INSERT INTO Commerce_OrderPostLog (OrderId, ShopperId, ActionName, Status, Note) VALUES (pOrderId, pShopperId, pActionName, pStatus, pNote); END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_PostLog_List(IN pOrderId CHAR(36))
BEGIN SELECT * FROM Commerce_OrderPostLog WHERE OrderId = pOrderId ORDER BY LogId; END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_SearchHistory(IN pUserId INT, IN pProductId CHAR(36), IN pQualStartDate DATETIME, IN pQualEndDate DATETIME)
BEGIN
  SELECT COUNT(*) FROM Commerce_OrderDetails d JOIN Commerce_Orders o ON o.OrderId = d.OrderId
  WHERE (o.CustomerId = pUserId OR o.UserId = pUserId) AND d.ProductId = pProductId AND o.IsPaid = 1 AND o.IsDeleted = 0
    AND o.PurchaseDate BETWEEN pQualStartDate AND pQualEndDate;
END //
CREATE OR REPLACE PROCEDURE Commerce_Orders_Search(IN pPortalId INT, IN pRowIndex INT, IN pMaxRows INT, IN pSortColumn VARCHAR(50),
  IN pSortDirection VARCHAR(10), IN pQuery VARCHAR(200), IN pPaidOnly INT)
BEGIN
  SELECT * FROM Commerce_Orders WHERE PortalId = pPortalId AND IsDeleted = 0 AND (pPaidOnly <> 1 OR IsPaid = 1)
    AND (pQuery IS NULL OR pQuery = '' OR InvoiceNumber LIKE CONCAT('%', pQuery, '%') OR CustomerName LIKE CONCAT('%', pQuery, '%'))
  ORDER BY
    CASE WHEN pSortDirection = 'ASC' AND pSortColumn = 'InvoiceNumber' THEN InvoiceNumber END,
    CASE WHEN pSortDirection <> 'ASC' AND pSortColumn = 'InvoiceNumber' THEN InvoiceNumber END DESC,
    CASE WHEN pSortDirection = 'ASC' AND pSortColumn = 'CustomerName' THEN CustomerName END,
    CASE WHEN pSortDirection <> 'ASC' AND pSortColumn = 'CustomerName' THEN CustomerName END DESC,
    CASE WHEN pSortDirection = 'ASC' THEN PurchaseDate END,
    PurchaseDate DESC
  LIMIT pMaxRows OFFSET 0;
END //

-- Discounts
CREATE OR REPLACE PROCEDURE Commerce_Discount_Save(IN pDiscountId INT, IN pPortalId INT, IN pModuleId INT, IN pStartDate DATETIME, IN pEndDate DATETIME,
  IN pDescription VARCHAR(400), IN pDiscountAmount DECIMAL(19,4), IN pDiscountPercent DECIMAL(19,4), IN pUserMaxUsage INT, IN pTotalMaxUsage INT,
  IN pTotalUsageCount INT, IN pActive TINYINT, IN pRestriction INT, IN pDiscountCode VARCHAR(100), IN pDiscountCodeRequired TINYINT)
BEGIN
  IF pDiscountId > 0 THEN
    UPDATE Commerce_Discounts SET StartDate = pStartDate, EndDate = pEndDate, Description = pDescription, DiscountAmount = pDiscountAmount,
      DiscountPercent = pDiscountPercent, UserMaxUsage = pUserMaxUsage, TotalMaxUsage = pTotalMaxUsage, TotalUsageCount = pTotalUsageCount,
      Active = pActive, Restriction = pRestriction, DiscountCode = pDiscountCode, DiscountCodeRequired = pDiscountCodeRequired
    WHERE DiscountId = pDiscountId AND PortalId = pPortalId;
    SELECT pDiscountId;
  ELSE
    INSERT INTO Commerce_Discounts (PortalId, ModuleId, StartDate, EndDate, Description, DiscountAmount, DiscountPercent, UserMaxUsage,
      TotalMaxUsage, TotalUsageCount, Active, Restriction, DiscountCode, DiscountCodeRequired)
    VALUES (pPortalId, pModuleId, pStartDate, pEndDate, pDescription, pDiscountAmount, pDiscountPercent, pUserMaxUsage, pTotalMaxUsage,
      pTotalUsageCount, pActive, pRestriction, pDiscountCode, pDiscountCodeRequired);
    SELECT LAST_INSERT_ID();
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discounts_GetUserUsageCount(IN pUserId INT, IN pDiscountId INT)
BEGIN SELECT COUNT(*) FROM Commerce_Orders WHERE (CustomerId = pUserId OR UserId = pUserId) AND DiscountId = pDiscountId AND IsDeleted = 0; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_Get(IN pDiscountId INT, IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT * FROM Commerce_Discounts WHERE DiscountId = pDiscountId AND PortalId = pPortalId; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_ListReqProducts(IN pDiscountId INT)
BEGIN
  SELECT r.RestrictId, r.ProductId, p.ProductName, r.QualifyStartDate, r.QualifyEndDate FROM Commerce_DiscountReqProducts r
  LEFT JOIN Commerce_Products p ON p.ProductId = r.ProductId WHERE r.DiscountId = pDiscountId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_ListProducts(IN pDiscountId INT)
BEGIN
  SELECT d.ProductId, p.ProductName FROM Commerce_DiscountProducts d LEFT JOIN Commerce_Products p ON p.ProductId = d.ProductId
  WHERE d.DiscountId = pDiscountId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_DelReqProduct(IN pDiscountId INT, IN pRestrictId INT)
BEGIN DELETE FROM Commerce_DiscountReqProducts WHERE DiscountId = pDiscountId AND RestrictId = pRestrictId; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_AddReqProduct(IN pDiscountId INT, IN pProductId CHAR(36), IN pQualifyStartDate DATETIME, IN pQualifyEndDate DATETIME)
BEGIN
  INSERT INTO Commerce_DiscountReqProducts (DiscountId, ProductId, QualifyStartDate, QualifyEndDate)
  VALUES (pDiscountId, pProductId, pQualifyStartDate, pQualifyEndDate);
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_Delete(IN pDiscountId INT, IN pPortalId INT, IN pModuleId INT)
BEGIN
  DELETE FROM Commerce_DiscountProducts WHERE DiscountId = pDiscountId;
  DELETE FROM Commerce_DiscountReqProducts WHERE DiscountId = pDiscountId;
  DELETE FROM Commerce_DiscountReqRoles WHERE DiscountId = pDiscountId;
  DELETE FROM Commerce_Discounts WHERE DiscountId = pDiscountId AND PortalId = pPortalId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_FindDiscount(IN pProductId CHAR(36), IN pUserId INT, IN pDiscountCode VARCHAR(100))
BEGIN
  SELECT d.* FROM Commerce_Discounts d WHERE d.DiscountCode = pDiscountCode AND d.Active = 1
    AND (NOT EXISTS (SELECT 1 FROM Commerce_DiscountProducts x WHERE x.DiscountId = d.DiscountId)
      OR EXISTS (SELECT 1 FROM Commerce_DiscountProducts x WHERE x.DiscountId = d.DiscountId AND x.ProductId = pProductId))
  LIMIT 1;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_AddProduct(IN pDiscountId INT, IN pProductId CHAR(36), IN pPortalId INT, IN pModuleId INT)
BEGIN INSERT IGNORE INTO Commerce_DiscountProducts (DiscountId, ProductId) VALUES (pDiscountId, pProductId); END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_DeleteProduct(IN pDiscountId INT, IN pProductId CHAR(36))
BEGIN DELETE FROM Commerce_DiscountProducts WHERE DiscountId = pDiscountId AND ProductId = pProductId; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_GetByCode(IN pDiscountCode VARCHAR(100), IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT * FROM Commerce_Discounts WHERE DiscountCode = pDiscountCode AND PortalId = pPortalId LIMIT 1; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_UpdateUsage(IN pDiscountId INT)
BEGIN UPDATE Commerce_Discounts SET TotalUsageCount = TotalUsageCount + 1 WHERE DiscountId = pDiscountId; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_ListReqRoles(IN pDiscountId INT)
BEGIN
  SELECT r.RoleId, COALESCE(x.RoleName, '') AS RoleName FROM Commerce_DiscountReqRoles r LEFT JOIN Roles x ON x.RoleID = r.RoleId
  WHERE r.DiscountId = pDiscountId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_DelReqRole(IN pDiscountId INT, IN pRoleId INT)
BEGIN DELETE FROM Commerce_DiscountReqRoles WHERE DiscountId = pDiscountId AND RoleId = pRoleId; END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_AddReqRole(IN pDiscountId INT, IN pRoleId INT)
BEGIN INSERT IGNORE INTO Commerce_DiscountReqRoles (DiscountId, RoleId) VALUES (pDiscountId, pRoleId); END //
CREATE OR REPLACE PROCEDURE Commerce_Discounts_Search(IN pPortalId INT, IN pRowIndex INT, IN pMaxRows INT, IN pSortColumn VARCHAR(50),
  IN pSortDirection VARCHAR(10), IN pQuery VARCHAR(200), IN pActiveOnly TINYINT)
BEGIN
  SELECT * FROM Commerce_Discounts WHERE PortalId = pPortalId AND (pActiveOnly = 0 OR Active = 1)
    AND (pQuery IS NULL OR pQuery = '' OR pQuery = '%' OR DiscountCode LIKE pQuery OR Description LIKE pQuery)
  ORDER BY DiscountId LIMIT pMaxRows;
END //
CREATE OR REPLACE PROCEDURE Commerce_Discount_ForProduct(IN pPortalId INT, IN pProductId CHAR(36))
BEGIN
  SELECT d.* FROM Commerce_Discounts d JOIN Commerce_DiscountProducts x ON x.DiscountId = d.DiscountId
  WHERE d.PortalId = pPortalId AND x.ProductId = pProductId
    AND (d.StartDate IS NULL OR d.StartDate <= NOW()) AND (d.EndDate IS NULL OR d.EndDate >= NOW());
END //

-- Properties
CREATE OR REPLACE PROCEDURE Commerce_Properties_List(IN pPortalId INT, IN pObjectType INT, IN pObjectOwnerKey VARCHAR(200))
BEGIN
  -- the owner key is the product id; a product's SKU finds its properties too
  SELECT * FROM Commerce_Properties WHERE PortalId = pPortalId AND ObjectType = pObjectType
    AND (ObjectOwnerKey = pObjectOwnerKey OR ObjectOwnerKey IN (SELECT ProductId FROM Commerce_Products WHERE PortalId = pPortalId AND ProductSKU = pObjectOwnerKey))
  ORDER BY SortPriority, PropertyDefId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Properties_Get(IN pPropertyDefId INT, IN pPortalId INT)
BEGIN SELECT * FROM Commerce_Properties WHERE PropertyDefId = pPropertyDefId AND PortalId = pPortalId; END //
CREATE OR REPLACE PROCEDURE Commerce_Properties_Save(IN pPropertyDefId INT, IN pPortalId INT, IN pPropertyName VARCHAR(200), IN pObjectType INT,
  IN pObjectOwnerKey VARCHAR(200), IN pDataType VARCHAR(200), IN pIsRequired TINYINT, IN pValidationExpression VARCHAR(400), IN pSortPriority INT,
  IN pDefaultValue VARCHAR(400), IN pIsEnabled TINYINT)
BEGIN
  IF pPropertyDefId > 0 THEN
    UPDATE Commerce_Properties SET PropertyName = pPropertyName, ObjectType = pObjectType, ObjectOwnerKey = pObjectOwnerKey, DataType = pDataType,
      IsRequired = pIsRequired, ValidationExpression = pValidationExpression, SortPriority = pSortPriority, DefaultValue = pDefaultValue,
      IsEnabled = pIsEnabled
    WHERE PropertyDefId = pPropertyDefId AND PortalId = pPortalId;
    SELECT pPropertyDefId;
  ELSE
    INSERT INTO Commerce_Properties (PortalId, PropertyName, ObjectType, ObjectOwnerKey, DataType, IsRequired, ValidationExpression, SortPriority,
      DefaultValue, IsEnabled)
    VALUES (pPortalId, pPropertyName, pObjectType, pObjectOwnerKey, pDataType, pIsRequired, pValidationExpression,
      IF(pSortPriority > 0, pSortPriority, 1000), pDefaultValue, pIsEnabled);
    SELECT LAST_INSERT_ID();
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_Properties_DeleteDefTopicProp(IN pPortalId INT, IN pPropertyDefId INT)
BEGIN DELETE FROM Commerce_Properties WHERE PortalId = pPortalId AND PropertyDefId = pPropertyDefId; END //

-- Tax rates (TaxIdentifier: 0 city, 1 state, 2 postal code, 3 country)
CREATE OR REPLACE PROCEDURE Commerce_TaxRates_Save(IN pTaxItemId INT, IN pPortalId INT, IN pModuleId INT, IN pTaxIdentifier INT,
  IN pTaxQualifier VARCHAR(200), IN pTaxRate DECIMAL(19,4))
BEGIN
  IF pTaxItemId > 0 THEN
    UPDATE Commerce_TaxRates SET TaxIdentifier = pTaxIdentifier, TaxQualifier = pTaxQualifier, TaxRate = pTaxRate
    WHERE TaxItemId = pTaxItemId AND PortalId = pPortalId;
    SELECT pTaxItemId;
  ELSE
    INSERT INTO Commerce_TaxRates (PortalId, ModuleId, TaxIdentifier, TaxQualifier, TaxRate) VALUES (pPortalId, pModuleId, pTaxIdentifier, pTaxQualifier, pTaxRate);
    SELECT LAST_INSERT_ID();
  END IF;
END //
CREATE OR REPLACE PROCEDURE Commerce_TaxRates_List(IN pPortalId INT, IN pModuleId INT)
BEGIN SELECT * FROM Commerce_TaxRates WHERE PortalId = pPortalId ORDER BY TaxIdentifier, TaxQualifier; END //
CREATE OR REPLACE PROCEDURE Commerce_TaxRates_Delete(IN pPortalId INT, IN pTaxItemId INT)
BEGIN DELETE FROM Commerce_TaxRates WHERE PortalId = pPortalId AND TaxItemId = pTaxItemId; END //
CREATE OR REPLACE PROCEDURE Commerce_TaxRates_GetRate(IN pPortalId INT, IN pModuleId INT, IN pCity VARCHAR(200), IN pState VARCHAR(200),
  IN pPostalCode VARCHAR(200), IN pCountry VARCHAR(200))
BEGIN
  SELECT TaxRate FROM Commerce_TaxRates WHERE PortalId = pPortalId AND (
    (TaxIdentifier = 0 AND TaxQualifier = pCity) OR (TaxIdentifier = 1 AND TaxQualifier = pState)
    OR (TaxIdentifier = 2 AND TaxQualifier = pPostalCode) OR (TaxIdentifier = 3 AND TaxQualifier = pCountry));
END //

-- Dashboard
CREATE OR REPLACE PROCEDURE Commerce_Dashboard_RecentCustomers(IN pPortalId INT)
BEGIN
  SELECT u.CreatedDate AS CreatedOnDate, CONCAT(COALESCE(u.FirstName, ''), ' ', COALESCE(u.LastName, '')) AS FullName, u.Email, u.UserID AS UserId
  FROM Users u WHERE EXISTS (SELECT 1 FROM Commerce_Orders o WHERE o.PortalId = pPortalId AND o.CustomerId = u.UserID AND o.IsDeleted = 0)
  ORDER BY u.CreatedDate DESC LIMIT 10;
END //
CREATE OR REPLACE PROCEDURE Commerce_Dashboard_RecentPurchases(IN pPortalId INT)
BEGIN
  SELECT o.PurchaseDate, COALESCE((SELECT p.ProductName FROM Commerce_OrderDetails d JOIN Commerce_Products p ON p.ProductId = d.ProductId
      WHERE d.OrderId = o.OrderId LIMIT 1), '') AS ProductName, o.GrandTotal, o.OrderId
  FROM Commerce_Orders o WHERE o.PortalId = pPortalId AND o.IsDeleted = 0 ORDER BY o.PurchaseDate DESC LIMIT 10;
END //
CREATE OR REPLACE PROCEDURE Commerce_Dashboard_QuickSummary(IN pPortalId INT)
BEGIN
  SELECT
    COALESCE(SUM(CASE WHEN DATE(PurchaseDate) = CURDATE() THEN GrandTotal END), 0) AS DayTotal,
    COALESCE(SUM(CASE WHEN YEAR(PurchaseDate) = YEAR(CURDATE()) AND MONTH(PurchaseDate) = MONTH(CURDATE()) THEN GrandTotal END), 0) AS MonthTotal,
    COALESCE(SUM(CASE WHEN YEAR(PurchaseDate) = YEAR(CURDATE()) AND QUARTER(PurchaseDate) = QUARTER(CURDATE()) THEN GrandTotal END), 0) AS QuarterTotal,
    COALESCE(SUM(CASE WHEN YEAR(PurchaseDate) = YEAR(CURDATE()) THEN GrandTotal END), 0) AS YearTotal
  FROM Commerce_Orders WHERE PortalId = pPortalId AND IsDeleted = 0 AND IsPaid = 1;
END //
CREATE OR REPLACE PROCEDURE Commerce_Dashboard_PendingOrders(IN pPortalId INT)
BEGIN
  SELECT InvoiceNumber, DATEDIFF(NOW(), PurchaseDate) AS DaysPending, GrandTotal FROM Commerce_Orders
  WHERE PortalId = pPortalId AND IsDeleted = 0 AND IsPaid = 0 ORDER BY PurchaseDate LIMIT 10;
END //
CREATE OR REPLACE PROCEDURE Commerce_DashBoard_MonthBestProducts(IN pPortalId INT)
BEGIN
  SELECT p.ProductName, SUM(d.Qty) AS UnitsSold, SUM(d.SubTotal) AS TotalAmount FROM Commerce_OrderDetails d
  JOIN Commerce_Orders o ON o.OrderId = d.OrderId JOIN Commerce_Products p ON p.ProductId = d.ProductId
  WHERE o.PortalId = pPortalId AND o.IsDeleted = 0 AND YEAR(o.PurchaseDate) = YEAR(CURDATE()) AND MONTH(o.PurchaseDate) = MONTH(CURDATE())
  GROUP BY p.ProductName ORDER BY UnitsSold DESC LIMIT 10;
END //

-- Templates (Template holds the HTML body; the text body is the same template)
CREATE OR REPLACE PROCEDURE Commerce_Templates_Get(IN pTemplateId INT, IN pPortalId INT, IN pModuleId INT)
BEGIN
  SELECT TemplateId, PortalId, ModuleId, TemplateType, IsSystem, Subject, Title, Template, Template AS TemplateHTML, Template AS TemplateText,
    DateCreated, DateUpdated FROM Commerce_Templates WHERE TemplateId = pTemplateId AND PortalId = pPortalId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Templates_List(IN pPortalId INT, IN pModuleId INT)
BEGIN
  SELECT TemplateId, PortalId, ModuleId, TemplateType, IsSystem, Subject, Title, Template, Template AS TemplateHTML, Template AS TemplateText,
    DateCreated, DateUpdated FROM Commerce_Templates WHERE PortalId = pPortalId ORDER BY Title;
END //

-- Files
CREATE OR REPLACE PROCEDURE Commerce_Files_Save(IN pFileId CHAR(36), IN pFileName VARCHAR(400), IN pTitle VARCHAR(400), IN pDescription TEXT,
  IN pRequiresAgreement TINYINT, IN pRequiresRole TINYINT, IN pIsDeleted TINYINT, IN pFileData LONGBLOB, IN pFileSize INT,
  IN pContentType VARCHAR(200), IN pPortalId INT)
BEGIN
  DECLARE vId CHAR(36) DEFAULT pFileId;
  IF vId IS NULL OR vId = '00000000-0000-0000-0000-000000000000' THEN SET vId = UUID(); END IF;
  IF EXISTS (SELECT 1 FROM Commerce_Files WHERE FileId = vId) THEN
    UPDATE Commerce_Files SET FileName = pFileName, Title = pTitle, Description = pDescription, RequiresAgreement = pRequiresAgreement,
      RequiresRole = pRequiresRole, IsDeleted = pIsDeleted, FileData = pFileData, FileSize = pFileSize, ContentType = pContentType WHERE FileId = vId;
  ELSE
    INSERT INTO Commerce_Files (FileId, FileName, Title, Description, RequiresAgreement, RequiresRole, IsDeleted, FileData, FileSize, ContentType, PortalId)
    VALUES (vId, pFileName, pTitle, pDescription, pRequiresAgreement, pRequiresRole, pIsDeleted, pFileData, pFileSize, pContentType, pPortalId);
  END IF;
  SELECT FileId FROM Commerce_Files WHERE FileId = vId;
END //
CREATE OR REPLACE PROCEDURE Commerce_Files_Download(IN pFileId CHAR(36), IN pUserId INT)
BEGIN
  -- only a customer with a paid order for a product that carries the file
  SELECT f.* FROM Commerce_Files f WHERE f.FileId = pFileId AND f.IsDeleted = 0 AND EXISTS (
    SELECT 1 FROM Commerce_ProductFiles pf JOIN Commerce_OrderDetails d ON d.ProductId = pf.ProductId
    JOIN Commerce_Orders o ON o.OrderId = d.OrderId
    WHERE pf.FileId = f.FileId AND (o.CustomerId = pUserId OR o.UserId = pUserId) AND pUserId > 0 AND o.IsPaid = 1 AND o.IsDeleted = 0
      AND (pf.PurchaseDate IS NULL OR o.PurchaseDate >= pf.PurchaseDate));
END //
CREATE OR REPLACE PROCEDURE Commerce_Files_ListByProduct(IN pProductId CHAR(36))
BEGIN
  SELECT f.FileId, f.FileName, f.Title, f.Description, f.FileSize, f.ContentType, f.PortalId, pf.FileProductKey, pf.PurchaseDate
  FROM Commerce_ProductFiles pf JOIN Commerce_Files f ON f.FileId = pf.FileId WHERE pf.ProductId = pProductId AND f.IsDeleted = 0;
END //
CREATE OR REPLACE PROCEDURE Commerce_Files_OrderItem(IN pOrderDetailsId CHAR(36), IN pUserId INT)
BEGIN
  SELECT DISTINCT f.FileId, f.FileName, f.Title, f.Description, f.FileSize, f.ContentType FROM Commerce_Files f
  JOIN Commerce_ProductFiles pf ON pf.FileId = f.FileId JOIN Commerce_OrderDetails d ON d.ProductId = pf.ProductId
  JOIN Commerce_Orders o ON o.OrderId = d.OrderId WHERE d.OrderDetailsId = pOrderDetailsId AND (o.CustomerId = pUserId OR o.UserId = pUserId)
    AND o.IsPaid = 1 AND f.IsDeleted = 0;
END //
CREATE OR REPLACE PROCEDURE Commerce_Files_Delete(IN pFileId CHAR(36))
BEGIN DELETE FROM Commerce_ProductFiles WHERE FileId = pFileId; UPDATE Commerce_Files SET IsDeleted = 1 WHERE FileId = pFileId; END //
CREATE OR REPLACE PROCEDURE Commerce_File_LogSave(IN pFileId CHAR(36), IN pFileProductKey CHAR(36), IN pUserId INT, IN pIpAddress VARCHAR(50),
  IN pUserAgent VARCHAR(400), IN pReferrer VARCHAR(400))
BEGIN
  INSERT INTO Commerce_FileLog (FileId, FileProductKey, UserId, IpAddress, UserAgent, Referrer)
  VALUES (pFileId, pFileProductKey, pUserId, pIpAddress, LEFT(pUserAgent, 400), LEFT(pReferrer, 400));
END //
CREATE OR REPLACE PROCEDURE Commerce_Files_AddToProduct(IN pFileId CHAR(36), IN pProductId CHAR(36), IN pPurchaseDate DATETIME)
BEGIN
  DECLARE vKey CHAR(36) DEFAULT UUID();
  INSERT INTO Commerce_ProductFiles (FileProductKey, FileId, ProductId, PurchaseDate)
  VALUES (vKey, pFileId, pProductId, IF(pPurchaseDate < '1900-01-02', NULL, pPurchaseDate));
  SELECT FileProductKey FROM Commerce_ProductFiles WHERE FileProductKey = vKey;
END //

-- Customers
CREATE OR REPLACE PROCEDURE Commerce_Users_Search(IN pPortalId INT, IN pSearch VARCHAR(200))
BEGIN
  SELECT u.UserID AS UserId, u.Username, u.FirstName, u.LastName, u.DisplayName, u.Email FROM Users u
  WHERE u.Username LIKE pSearch OR u.Email LIKE pSearch OR u.FirstName LIKE pSearch OR u.LastName LIKE pSearch OR u.DisplayName LIKE pSearch
  ORDER BY u.Username LIMIT 50;
END //
CREATE OR REPLACE PROCEDURE Commerce_Customers_GetAddresses(IN pUserId INT)
BEGIN
  SELECT ShippingAddress AS ShipTo, BillingAddress AS BillTo FROM Commerce_Orders WHERE (CustomerId = pUserId OR UserId = pUserId) AND IsDeleted = 0
  UNION SELECT ShippingAddress, BillingAddress FROM Commerce_Cart WHERE UserId = pUserId AND pUserId > 0;
END //

DELIMITER ;

-- The module and its controls
CALL RegisterModuleControl('Commerce', '', 'DesktopModules/DrameTra/Commerce/View.ascx', 'Commerce', 0);
CALL RegisterModuleControl('Commerce', 'Edit', 'DesktopModules/DrameTra/Commerce/ControlPanel.ascx', 'Control Panel', 1);

-- A few products, a discount code, a tax rate and the e-mail templates (portal 0)
INSERT INTO Commerce_ProductGroups (ProductGroupId, PortalId, ModuleId, GroupName, SortOrder) VALUES (1, 0, -1, 'Books', 1), (2, 0, -1, 'Software', 2);
INSERT INTO Commerce_Products (ProductId, PortalId, ModuleId, ProductGroupId, ProductSKU, ProductName, ProductDescription, Price, SortOrder, Taxable, ShipFee, PostOrderInstructions, InstructionsEnabled) VALUES
  ('11111111-1111-1111-1111-111111111111', 0, -1, 1, 'BOOK1', 'Field Guide', 'A field guide to the garden.', 20.0000, 1, 1, 2.5000, '', 0),
  ('22222222-2222-2222-2222-222222222222', 0, -1, 2, 'SOFT1', 'Planner Download', 'A planner you download after paying.', 15.0000, 2, 0, 0, 'Your files: [DOWNLOADS]', 1),
  ('33333333-3333-3333-3333-333333333333', 0, -1, 1, 'SHIRT1', 'Printed Shirt', 'A shirt printed in your size.', 12.5000, 3, 1, 0, '', 0);
INSERT INTO Commerce_Properties (PortalId, ObjectType, ObjectOwnerKey, PropertyName, DataType, DefaultValue, IsRequired, IsEnabled, ValidationExpression, SortPriority) VALUES
  (0, 0, '33333333-3333-3333-3333-333333333333', 'ShirtSize', 'text', '', 1, 1, '^(S|M|L|XL)$', 1);
INSERT INTO Commerce_Discounts (PortalId, ModuleId, StartDate, EndDate, Description, DiscountAmount, DiscountPercent, UserMaxUsage, TotalMaxUsage, Active, Restriction, DiscountCode, DiscountCodeRequired) VALUES
  (0, -1, '2000-01-01', '2099-12-31', 'Ten percent off', 0, 10.0000, 100, 1000, 1, 0, 'SAVE10', 1);
INSERT INTO Commerce_TaxRates (PortalId, ModuleId, TaxIdentifier, TaxQualifier, TaxRate) VALUES (0, -1, 1, 'WA', 8.0000);
INSERT INTO Commerce_Templates (TemplateId, PortalId, ModuleId, TemplateType, IsSystem, Title, Subject, Template) VALUES
  (1, 0, -1, 0, 1, 'Receipt', 'Your order [ORDER:INVOICENUMBER] at [PORTAL:PORTALNAME]',
   '<p>Dear [USER:FIRSTNAME] [USER:LASTNAME],</p><p>thank you for order [ORDER:INVOICENUMBER] of [ORDER:PURCHASEDATE].</p><table>[ORDER:ORDERDETAILSLIST]<tr><td>[ORDERDETAILS:PRODUCTNAME]</td><td>[ORDERDETAILS:QTY]</td><td>[ORDERDETAILS:SUBTOTAL]</td></tr>[/ORDER:ORDERDETAILSLIST]</table><p>Total: [ORDER:GRANDTOTAL]</p><p>Bill to: [ORDER:BILLINGADDRESS]</p>'),
  (2, 0, -1, 0, 1, 'Order pending', 'Order [ORDER:INVOICENUMBER] is waiting for payment', '<p>Dear [USER:FIRSTNAME], order [ORDER:INVOICENUMBER] ([ORDER:GRANDTOTAL]) waits for your payment by [ORDER:PAYMENTMETHOD].</p>'),
  (3, 0, -1, 0, 1, 'Welcome', 'Welcome to [PORTAL:PORTALNAME]', '<p>Dear [USER:FIRSTNAME], your account [USER:USERNAME] is ready.</p>'),
  (4, 0, -1, 0, 1, 'Admin notice', 'New order [ORDER:INVOICENUMBER]', '<p>Order [ORDER:INVOICENUMBER] by [ORDER:CUSTOMERNAME]: [ORDER:GRANDTOTAL] ([ORDER:PAYMENTMETHOD]).</p>');
INSERT INTO Commerce_Settings (PortalId, ModuleId, SettingName, SettingValue) VALUES
  (0, -1, 'ReceiptEmailTemplate', '1'), (0, -1, 'OrderPendingEmailTemplate', '2'), (0, -1, 'CustomerWelcomeTemplate', '3'),
  (0, -1, 'AdminNotifyTemplate', '4'), (0, -1, 'PaymentAssembly', 'DotNetNuke.Professional.Commerce.PaymentGateway'),
  (0, -1, 'PaymentClass', 'DotNetNuke.Professional.Commerce.PaymentGateway.GatewayStandIn');
