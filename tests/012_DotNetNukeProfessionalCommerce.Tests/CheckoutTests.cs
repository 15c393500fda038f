/*
 * Walks the store checkout over HTTP with the Store client, adding a product, registering or
 * posting addresses at the account step and choosing a payment method, then checks the database,
 * the mail folder and the returned HTML. The class belongs to the "store" xUnit collection, so its
 * tests do not run in parallel with others in that collection. Run adds a clock-based suffix to
 * every user name these tests create, so repeated runs against one database usually pick fresh
 * names. Card approvals and verified payment notifications are expected only while marker files
 * exist in App_Data, and each test that writes one deletes it in finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Commerce.Tests
{
    [Collection("store")]
    public class CheckoutTests
    {
        /// <summary>
        /// The InstalledStore fixture is taken but nothing from it is kept.
        /// </summary>
        public CheckoutTests(InstalledStore store)
        {
        }

        private static Dictionary<string, string> Registration(string user, string email)
        {
            var form = new Dictionary<string, string>
            {
                { "apreg", "Continue" }, { "apreg_Username", user }, { "apreg_Password", "shop123!" }, { "apreg_Email", email },
                { "apreg_FirstName", "Ada" }, { "apreg_LastName", "Buyer" }
            };
            // Billing (apreg_) and shipping (apship_) addresses match except the street, "<user>
            // Bill St" against "<user> Ship Rd", so a test can find the cart by the billing street
            // and check the shipping street on it.
            foreach (var prefix in new[] { "apreg_", "apship_" })
            {
                form[prefix + "Name"] = "Ada Buyer"; form[prefix + "Street"] = user + (prefix == "apreg_" ? " Bill St" : " Ship Rd");
                form[prefix + "City"] = "Seattle"; form[prefix + "Region"] = "WA"; form[prefix + "PostalCode"] = "98101"; form[prefix + "Country"] = "US";
            }
            return form;
        }

        /// <summary>A new visitor with the product in the cart registers at the account step and reaches payment.</summary>
        private static readonly string Run = (DateTime.Now.Ticks % 1000000).ToString();

        /// <summary>
        /// Adds the product, opens the account step and posts a new registration; the assertion
        /// makes sure every caller starts on the payment selection step.
        /// </summary>
        private static Store RegisteredShopper(string user, string sku = "BOOK1")
        {
            var shopper = Store.Open();
            shopper.Page("action=additem&prodadd=" + sku);
            shopper.Page("apv=account");
            shopper.Post(shopper.Url, Registration(user, user + "@example.com"));
            Assert.Contains("apv=payment_select", shopper.Url);
            return shopper;
        }

        private static string PlaceOrder(Store shopper, string method, params string[] extra)
        {
            var form = new Dictionary<string, string> { { "appay", method }, { "txtNotes", "" } };
            // Extra arguments are name/value pairs; the i + 1 < Length test silently skips a
            // trailing name that has no value.
            for (int i = 0; i + 1 < extra.Length; i += 2) form[extra[i]] = extra[i + 1];
            return shopper.Post(shopper.Url, form);
        }

        private static string[] Mails(string to)
        {
            var folder = Path.Combine(SiteClient.BuildFolder(), "mail");
            // Every .eml file whose text contains the address anywhere, or an empty array when the
            // mail folder is missing.
            return Directory.Exists(folder) ? Directory.GetFiles(folder, "*.eml").Select(File.ReadAllText).Where(m => m.Contains(to)).ToArray() : new string[0];
        }

        [Fact]
        public void Account_NewVisitorRegistersWithAddressesAndMovesToPayment()
        {
            var shopper = RegisteredShopper("buyer1" + Run);
            // Exactly one user must exist with both the new name and its e-mail.
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Users WHERE Username = @p0 AND Email = @p1", "buyer1" + Run, "buyer1" + Run + "@example.com")));
            // The cart row is found by its billing street and must hold the matching shipping
            // street.
            Assert.Contains("<street>buyer1" + Run + " Ship Rd</street>", (string)SiteDatabase.Scalar("SELECT ShippingAddress FROM Commerce_Cart WHERE BillingAddress LIKE @p0", "%<street>buyer1" + Run + " Bill St</street>%"));
            Assert.Contains("Field Guide", shopper.Html);
        }

        [Fact]
        public void Account_LoggedInUserPostsAddressesAndMovesToPayment()
        {
            var member = Store.Open("user1", "user123!");
            member.Page("action=additem&prodadd=BOOK1");
            member.Page("apv=account");
            var form = Registration("member" + Run, "unused@example.com");
            member.Post(member.Url, form);
            Assert.Contains("apv=payment_select", member.Url);
            Assert.Contains("<street>member" + Run + " Ship Rd</street>", (string)SiteDatabase.Scalar("SELECT ShippingAddress FROM Commerce_Cart WHERE BillingAddress LIKE @p0", "%<street>member" + Run + " Bill St</street>%"));
            // A signed-in member's addresses are saved, but no user is created from the
            // registration fields.
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Users WHERE Username = @p0", "member" + Run)));
        }

        [Fact]
        public void Account_TakenUserNameAndBadEmailAreRefused()
        {
            // One attempt uses an existing user name, the other a malformed e-mail; neither may
            // reach payment.
            foreach (var attempt in new[] { new[] { "user1", "someone@example.com" }, new[] { "buyer2" + Run, "not-an-email" } })
            {
                var visitor = Store.Open();
                visitor.Page("action=additem&prodadd=BOOK1");
                visitor.Page("apv=account");
                visitor.Post(visitor.Url, Registration(attempt[0], attempt[1]));
                Assert.DoesNotContain("apv=payment_select", visitor.Url);
            }
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Users WHERE Email IN ('someone@example.com', 'not-an-email')")));
        }

        [Fact]
        public void Service_LoginRefusesAWrongPasswordAndSendsAPasswordReminder()
        {
            var visitor = Store.Open();
            // The login reply carries result as the string "false" or "true"; the password reply
            // below carries a bare true.
            Assert.Contains("\"result\":\"false\"", visitor.Service("action", "login", "u", "user1", "p", "wrong"));
            Assert.Contains("\"result\":\"true\"", visitor.Service("action", "login", "u", "user1", "p", "user123!"));
            // Registers a user so the password reminder has an account and e-mail to send to.
            RegisteredShopper("buyer8" + Run);
            var other = Store.Open();
            Assert.Contains("\"result\":true", other.Service("action", "pass", "s", "buyer8" + Run));
            Assert.Contains(Mails("buyer8" + Run + "@example.com"), m => m.Contains("Subject: My Website password reminder"));
        }

        [Fact]
        public void CreditCard_GatewayDeclinesAndTheOrderStaysUnpaid()
        {
            var shopper = RegisteredShopper("buyer3" + Run);
            // The expiry is next year so the date itself is valid; with no approval marker present
            // the payment is declined.
            var page = PlaceOrder(shopper, "CC", "appay_CardNumber", "4111111111111111", "appay_ExpMonth", "12", "appay_ExpYear", (DateTime.Now.Year + 1).ToString(), "appay_CCV", "123");
            Assert.Contains("Declined", page);
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_Orders o JOIN Users u ON u.UserID = o.CustomerId WHERE u.Username = @p0 AND o.IsPaid = 1", "buyer3" + Run)));
            // The cart still holds the product after the decline.
            Assert.Contains("Field Guide", shopper.Page("apv=cart"));
        }

        [Fact]
        public void CreditCard_ApprovedPaymentSavesOrderMovesCartAndSendsReceipt()
        {
            var approve = Path.Combine(SiteClient.BuildFolder(), "site", "App_Data", "gateway.approve");
            // Makes sure App_Data exists before the marker file is written into it.
            Directory.CreateDirectory(Path.GetDirectoryName(approve));
            File.WriteAllText(approve, "approve");
            try
            {
                var shopper = RegisteredShopper("buyer4" + Run);
                shopper.Service("action", "disc", "code", "SAVE10");
                // The usage count is read after the code is applied, so the check below measures
                // only placing the order.
                var usage = Convert.ToInt64(SiteDatabase.Scalar("SELECT TotalUsageCount FROM Commerce_Discounts WHERE DiscountCode = 'SAVE10'"));
                PlaceOrder(shopper, "CC", "appay_CardNumber", "4111111111111111", "appay_ExpMonth", "12", "appay_ExpYear", (DateTime.Now.Year + 1).ToString(), "appay_CCV", "123");
                Assert.Contains("apv=finished", shopper.Url);
                var invoice = Regex.Match(shopper.Url, "apon=(\\d+)").Groups[1].Value;
                // Exactly one paid card order for this invoice, with the total the test expects
                // after the discount.
                Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_Orders WHERE InvoiceNumber = @p0 AND IsPaid = 1 AND PaymentMethod = 'CC' AND GrandTotal = 18", invoice)));
                Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_OrderDetails d JOIN Commerce_Orders o ON o.OrderId = d.OrderId WHERE o.InvoiceNumber = @p0", invoice)));
                // The cart no longer lists the bought product.
                Assert.DoesNotContain("Field Guide", shopper.Service("action", "cart"));
                Assert.Equal(usage + 1, Convert.ToInt64(SiteDatabase.Scalar("SELECT TotalUsageCount FROM Commerce_Discounts WHERE DiscountCode = 'SAVE10'")));
                // Single requires exactly one receipt mail naming this invoice.
                var receipt = Mails("buyer4" + Run + "@example.com").Single(m => m.Contains("Your order " + invoice));
                Assert.Contains("Field Guide", receipt);
                Assert.Contains("at My Website", receipt);
                Assert.Contains("Ada", receipt);
            }
            finally
            {
                // Removing the marker lets later tests see declines again.
                File.Delete(approve);
            }
        }

        [Fact]
        public void BankTransfer_SavesAnUnpaidOrderThatTheFinishedPageShows()
        {
            var shopper = RegisteredShopper("buyer5" + Run);
            PlaceOrder(shopper, "BANK TRANSFER");
            Assert.Contains("apv=finished", shopper.Url);
            var invoice = Regex.Match(shopper.Url, "apon=(\\d+)").Groups[1].Value;
            Assert.Contains("<span class=\"apInvoice\">" + invoice + "</span>", shopper.Html);
            Assert.Contains("Awaiting payment", shopper.Html);
            // A bank transfer order is saved but stays unpaid.
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsPaid FROM Commerce_Orders WHERE InvoiceNumber = @p0", invoice)));
        }

        [Fact]
        public void PurchaseOrder_IsRefusedWithoutANumberAndAZeroTotalOrderIsPaidAtOnce()
        {
            var shopper = RegisteredShopper("buyer6" + Run);
            PlaceOrder(shopper, "PO");
            // A purchase order without a number keeps the shopper on the payment selection step.
            Assert.Contains("apv=payment_select", shopper.Url);
            // The cart item's id is read from the cart service JSON, and its price and subtotal
            // are set to zero directly in the database, so the next order totals zero.
            SiteDatabase.Execute("UPDATE Commerce_OrderTemp SET Price = 0, SubTotal = 0 WHERE OrderItemId = @p0", Regex.Match(shopper.Service("action", "cart"), "\"OrderItemId\":\"([^\"]+)\"").Groups[1].Value);
            PlaceOrder(shopper, "PO", "txtPurchaseOrder", "PO-77");
            var invoice = Regex.Match(shopper.Url, "apon=(\\d+)").Groups[1].Value;
            // A zero-total purchase order is saved as paid at once and keeps its number.
            Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_Orders WHERE InvoiceNumber = @p0 AND IsPaid = 1 AND PaymentCustom2 = 'PO-77'", invoice)));
        }

        [Fact]
        public void PayPal_HandOffFormAndUnverifiedNotificationLeaveTheOrderUnpaid()
        {
            var admin = Store.Open("admin", "admin123!");
            // The admin points the module's payment settings at an endpoint on the test site and
            // sets the receiving account.
            admin.Post(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/adminhelper.ashx", new Dictionary<string, string>
                { { "action", "51" }, { "ModuleId", admin.ModuleId.ToString() }, { "PayPalURL", SiteClient.SiteUrl + "PayPalStandIn/webscr.ashx" }, { "PayPalId", "shop@example.com" } });
            var shopper = RegisteredShopper("buyer7" + Run);
            var handoff = PlaceOrder(shopper, "PP");
            Assert.Contains("apv=paypal", shopper.Url);
            var invoice = (string)SiteDatabase.Scalar("SELECT o.InvoiceNumber FROM Commerce_Orders o JOIN Users u ON u.UserID = o.CustomerId WHERE u.Username = @p0", "buyer7" + Run);
            Assert.Contains("name=\"amount\" id=\"amount\" value=\"20.00\"", handoff);
            Assert.Contains("name=\"invoice\" id=\"invoice\" value=\"" + invoice + "\"", handoff);
            var notify = Regex.Match(handoff, "name=\"notify_url\" id=\"notify_url\" value=\"([^\"]+)\"").Groups[1].Value;
            // The notify URL keeps its query URL-encoded, %3d for = and %26 for &.
            Assert.Equal(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/PayPalIPN.aspx?mid%3d" + shopper.ModuleId + "%26pid%3d0", notify);
            Assert.Contains("doc.action = '" + SiteClient.SiteUrl + "PayPalStandIn/webscr.ashx'", handoff);
            // Posted before the verified marker exists, this notification must leave the order
            // unpaid and log an invalid response.
            shopper.Post(notify, new Dictionary<string, string>
                { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "USD" }, { "business", "shop@example.com" }, { "payment_status", "Completed" }, { "txn_id", "T1" } });
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsPaid FROM Commerce_Orders WHERE InvoiceNumber = @p0", invoice)));
            Assert.Contains("INVALID PAYPAL RESPONSE", File.ReadAllText(Path.Combine(SiteClient.BuildFolder(), "site/DesktopModules/DrameTra/Commerce/exceptions.log")));
            var verified = Path.Combine(SiteClient.BuildFolder(), "site", "App_Data", "paypal.verified");
            File.WriteAllText(verified, "verified");
            try
            {
                // A Pending status does not mark the order paid.
                shopper.Post(notify, new Dictionary<string, string> { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "USD" }, { "business", "shop@example.com" }, { "payment_status", "Pending" }, { "txn_id", "T2" } });
                Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsPaid FROM Commerce_Orders WHERE InvoiceNumber = @p0", invoice)));
                // A wrong currency and then a wrong receiving account are both refused as well.
                shopper.Post(notify, new Dictionary<string, string> { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "EUR" }, { "business", "shop@example.com" }, { "payment_status", "Completed" }, { "txn_id", "T2" } });
                shopper.Post(notify, new Dictionary<string, string> { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "USD" }, { "business", "other@example.com" }, { "payment_status", "Completed" }, { "txn_id", "T2" } });
                Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsPaid FROM Commerce_Orders WHERE InvoiceNumber = @p0", invoice)));
                // The correct notification is posted twice with the same transaction id; the order
                // ends paid with that reference and exactly one successful mail log row.
                shopper.Post(notify, new Dictionary<string, string> { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "USD" }, { "business", "shop@example.com" }, { "payment_status", "Completed" }, { "txn_id", "T2" } });
                shopper.Post(notify, new Dictionary<string, string> { { "invoice", invoice }, { "custom", "1" }, { "mc_gross", "20.00" }, { "mc_currency", "USD" }, { "business", "shop@example.com" }, { "payment_status", "Completed" }, { "txn_id", "T2" } });
                Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT IsPaid FROM Commerce_Orders WHERE InvoiceNumber = @p0 AND PaymentRef = 'T2'", invoice)));
                Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_OrderPostLog l JOIN Commerce_Orders o ON o.OrderId = l.OrderId WHERE o.InvoiceNumber = @p0 AND l.ActionName = 'Email Sent' AND l.Status = 1", invoice)));
            }
            finally
            {
                File.Delete(verified);
            }
        }
            [Fact]
        public void Downloads_PaidOrderLinksItsFilesAndOnlyTheBuyerGetsThem()
        {
            var admin = Store.Open("admin", "admin123!");
            var upload = new System.Net.Http.MultipartFormDataContent();
            upload.Add(new System.Net.Http.StringContent("Planner"), "title");
            upload.Add(new System.Net.Http.ByteArrayContent(System.Text.Encoding.ASCII.GetBytes("planner pages")), "tmpUpload", "planner.txt");
            // Uploads a text file for the product with the given GUID; the reply is the new file's
            // id.
            var fileId = admin.Send(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/up.ashx?ModuleId=" + admin.ModuleId + "&prod=22222222-2222-2222-2222-222222222222", upload);
            Assert.Matches("^[0-9a-f-]{36}$", fileId);
            File.WriteAllText(Path.Combine(SiteClient.BuildFolder(), "site", "App_Data", "gateway.approve"), "approve");
            try
            {
                var shopper = RegisteredShopper("buyer9" + Run, "SOFT1");
                var finished = PlaceOrder(shopper, "CC", "appay_CardNumber", "4111111111111111", "appay_ExpMonth", "12", "appay_ExpYear", (DateTime.Now.Year + 1).ToString(), "appay_CCV", "123");
                Assert.Contains("viewer.ashx?fk=" + fileId, finished);
                // The buyer downloads the file's content through the viewer link.
                Assert.Equal("planner pages", shopper.Get(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/viewer.ashx?fk=" + fileId));
                // The download leaves exactly one row in the file log.
                Assert.Equal(1L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM Commerce_FileLog WHERE FileId = @p0", fileId)));
                // Another signed-in user gets an empty body for the same link.
                Assert.Equal("", Store.Open("user1", "user123!").Get(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/viewer.ashx?fk=" + fileId));
            }
            finally
            {
                File.Delete(Path.Combine(SiteClient.BuildFolder(), "site", "App_Data", "gateway.approve"));
            }
        }

        [Fact]
        public void MyOrders_ListsTheUsersOrdersOnTheirProfilePage()
        {
            var shopper = RegisteredShopper("buyer10" + Run);
            PlaceOrder(shopper, "OTHER");
            var invoice = Regex.Match(shopper.Url, "apon=(\\d+)").Groups[1].Value;
            var userId = SiteDatabase.Scalar("SELECT UserID FROM Users WHERE Username = @p0", "buyer10" + Run).ToString();
            Assert.Contains("<td class=\"apInvoice\">" + invoice + "</td>", shopper.Page("apv=myorders&userId=" + userId));
            // An anonymous visitor asking for the same user's orders page does not see the
            // invoice.
            Assert.DoesNotContain("apInvoice\">" + invoice, Store.Open().Page("apv=myorders&userId=" + userId));
        }
    }
}
