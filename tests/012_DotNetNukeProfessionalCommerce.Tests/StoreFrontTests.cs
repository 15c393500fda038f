/*
 * Checks the store's public side: product listing and pages, carts filled by URL and by the AJAX
 * service, discount codes, the properties form, the mini cart, and the first-run notice.
 * InstalledStore is created once for the "store" collection and captures the page before and after
 * the administrator's first control panel visit; tests in that collection, ControlPanelTests
 * included, never run in parallel. Each test opens its own anonymous or signed-in visitor so carts
 * stay apart, but rows written straight into the database persist, and tests that change shared
 * product or discount rows undo that in finally blocks. The totals traced below use BOOK1 at 20.00
 * and SOFT1 at 15.00, as the listing and cart totals show.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Commerce.Tests
{
    /// <summary>Opens the store page before and after the administrator's first visit to the control panel (first run).</summary>
    public class InstalledStore
    {
        /// <summary>
        /// The order matters: the anonymous page is captured before the administrator opens the
        /// control panel, and that visit is what makes the later page lose the first-install text.
        /// </summary>
        public InstalledStore()
        {
            BeforeFirstRun = Store.Open().Html;
            var admin = Store.Open("admin", "admin123!");
            ControlPanel = admin.Page("ctl=Edit&mid=" + admin.ModuleId);
            AfterFirstRun = Store.Open().Html;
        }

        public string BeforeFirstRun { get; private set; }
        public string ControlPanel { get; private set; }
        public string AfterFirstRun { get; private set; }
    }

    /// <summary>
    /// Binds the collection name "store" to the fixture, so every class marked with that name
    /// shares one InstalledStore.
    /// </summary>
    [CollectionDefinition("store")]
    public class StoreCollection : ICollectionFixture<InstalledStore>
    {
    }

    [Collection("store")]
    public class StoreFrontTests
    {
        private readonly InstalledStore _store;

        public StoreFrontTests(InstalledStore store)
        {
            _store = store;
        }

        [Fact]
        public void FirstRun_StoreShowsFirstInstallTextUntilControlPanelRan()
        {
            Assert.Contains("The store is not set up yet", _store.BeforeFirstRun);
            Assert.DoesNotContain("The store is not set up yet", _store.AfterFirstRun);
            Assert.Contains("Welcome to your new store: check its settings.", _store.ControlPanel);
            // The first control panel visit leaves IsInstalled stored as "True" for portal 0.
            Assert.Equal("True", SiteDatabase.Scalar("SELECT SettingValue FROM Commerce_Settings WHERE PortalId = 0 AND SettingName = 'IsInstalled'"));
        }

        [Fact]
        public void ProductList_ShowsProductsThroughTheTemplate()
        {
            var html = _store.AfterFirstRun;
            Assert.Contains("<h3 class=\"apGroup\">Books</h3>", html);
            Assert.Contains("data-sku=\"BOOK1\"", html);
            Assert.Contains("Field Guide", html);
            Assert.Contains("$20.00", html);
            Assert.Contains("addItem('SOFT1')", html);
        }

        [Fact]
        public void ProductPages_GroupAndDetailPagesOfferBuyNow()
        {
            var visitor = Store.Open();
            var group = visitor.Page("apgroup=Software");
            Assert.Contains("addItem('SOFT1')", group);
            var detail = visitor.Page("approd=SHIRT1");
            Assert.Contains("data-sku=\"SHIRT1\"", detail);
            Assert.Contains("addItem('SHIRT1')", detail);
            // Checks that no unreplaced template token reaches either page.
            Assert.DoesNotContain("[PRODUCTINFO:", group + detail);
            // Limits SHIRT1 to role 1, so the anonymous visitor no longer gets its detail. The
            // finally block clears the limit for other tests.
            SiteDatabase.Execute("UPDATE Commerce_Products SET AllowedRoles = '1;' WHERE ProductSKU = 'SHIRT1'");
            try
            {
                Assert.DoesNotContain("data-sku=\"SHIRT1\"", visitor.Page("approd=SHIRT1"));
            }
            finally
            {
                SiteDatabase.Execute("UPDATE Commerce_Products SET AllowedRoles = NULL WHERE ProductSKU = 'SHIRT1'");
            }
        }

        [Fact]
        public void ProductSource_ItemsOfTheSourceAreCartLinesOfTheirOwn()
        {
            // Creates its own table when missing, then empties and refills it each run.
            SiteDatabase.Execute("CREATE TABLE IF NOT EXISTS TestCatalog (Sku VARCHAR(50), Title VARCHAR(100), Cost DECIMAL(10,2))");
            SiteDatabase.Execute("DELETE FROM TestCatalog; INSERT INTO TestCatalog VALUES ('EXT1', 'Ext One', 5), ('EXT2', 'Ext Two', 7)");
            var admin = Store.Open("admin", "admin123!");
            // Points the store's product source at TestCatalog, using Sku, Title and Cost as the
            // id, name and price columns.
            admin.Send(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/adminhelper.ashx", new System.Net.Http.FormUrlEncodedContent(new Dictionary<string, string>
                { { "action", "39" }, { "ModuleId", admin.ModuleId.ToString() }, { "source", "TestCatalog" }, { "pid", "Sku" }, { "pn", "Title" }, { "pp", "Cost" } }));
            var visitor = Store.Open();
            visitor.Page("action=additem&prodadd=EXT1");
            visitor.Service("action", "add", "sku", "EXT2", "qty", "2");
            var cart = visitor.Service("action", "cart");
            Assert.Contains("\"ProductSku\":\"EXT1\"", cart);
            // 5.00 for EXT1 plus two EXT2 at 7.00 gives 19.00, so items added by URL and by the
            // service are both priced from the source table.
            Assert.Contains("\"SubTotal\":\"$19.00\"", cart);
        }

        [Fact]
        public void AddToCartByUrl_AddsTheQuantityAndShowsTheCart()
        {
            var visitor = Store.Open();
            var cart = visitor.Page("action=additem&prodadd=BOOK1&apqty=2");
            // Adding by URL redirects to the cart view.
            Assert.Contains("apv=cart", visitor.Url);
            // Whitespace is collapsed so the pattern can find the quantity span across line
            // breaks.
            Assert.Matches("Field Guide.*?<span>2</span>", Regex.Replace(cart, "\\s+", " "));
            // Two units at 20.00 give 40.00.
            Assert.Contains("$40.00", cart);
        }

        [Fact]
        public void Cart_ShownManyTimesLeavesTheSiteAnswering()
        {
            // Each view binds the cart's rows from a reader that the page never closes.
            var visitor = Store.Open();
            visitor.Page("action=additem&prodadd=BOOK1");
            for (int i = 0; i < 150; i++) visitor.Page("apv=cart");
            Assert.Matches("Field Guide.*?<span>1</span>", Regex.Replace(visitor.Page("apv=cart"), "\\s+", " "));
        }

        [Fact]
        public void AddToCartByUrl_UnreadableQuantityAddsOne()
        {
            var visitor = Store.Open();
            var cart = visitor.Page("action=additem&prodadd=BOOK1&apqty=two");
            // The unreadable quantity "two" results in one unit.
            Assert.Matches("Field Guide.*?<span>1</span>", Regex.Replace(cart, "\\s+", " "));
        }

        [Fact]
        public void AjaxAdd_AddsAKnownSkuAndRefusesAnUnknownOne()
        {
            var visitor = Store.Open();
            // An unknown SKU gets an empty body and leaves the cart empty.
            Assert.Equal("", visitor.Service("action", "add", "sku", "NO-SUCH-SKU"));
            Assert.Contains("\"items\":[]", visitor.Service("action", "cart"));
            Assert.Equal("{\"result\":true,\"hasProperties\":false}", visitor.Service("action", "add", "sku", "BOOK1", "qty", "3"));
            var cart = visitor.Service("action", "cart");
            Assert.Contains("\"ProductSku\":\"BOOK1\"", cart);
            // Three units at 20.00 give 60.00.
            Assert.Contains("\"SubTotal\":\"$60.00\"", cart);
        }

        [Fact]
        public void Cart_ChangesQuantityDeletesItemAndTotals()
        {
            var visitor = Store.Open();
            visitor.Service("action", "add", "sku", "BOOK1");
            visitor.Service("action", "add", "sku", "SOFT1");
            var cart = visitor.Service("action", "cart");
            Assert.Contains("\"SubTotal\":\"$35.00\"", cart);
            Assert.Contains("\"GrandTotal\":\"$35.00\"", cart);
            var item = Regex.Match(cart, "\"OrderItemId\":\"([^\"]+)\",\"ProductId\":\"[^\"]+\",\"ProductSku\":\"BOOK1\"").Groups[1].Value;
            // After this call the BOOK1 line shows Qty 2, so the subtotal becomes 2 × 20.00 +
            // 15.00 = 55.00.
            cart = visitor.Service("action", "qty", "cartitem", item, "prod", "BOOK1", "qty", "1", "count", "1");
            Assert.Contains("\"Qty\":\"2\"", cart);
            Assert.Contains("\"SubTotal\":\"$55.00\"", cart);
            Assert.Equal("{\"result\":true}", visitor.Service("action", "del", "cartitem", item));
            cart = visitor.Service("action", "cart");
            Assert.DoesNotContain("BOOK1", cart);
            // With BOOK1 deleted, only SOFT1's 15.00 remains.
            Assert.Contains("\"SubTotal\":\"$15.00\"", cart);
        }

        [Fact]
        public void DiscountCode_ValidCodeLowersTotalInvalidCodeIsRefused()
        {
            var visitor = Store.Open();
            visitor.Service("action", "add", "sku", "BOOK1", "qty", "2");
            // TotalUsageCount already equals TotalMaxUsage (5 of 5).
            SiteDatabase.Execute("INSERT INTO Commerce_Discounts (PortalId, ModuleId, Description, DiscountPercent, UserMaxUsage, TotalMaxUsage, TotalUsageCount, Active, DiscountCode) VALUES (0, -1, 'Used up', 50, 100, 5, 5, 1, 'USEDUP')");
            // An unknown code answers "{}", while a known but unusable code answers message text.
            Assert.Equal("{}", visitor.Service("action", "disc", "code", "NOT-A-CODE"));
            Assert.Equal("The discount code is not valid.", visitor.Service("action", "disc", "code", "USEDUP"));
            SiteDatabase.Execute("INSERT INTO Commerce_Discounts (PortalId, ModuleId, Description, DiscountPercent, UserMaxUsage, TotalMaxUsage, Active, DiscountCode) VALUES (0, -1, 'Buyers only', 10, 100, 100, 1, 'BUYERS')");
            // BUYERS requires an earlier purchase of product 2222 within a date window, and this
            // fresh visitor has none.
            SiteDatabase.Execute("INSERT INTO Commerce_DiscountReqProducts (DiscountId, ProductId, QualifyStartDate, QualifyEndDate) SELECT DiscountId, '22222222-2222-2222-2222-222222222222', '2020-01-01', '2030-01-01' FROM Commerce_Discounts WHERE DiscountCode = 'BUYERS'");
            Assert.Equal("The discount code is not valid.", visitor.Service("action", "disc", "code", "BUYERS"));
            Assert.Contains("\"Discount\":\"$0.00\"", visitor.Service("action", "cart"));
            // SAVE10 is not inserted here. The reply shows 4.00 taken off two units at 20.00,
            // leaving 36.00.
            var applied = visitor.Service("action", "disc", "code", "SAVE10");
            Assert.Contains("\"success\":\"true\"", applied);
            Assert.Contains("\"Discount\":\"$4.00\"", applied);
            Assert.Contains("\"GrandTotal\":\"$36.00\"", applied);
        }

        [Fact]
        public void DiscountCode_PercentCodeGivenWithSeveralUnitsTakesOffEveryUnit()
        {
            var visitor = Store.Open();
            visitor.Service("action", "add", "sku", "BOOK1", "qty", "2", "disc", "SAVE10");
            // 36.00 is the 40.00 for two units less the same 4.00 SAVE10 takes off in the test
            // above; taking off one unit's share only would leave 38.00.
            Assert.Contains("\"SubTotal\":\"$36.00\"", visitor.Service("action", "cart"));
        }

        [Fact]
        public void DiscountCode_RoleOnlyCodeLowersTheMembersCart()
        {
            SiteDatabase.Execute("INSERT INTO Commerce_Discounts (PortalId, ModuleId, Description, DiscountAmount, UserMaxUsage, TotalMaxUsage, Active, DiscountCode) VALUES (0, -1, 'Members code', 5, 100, 1000, 1, 'MEMBER5')");
            // Ties the fixed 5.00 code to role 1, which user1 must hold for the assertion below to
            // pass.
            SiteDatabase.Execute("INSERT INTO Commerce_DiscountReqRoles (DiscountId, RoleId) SELECT DiscountId, 1 FROM Commerce_Discounts WHERE DiscountCode = 'MEMBER5'");
            var member = Store.Open("user1", "user123!");
            member.Service("action", "add", "sku", "BOOK1");
            Assert.Contains("\"Discount\":\"$5.00\"", member.Service("action", "disc", "code", "MEMBER5"));
        }

        [Fact]
        public void DiscountCode_UsedUpToTheUsersLimitIsRefused()
        {
            // UserMaxUsage of 1 allows one past use per user.
            SiteDatabase.Execute("INSERT INTO Commerce_Discounts (PortalId, ModuleId, Description, DiscountPercent, UserMaxUsage, TotalMaxUsage, Active, DiscountCode) VALUES (0, -1, 'Once each', 10, 1, 1000, 1, 'ONCE')");
            var member = Store.Open("user1", "user123!");
            member.Service("action", "add", "sku", "BOOK1");
            Assert.Contains("\"success\":\"true\"", member.Service("action", "disc", "code", "ONCE"));
            // Records one past order of user1 carrying this discount, which reaches the per-user
            // limit without going through checkout.
            SiteDatabase.Execute("INSERT INTO Commerce_Orders (OrderId, ModuleId, PortalId, UserId, PurchaseDate, CustomerId, DiscountId) SELECT UUID(), -1, 0, u.UserID, NOW(), u.UserID, d.DiscountId FROM Users u, Commerce_Discounts d WHERE u.Username = 'user1' AND d.DiscountCode = 'ONCE'");
            Assert.Equal("The discount code is not valid.", member.Service("action", "disc", "code", "ONCE"));
        }

        [Fact]
        public void Properties_ProductWithPropertiesLeadsToTheFormWhichValidatesAndStores()
        {
            var visitor = Store.Open();
            var form = visitor.Page("action=additem&prodadd=SHIRT1");
            Assert.Contains("apv=properties", visitor.Url);
            // The field name ends with a GUID. Its last 36 characters, the length of a GUID's
            // text, are the cart line's OrderItemId used in the queries below.
            var field = Regex.Match(form, "name=\"(approp_Prop-\\d+-[0-9a-f-]+)\"").Groups[1].Value;
            Assert.NotEqual("", field);
            var page = visitor.Url;
            visitor.Post(page, new Dictionary<string, string> { { "approp", "true" }, { field, "XXL" } });
            Assert.Contains("apv=properties", visitor.Url);
            // After "XXL" the visitor stays on the form and no OrderData is stored for the line.
            Assert.Null(SiteDatabase.Scalar("SELECT OrderData FROM Commerce_OrderTemp WHERE OrderItemId = @p0", field.Substring(field.Length - 36)) as string);
            visitor.Post(page, new Dictionary<string, string> { { "approp", "true" }, { field, "M" } });
            Assert.Contains("apv=cart", visitor.Url);
            // The accepted value is stored as CDATA inside the line's XML.
            Assert.Contains("<value><![CDATA[M]]></value>", (string)SiteDatabase.Scalar("SELECT OrderData FROM Commerce_OrderTemp WHERE OrderItemId = @p0", field.Substring(field.Length - 36)));
        }

        [Fact]
        public void MiniCart_ShowsCountAndTotal()
        {
            var visitor = Store.Open();
            visitor.Service("action", "add", "sku", "BOOK1", "qty", "2");
            visitor.Service("action", "add", "sku", "SOFT1");
            var html = visitor.Page("apv=mini_cart");
            // Two lines holding three units give a count of 2, and the total is 2 × 20.00 + 15.00
            // = 55.00.
            Assert.Contains("<span class=\"apMiniCount\">2</span>", html);
            Assert.Contains("<span class=\"apMiniTotal\">$55.00</span>", html);
        }
            [Fact]
        public void AutomaticDiscount_AppliesOnlyWhereItsRoleRuleHolds()
        {
            // DiscountCodeRequired 0 lets the discount apply without any code being entered.
            SiteDatabase.Execute("INSERT INTO Commerce_Discounts (PortalId, ModuleId, Description, DiscountAmount, UserMaxUsage, TotalMaxUsage, Active, DiscountCode, DiscountCodeRequired) VALUES (0, -1, 'Members save', 3, 100, 1000, 1, 'MEMBERS', 0)");
            SiteDatabase.Execute("INSERT INTO Commerce_DiscountProducts (DiscountId, ProductId) SELECT DiscountId, '22222222-2222-2222-2222-222222222222' FROM Commerce_Discounts WHERE DiscountCode = 'MEMBERS'");
            SiteDatabase.Execute("INSERT INTO Commerce_DiscountReqRoles (DiscountId, RoleId) SELECT DiscountId, 1 FROM Commerce_Discounts WHERE DiscountCode = 'MEMBERS'");
            try
            {
                var visitor = Store.Open();
                visitor.Service("action", "add", "sku", "SOFT1");
                // The anonymous visitor holds no role 1 and pays the full 15.00.
                Assert.Contains("\"SubTotal\":\"$15.00\"", visitor.Service("action", "cart"));
                var member = Store.Open("user1", "user123!");
                member.Service("action", "add", "sku", "SOFT1");
                // 15.00 less the 3.00 amount gives 12.00.
                Assert.Contains("\"SubTotal\":\"$12.00\"", member.Service("action", "cart"));
            }
            finally
            {
                // Deactivated afterwards so later SOFT1 carts stay at 15.00.
                SiteDatabase.Execute("UPDATE Commerce_Discounts SET Active = 0 WHERE DiscountCode = 'MEMBERS'");
            }
        }
    }
}
