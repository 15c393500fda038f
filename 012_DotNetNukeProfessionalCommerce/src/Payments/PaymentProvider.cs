using System;
using System.Collections.Generic;
using System.Runtime.Remoting;

namespace DotNetNuke.Professional.Commerce.Payments
{
    /// <summary>
    /// A card payment gateway. The store loads the gateway named by the settings PaymentAssembly and
    /// PaymentClass, fills in the payment and calls Authorize; Approved, AuthCode, TransactionId and
    /// Result tell the outcome.
    /// </summary>
    public abstract class PaymentProvider
    {
        public static PaymentProvider Instance(string assemblyName, string className)
        {
            ObjectHandle handle = Activator.CreateInstance(assemblyName, className);
            return (PaymentProvider)handle.Unwrap();
        }

        public string ServiceURL { get; set; }
        public string MerchantLogin { get; set; }
        public string MerchantPassKey { get; set; }
        public string Currency { get; set; }
        public bool TestMode { get; set; }
        public string InvoiceNumber { get; set; }
        public string OrderDescription { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Address { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string PostalCode { get; set; }
        public string Country { get; set; }
        public string CreditCardNumber { get; set; }
        public string CreditCardExp { get; set; }
        public string CreditCardCCV { get; set; }
        public string Amount { get; set; }
        public bool Approved { get; set; }
        public string AuthCode { get; protected set; }
        public string TransactionId { get; protected set; }
        public string Result { get; protected set; }

        /// <summary>Whether the gateway takes recurring (ARB) payments.</summary>
        public abstract bool SupportsARB { get; }

        public abstract List<string> SupportedCurrencies();

        public abstract void Authorize();

        public abstract void AuthorizeARB(DateTime startDate, string interval, int length, int occurrences, string name, bool testMode);
    }
}
