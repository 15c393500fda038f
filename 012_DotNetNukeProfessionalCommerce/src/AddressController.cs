/*
 * Builds address records for a commerce user from three sources: the user's profile fields,
 * address XML stored in order, cart or address rows, and an XML list kept in a named profile
 * property. LoadAddress is the shared reader that turns one address element into an AddressInfo.
 * AddAddress appends to the profile list and saves the profile. GetAddress falls back to profile
 * fields when no order address is found for a shopper.
 */
using DotNetNuke.Entities.Profile;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Xml;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class AddressController
    {
        /// <summary>
        /// Returns a "Default" address built from the profile first, but only when the user exists.
        /// It then adds one ShipTo and at most one BillTo for each Users_Addresses row. AddressType
        /// is set only here; LoadAddress leaves it empty.
        /// </summary>
        public List<AddressInfo> GetAddressesForUser(int PortalId, int UserId)
        {
            List<AddressInfo> l = new List<AddressInfo>();
            
            var uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(PortalId, UserId);
            AddressInfo ai = new AddressInfo();
            if (ui != null)
            {


                ai = new AddressInfo();
                ai.AddressType = "Default";
                ai.Address1 = ui.Profile.Street;
                ai.Name = ui.FirstName + " " + ui.LastName;
                ai.City = ui.Profile.City;
                ai.Region = ui.Profile.Region;
                ai.Country = ui.Profile.Country;
                ai.PostalCode = ui.Profile.PostalCode;

                l.Add(ai);
            }
            
            // The empty catch ends the loop on any read or parse error. Addresses gathered before
            // the error are still returned.
            using (IDataReader r = DataProvider.Instance().Users_Addresses(UserId))
            {
                try
                {
                    while (r.Read())
                    {
                        ai = new AddressInfo();

                        if (!string.IsNullOrEmpty(r["ShipTo"].ToString()))
                        {
                            
                            ai = this.LoadAddress(r["ShipTo"].ToString());
                            ai.AddressType = "ShipTo";
                            l.Add(ai);
                        }
                        // BillTo is skipped when its raw XML text equals ShipTo's, so a row whose
                        // two addresses are identical gives one entry. Text that differs only in
                        // whitespace counts as two addresses.
                        if (!string.IsNullOrEmpty(r["BillTo"].ToString()) && r["ShipTo"].ToString() != r["BillTo"].ToString())
                        {
                            ai = this.LoadAddress(r["BillTo"].ToString());
                            ai.AddressType = "BillTo";
                            l.Add(ai);
                        }
                    }
                }
                catch { }
                finally
                {
                    r.Close();
                }
            }
            return l;
        }

        /// <summary>
        /// Writes the same element names that LoadAddress reads, with each value passed through
        /// XSS.FilterInput. Phone, Address2, Company and Email are not written.
        /// </summary>
        public string AddressToXML(AddressInfo ai)
        {
            // <address>
            //  <name></name>
            //  <street></street>
            //  <city></city>
            //  <state></state>
            //  <postalcode></postalcode>
            //  <country></country>
            // </address>
            StringBuilder sb = new StringBuilder();
            sb.Append("<address>");
            sb.Append("<name>"); sb.Append(XSS.FilterInput(ai.Name)); sb.Append("</name>");
            sb.Append("<street>"); sb.Append(XSS.FilterInput(ai.Address1)); sb.Append("</street>");
            sb.Append("<city>"); sb.Append(XSS.FilterInput(ai.City)); sb.Append("</city>");
            sb.Append("<state>"); sb.Append(XSS.FilterInput(ai.Region)); sb.Append("</state>");
            sb.Append("<postalcode>"); sb.Append(XSS.FilterInput(ai.PostalCode)); sb.Append("</postalcode>");
            sb.Append("<country>"); sb.Append(XSS.FilterInput(ai.Country)); sb.Append("</country>");
            sb.Append("</address>");
            return sb.ToString(); ;
        }

        /// <summary>
        /// Returns null, not an empty list, when the property is empty or its root element has no
        /// children, so callers must check for null. Each child's OuterXml is parsed on its own by
        /// LoadAddress.
        /// </summary>
        public List<AddressInfo> GetUserAddresses(int PortalId, int UserId, string PropertyName)
        {
            var uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(PortalId, UserId);
            string x = ui.Profile.GetPropertyValue(PropertyName);
            if (string.IsNullOrEmpty(x))
            {
                x = "<addresses></addresses>";
            }
            XmlDocument addXDoc = new XmlDocument();
            // Clearing the resolver keeps LoadXml from fetching external resources referenced in
            // the stored text.
            addXDoc.XmlResolver = null;
            addXDoc.LoadXml(x);

            List<AddressInfo> lst = null;

            
            if (addXDoc != null)
            {
                XmlNode rootNode = addXDoc.DocumentElement;
                if (rootNode.HasChildNodes)
                {
                    lst = new List<AddressInfo>();
                    foreach (XmlNode n in rootNode.ChildNodes)
                    {
                        lst.Add(LoadAddress(n.OuterXml));
                    }
                }
            }
            return lst;

        }

        /// <summary>
        /// Reads the property, falls back to an empty addresses root, and appends through the
        /// string overload. It then stores the new XML in the profile and returns it.
        /// </summary>
        public string AddAddress(int portalId,int UserId, string propName, AddressInfo ai)
        {
            
            // get user profile property propname
            var uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(portalId, UserId);

            string x = ui.Profile.GetPropertyValue(propName);

            if (string.IsNullOrEmpty(x))
            {
                x = "<addresses></addresses>";
            }
            
            ProfileController pc = new ProfileController();
            string doc = this.AddAddress(x, ai);

            // Setting the property alone does not persist it; UpdateUserProfile is what saves it.
            ui.Profile.SetProfileProperty(propName, doc);
            ProfileController.UpdateUserProfile(ui);

            return doc;
        }


        /// <summary>
        /// Appends one address element under whatever root x already has. Values go through
        /// InnerText, so XmlDocument escapes them instead of filtering them as AddressToXML does.
        /// Only name, street, city, state, country and postalcode are kept. Country is written
        /// before postalcode, which LoadAddress accepts because it matches elements by name.
        /// </summary>
        public string AddAddress(string x, AddressInfo ai)
        {
            XmlDocument addXDoc = new XmlDocument();
            addXDoc.XmlResolver = null;
            if (!string.IsNullOrEmpty(x))
            {
                addXDoc.LoadXml(x);
            }
            
            if (addXDoc != null)
            {
                XmlNode rootNode = addXDoc.DocumentElement;

                XmlElement rootElement = addXDoc.CreateElement("address");

                XmlElement nameElement = addXDoc.CreateElement("name");
                nameElement.InnerText = ai.Name;
                rootElement.AppendChild(nameElement);

                XmlElement streetElement = addXDoc.CreateElement("street");
                streetElement.InnerText = ai.Address1;
                rootElement.AppendChild(streetElement);

                XmlElement cityElement = addXDoc.CreateElement("city");
                cityElement.InnerText = ai.City;
                rootElement.AppendChild(cityElement);

                XmlElement stateElement = addXDoc.CreateElement("state");
                stateElement.InnerText = ai.Region;
                rootElement.AppendChild(stateElement);

                XmlElement countryElement = addXDoc.CreateElement("country");
                countryElement.InnerText = ai.Country;
                rootElement.AppendChild(countryElement);

                XmlElement postalCodeElement = addXDoc.CreateElement("postalcode");
                postalCodeElement.InnerText = ai.PostalCode;
                rootElement.AppendChild(postalCodeElement);

                rootNode.AppendChild(rootElement);
            }

            return addXDoc.OuterXml;
        }


        /// <summary>
        /// An empty string gives a blank AddressInfo. Otherwise the root's child elements are
        /// copied by lowercase name and unknown ones are ignored. Malformed XML throws from
        /// LoadXml. Example:
        /// "&lt;address&gt;&lt;NAME&gt;A&lt;/NAME&gt;&lt;zip&gt;1&lt;/zip&gt;&lt;/address&gt;"
        /// gives Name "A" and a null PostalCode.
        /// </summary>
        public AddressInfo LoadAddress(string x)
        {
            if (string.IsNullOrEmpty(x))
            {
                return new AddressInfo();
            }
            else
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(x);
            
                AddressInfo ai = null;

                if (doc != null)
                {
                    ai = new AddressInfo();
                    XmlNode rootNode = doc.DocumentElement;
                    foreach (XmlNode n in rootNode.ChildNodes)
                    {
                        // Lowercasing makes the element names case-insensitive, so "Street" and
                        // "street" both fill Address1.
                        switch (n.Name.ToLowerInvariant())
                        {
                            case "name":
                                ai.Name = n.InnerText;
                                break;
                            case "street":
                                ai.Address1 = n.InnerText;
                                break;
                            case "city":
                                ai.City = n.InnerText;
                                break;
                            case "state":
                                ai.Region = n.InnerText;
                                break;
                            case "country":
                                ai.Country = n.InnerText;
                                break;
                            case "postalcode":
                                ai.PostalCode = n.InnerText;
                                break;
                        }
                    }
                }

                return ai;
            }
        }

        /// <summary>
        /// Looks up the shopper's orders, sorted by PurchaseDate descending, and takes the address
        /// XML from the column named by AddressType. If nothing is found or any error occurs, it
        /// builds the address from the shopper's names and profile, including the telephone.
        /// </summary>
        public AddressInfo GetAddress(string AddressType, int PortalId, Shopper u)
        {
            string x = string.Empty;
            try
            {
                using (IDataReader r = DataProvider.Instance().Orders_ListByCustomer(-1, PortalId, 0, 1, "DESC", "PurchaseDate", u.UserId, -1))
                {
                    // The first row of the first result set is read and discarded; NextResult then
                    // moves to the set holding the order rows.
                    r.Read();
                    r.NextResult();
                    // If several rows come back, x ends up holding the last row's value.
                    while (r.Read())
                    {
                        x = r[AddressType].ToString(); ;
                    }
                    r.Close();
                }
            }
            catch { }

            if (!string.IsNullOrEmpty(x))
            {
                return this.LoadAddress(x);
            }
            else
            {
                AddressInfo ai = new AddressInfo();
                ai.Name = u.FirstName + " " + u.LastName;
                ai.Address1 = u.Account.Profile.Street;
                ai.City = u.Account.Profile.City;
                ai.Region = u.Account.Profile.Region;
                ai.Country = u.Account.Profile.Country;
                ai.PostalCode = u.Account.Profile.PostalCode;
                ai.Phone = u.Account.Profile.Telephone;

                return ai;
            }
        }


        /// <summary>
        /// Maps "BillTo" and "ShipTo" to the cart columns BillingAddress and ShippingAddress; any
        /// other value is used as the column name unchanged. Unlike the shopper overload, this one
        /// has no fallback. It returns null when the cart has no row, the column is empty, or
        /// reading fails.
        /// </summary>
        public AddressInfo GetAddress(int CartId, int PortalId, string AddressType)
        {
            string x = string.Empty;
            try
            {
                if (AddressType == "BillTo")
                {
                    AddressType = "BillingAddress";
                }
                if (AddressType == "ShipTo")
                {
                    AddressType = "ShippingAddress";
                }
                using (IDataReader r = DataProvider.Instance().CartGet(CartId, PortalId))
                {
                    while (r.Read())
                    {
                        // If several cart rows come back, the last row's value wins.
                        x = r[AddressType].ToString();
                    }                    
                    r.Close();
                }
            }
            catch { }

            if (!string.IsNullOrEmpty(x))
            {
                return this.LoadAddress(x);
            }
            else
            {
                return null;
            }
        }
    }
}
