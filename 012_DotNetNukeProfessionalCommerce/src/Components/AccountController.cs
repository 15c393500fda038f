/*
 * Turns posted form fields into either a new portal user or a saved cart address. Both methods
 * scan the request for keys that carry a prefix, strip the prefix and lowercase the rest. They
 * then check each resulting key against a configuration table whose entries are Hashtables holding
 * a "required" flag. HandleNewUser passes the collected fields to UserController.CreateUser and
 * returns the new user ID or -1. HandleAddress builds an escaped XML address string and stores it
 * through CartController.UpdateAddress.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Membership;
using DotNetNuke.UI.Utilities;
using DotNetNuke.Common.Utilities;

using System.Security;
using System.Text;

namespace DotNetNuke.Professional.Commerce.Components {
    public class AccountController {

        /// <summary>
        /// Returns the new user's ID, or -1 when no prefixed field was posted, a required field
        /// came in empty, or CreateUser returned null. Fields not listed in formConfig are still
        /// passed on to CreateUser; they only skip the required check. A required field absent from
        /// the request altogether is not detected here, since only posted keys are examined.
        /// </summary>
        public static int HandleNewUser(int PortalId, int ModuleId, NameValueCollection request, Hashtable formConfig) {
            UserController uc = new UserController();
            Hashtable userFields = formConfig;

            var newUser = new Dictionary<string, string>();

            bool hasAllRequired = true;

            foreach (string formKey in request.AllKeys) {
                if (formKey.StartsWith("apreg_")) {
                    // Replace removes every "apreg_" occurrence, and lowercasing makes the config
                    // lookup case-insensitive: "apreg_Email" becomes "email". Two posted keys that
                    // differ only in case map to the same key, and the Add below then throws
                    // ArgumentException.
                    string userKey = formKey.Replace("apreg_", string.Empty).ToLowerInvariant();
                    string value = request[formKey];
                    if (userFields.ContainsKey(userKey)) {
                        Hashtable hs = (Hashtable)userFields[userKey];
                        // bool.Parse needs the entry's "required" value to read "true" or "false"
                        // in any case; any other text throws FormatException.
                        if (bool.Parse(hs["required"].ToString()) && String.IsNullOrEmpty(value)) {
                            hasAllRequired = false;
                        }
                    }
                    newUser.Add(userKey, value);
                }
            }

            if (newUser.Count > 0 && hasAllRequired) {
                UserInfo user = uc.CreateUser(PortalId, ModuleId, newUser);
                return user == null ? -1 : user.UserID;
            }
            else {
                return -1;
            }

        }

        /// <summary>
        /// Validates the prefixed fields the same way as HandleNewUser, then saves the address only
        /// if at least one field was posted and every required one is filled; otherwise it returns
        /// without saving.
        /// </summary>
        public static void HandleAddress(string Prefix, Guid ShopperId, string CartKey, Shopper u, int PortalId, int ModuleId, NameValueCollection request, Hashtable formConfig) {
            Hashtable addressFields = formConfig;

            var address = new Dictionary<string, string>();

            bool hasAllRequired = true;

            foreach (string formKey in request.AllKeys) {

                if (formKey.StartsWith(Prefix)) {

                    string addressKey = formKey.Replace(Prefix, string.Empty).ToLowerInvariant();
                    string value = request[formKey];

                    if (addressFields.ContainsKey(addressKey)) {

                        Hashtable hs = (Hashtable)addressFields[addressKey];
                        if (bool.Parse(hs["required"].ToString()) && String.IsNullOrEmpty(value)) {

                            hasAllRequired = false;

                        }

                    }

                    address.Add(addressKey, value);

                }

            }

            // The dictionary serves only the checks above. The XML below reads six fixed keys
            // straight from the request: the prefix plus Name, Street, City, Region, PostalCode
            // and Country. An absent key gives an empty element. SecurityElement.Escape turns
            // characters such as < and & into XML entities, so values cannot break the markup.
            if (address.Count > 0 && hasAllRequired) {

                StringBuilder sAddress = new StringBuilder();
                sAddress.Append("<address>");

                sAddress.Append("<name>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "Name"]));
                sAddress.Append("</name>");

                sAddress.Append("<street>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "Street"]));
                sAddress.Append("</street>");

                sAddress.Append("<city>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "City"]));
                sAddress.Append("</city>");

                sAddress.Append("<state>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "Region"]));
                sAddress.Append("</state>");

                sAddress.Append("<postalcode>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "PostalCode"]));
                sAddress.Append("</postalcode>");

                sAddress.Append("<country>");
                sAddress.Append(SecurityElement.Escape(request[Prefix + "Country"]));
                sAddress.Append("</country>");

                sAddress.Append("</address>");

                // Any prefix containing "apship" saves a shipping address, so "apship_" selects
                // ShippingAddress; every other prefix saves the billing address.
                string addressType = "BillingAddress";
                if (Prefix.Contains("apship"))
                    addressType = "ShippingAddress";

                CartController.UpdateAddress(CartKey, ShopperId, PortalId, addressType, sAddress.ToString());

            }

        }

    }

}
