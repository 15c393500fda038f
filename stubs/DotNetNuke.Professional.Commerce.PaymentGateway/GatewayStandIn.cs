// Stand-in for a card payment gateway (billing service that can't be had): it answers unpaid (declined).
// Only a test's own call approves: the test creates the file App_Data/gateway.approve in the site.
using System;
using System.Collections.Generic;
using System.IO;
using System.Web.Hosting;
using DotNetNuke.Professional.Commerce.Payments;

namespace DotNetNuke.Professional.Commerce.PaymentGateway
{
    public class GatewayStandIn : PaymentProvider
    {
        public const string ApproveFile = "~/App_Data/gateway.approve";

        public override bool SupportsARB
        {
            get { return false; }
        }

        public override List<string> SupportedCurrencies()
        {
            return new List<string> { "USD", "CAD", "AUD", "GBP", "EUR" };
        }

        public override void Authorize()
        {
            string flag = HostingEnvironment.MapPath(ApproveFile);
            Approved = flag != null && File.Exists(flag);
            TransactionId = Approved ? Guid.NewGuid().ToString("N") : string.Empty;
            AuthCode = Approved ? TransactionId.Substring(0, 6).ToUpperInvariant() : string.Empty;
            Result = Approved ? "Approved" : "Declined: the payment was not approved.";
        }

        public override void AuthorizeARB(DateTime startDate, string interval, int length, int occurrences, string name, bool testMode)
        {
            Approved = false;
            Result = "Declined: recurring payments are not taken.";
        }
    }
}
