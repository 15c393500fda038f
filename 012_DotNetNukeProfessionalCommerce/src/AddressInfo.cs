/*
 * Holds one address as plain settable properties, filled by the address controller from profile
 * fields or address XML.
 */
using System;

namespace DotNetNuke.Professional.Commerce
{
    public class AddressInfo
    {
        public string Name { get; set; }
        public Guid AddressId { get; set; }
        public int UserId { get; set; }

        public string Company { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        /// <summary>
        /// Labels the source, such as "Default", "ShipTo" or "BillTo"; it is not stored in the XML.
        /// </summary>
        public string AddressType { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Region { get; set; }
        public string City { get; set; }
        public string PostalCode { get; set; }
        public string Country { get; set; }
        public string Phone { get; set; }
        public string Email { get; set; }
    }
}
