/*
 * Bridges the commerce code to the portal's user store: it looks users up, turns users and search
 * results into JSON text, and registers new accounts. Registration runs CreateUser →
 * QuickReg_CreateUser → GetNewUser → SendCreateUserNotifications. QuickReg_CreateUser validates a
 * key/value dictionary, fills a UserInfo with it and reports the outcome as a pipe-separated
 * string, and CreateUser parses the first field of that string back into a user or null. The
 * GetUserId... helpers supply the lookups that registration needs, and they return -1 or an empty
 * string when there is no single match. The class keeps no fields, so calls share no state beyond
 * the portal's own APIs.
 */
#region Usings

using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

using DotNetNuke;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Profile;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Security.Membership;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;

#endregion

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// A class for managing commerce user information.
    /// </summary>
    public class UserController
    {
        #region GetUser Functions
        /// <summary>
        /// Get the Commerce User Information
        /// </summary>
        /// <param name="portalId"></param>
        /// <param name="userId"></param>
        /// <returns></returns>
        public static Shopper GetShopper(int portalId, int userId)
        {
            // The lookup by id runs even for userId -1, but its result is then replaced by the
            // request's current user, so -1 selects whoever is signed in.
            var uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo u = uc.GetUser(portalId, userId);
            if (userId == -1)
            {
                u = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo();
            }
            return new Shopper(u);
        }
        #endregion
        #region Portal User Functions
        /// <summary>
        /// Convert a DORVATOR Userinfo object to a JSOn string
        /// </summary>
        /// <param name="u"></param>
        /// <returns></returns>
        public string UserInfoToJSON(UserInfo u)
        {
            // Builds a flat JSON object: six fixed user fields first, then one pair per portal
            // profile property in the collection's order; quoting of each pair is left to
            // JSON.Pair.
            StringBuilder sb = new StringBuilder();
            sb.Append("{");
            sb.Append(Utilities.JSON.Pair("UserID", u.UserID.ToString()));
            sb.Append(",");
            sb.Append(Utilities.JSON.Pair("Username", u.Username));
            sb.Append(",");
            sb.Append(Utilities.JSON.Pair("FirstName", u.FirstName.ToString()));
            sb.Append(",");
            sb.Append(Utilities.JSON.Pair("LastName", u.LastName.ToString()));
            sb.Append(",");
            sb.Append(Utilities.JSON.Pair("DisplayName", u.DisplayName.ToString()));
            sb.Append(",");
            sb.Append(Utilities.JSON.Pair("Email", u.Email.ToString()));
            sb.Append(",");
            
            // propContor counts the properties written so far, so a comma goes between pairs but
            // not after the last one; with 3 properties, commas follow only the 1st and the 2nd.
            var propContor = 0;
            foreach (ProfilePropertyDefinition p in u.Profile.ProfileProperties)
            {
                sb.Append(Utilities.JSON.Pair(p.PropertyName, p.PropertyValue));
                propContor += 1;
                if (propContor < u.Profile.ProfileProperties.Count)
                {
                    sb.Append(",");
                }
            }
            sb.Append("}");
            return sb.ToString();                        
        }
        #region Users_CreateUser
        /// <summary>
        /// Creates a new User on the Database
        /// </summary>
        /// <param name="PortalId"></param>
        /// <param name="ModuleId"></param>
        /// <param name="user"></param>
        /// <returns></returns>
        public UserInfo CreateUser(int PortalId, int ModuleId, Dictionary<string, string> user)
        {
            // The short overload logs the new user in if the account is approved.
            return CreateUser(PortalId, ModuleId, user, true);
        }
        /// <summary>
        /// Returns the stored UserInfo of the new account, or null on any rejection, so the caller
        /// never sees which error code QuickReg_CreateUser produced.
        /// </summary>
        public UserInfo CreateUser(int PortalId, int ModuleId, Dictionary<string, string> user, bool autoLogin)
        {
            var cs = new CommerceSettings(PortalId, ModuleId);
            string result = string.Empty;

            result = this.QuickReg_CreateUser(PortalId, ModuleId, user, autoLogin);

            if (string.IsNullOrEmpty(result))
            {
                return null;
            }
            else
            {
                string userResult = result;
                // result is either 'id|0|status' from a completed attempt or one of '-1|-1',
                // '-2|-1', '-3|-1', '-1|-2', '-3|-1|key' from a rejection; only a positive first
                // field counts as success, and the user is then reloaded by that id.
                string[] userInfo = userResult.Split(Convert.ToChar("|"));
                if (Convert.ToInt32(userInfo[0]) > 0)
                {
                    DotNetNuke.Entities.Users.UserController objUser = new DotNetNuke.Entities.Users.UserController();
                    UserInfo userInfo1 = objUser.GetUser(PortalId, Convert.ToInt32(userInfo[0]));
                    return userInfo1;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Validates the posted fields, fills in defaults for anything missing, creates the account
        /// and saves the profile properties. It reports through the returned string instead of
        /// throwing: a negative first field means the account was rejected before creation,
        /// otherwise the string is 'UserID|0|UserCreateStatus'. It can write default values back
        /// into the caller's dictionary.
        /// </summary>
        private string QuickReg_CreateUser(int PortalId, int ModuleId, Dictionary<string, string> user, bool autoLogin)
        {
            UserInfo u = new UserInfo();
            ProfilePropertyDefinitionCollection pCol = new ProfilePropertyDefinitionCollection();
            // The portal's profile definitions serve twice: to accept and validate keys outside
            // the fixed fields, and to drive the profile save after creation.
            pCol = ProfileController.GetPropertyDefinitionsByPortal(PortalId);
            ProfilePropertyDefinition pc = new ProfilePropertyDefinition();



            UserInfo userInfo = u;

            // The keys are copied into a list because the default branch assigns user[key], and
            // changing a dictionary while its Keys are being enumerated would throw.
            foreach (string key in new List<string>(user.Keys))
            {
                // Matching is on the lower-cased key, so 'Email' and 'email' both reach the email
                // case.
                switch (key.ToLowerInvariant())
                {
                    case "firstname":
                        userInfo.FirstName = XSS.FilterInput(user["firstname"]);
                        break;
                    case "lastname":
                        userInfo.LastName = XSS.FilterInput(user["lastname"]);
                        break;
                    case "username":
                        userInfo.Username = XSS.FilterInput(user["username"]);
                        break;
                    case "email":
                        userInfo.Email = XSS.FilterScripts(user["email"]);
                        break;
                    case "displayname":
                        userInfo.DisplayName = XSS.FilterInput(user["displayname"]);
                        break;
                    case "password":
                        // The password is taken unfiltered; if none is given, one is generated
                        // further down.
                        userInfo.Membership.Password = user["password"];
                        break;
                    case "city":
                        userInfo.Profile.City = XSS.FilterInput(user["city"]);
                        break;
                    case "region":
                        userInfo.Profile.Region = XSS.FilterInput(user["region"]);
                        break;
                    case "postalcode":
                        userInfo.Profile.PostalCode = XSS.FilterInput(user["postalcode"]);
                        break;
                    case "country":
                        userInfo.Profile.Country = XSS.FilterInput(user["country"]);
                        break;
                    default:
                        // Any other key is kept only if it names a portal profile property; other
                        // keys are ignored. A required property with an empty value stops
                        // registration with '-3|-1|key', for example '-3|-1|Phone'; the third
                        // field is what tells this apart from the invalid-email '-3|-1'.
                        if (pCol[key] != null)
                        {
                            pc = pCol[key];
                            if (pc.Required & string.IsNullOrEmpty(user[key]))
                            {
                                return "-3|-1|" + key;
                            }

                            // An empty optional value is replaced by the definition's default and
                            // written back into user, so the profile save after creation uses the
                            // same value.
                            if (string.IsNullOrEmpty(user[key]))
                                user[key] = pc.DefaultValue;
                            u.Profile.SetProfileProperty(key, XSS.FilterInput(user[key]));
                        }
                        break;
                }
            }

            u.PortalID = PortalId;

            try
            {
                // A country found by GeoIP for the request address overwrites any country taken
                // from the dictionary; any failure, such as having no current HTTP request, is
                // swallowed so registration goes on.
                u.Profile.Country = Utilities.GeoIP.GetCountry(System.Web.HttpContext.Current.Request.UserHostAddress, true, string.Empty, Utilities.CountryValueOptions.CountryName);
            }
            catch
            {
                // do nothing
            }

            // Because blnEmailValidate is false, the & test below is false whatever the lookup
            // returns, so '-2|-1' is not produced; the lookup still runs because & does not
            // short-circuit.
            bool blnEmailValidate = false;


            //        -1 = required field error (missing email)
            //        -2 = email in use
            //        -3 = invalid email format

            if (String.IsNullOrEmpty(u.Email))
            {
                //email is missing
                return "-1|-1";
            }

            if (GetUserIdByEmail(PortalId, u.Email) > 0 & blnEmailValidate)
            {
                return "-2|-1";
            }

            string txtEmailRegEx = string.Empty;
            // The portal's own email-validation pattern takes precedence; the built-in pattern is
            // used only when that setting is empty.
            txtEmailRegEx = Convert.ToString(UserModuleBase.GetSetting(PortalId, "Security_EmailValidation"));
            if (string.IsNullOrEmpty(txtEmailRegEx))
            {
                txtEmailRegEx = "^[a-zA-Z][\\w\\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\\w\\.-]*[a-zA-Z0-9]\\.[a-zA-Z][a-zA-Z\\.]*[a-zA-Z]$";
            }

            // Regex.Match succeeds on a match anywhere in the text unless the pattern is anchored;
            // the fallback pattern is anchored with ^ and $.
            Match matches = System.Text.RegularExpressions.Regex.Match(u.Email, txtEmailRegEx);

            if (!matches.Success)
            {
                //email format is invalid
                return "-3|-1";
            }

            // With no username given, the email becomes the username; the clash handling below
            // depends on this.
            if (String.IsNullOrEmpty(u.Username))
            {
                u.Username = u.Email;
            }


            // A taken username that differs from the email is an error ('-1|-2'); a taken username
            // that equals the email is rewritten from the email's local part instead.
            if (GetUserIdByUserName(PortalId, u.Username) > 0)
            {
                if (u.Username != u.Email)
                {
                    return "-1|-2";
                }
                else
                {
                    int intUser = -1;
                    if (!String.IsNullOrEmpty(u.Username))
                    {
                        // Keeps the text before the first '@' as the base name.
                        u.Username = u.Username.Substring(0, u.Username.IndexOf("@"));

                        string txtUsername = u.Username;
                        // Tries the bare local part first, then appends 1, 2 and so on: for the
                        // local part jo it checks jo, jo1, jo2 … and takes the first free name. x
                        // runs from 0 to 100, so there are at most 101 lookups.
                        for (int x = 0; x <= 100; x++)
                        {
                            intUser = GetUserIdByUserName(PortalId, txtUsername);

                            if (intUser > 0)
                            {
                                txtUsername = u.Username + (x + 1);
                            }
                            else
                            {
                                u.Username = txtUsername;
                                break;
                            }
                        }
                    }
                }


            }


            // The name fallbacks run in this order so that each can draw on the ones before it:
            // FirstName from DisplayName, DisplayName from FirstName, then DisplayName from the
            // username, then LastName from FirstName. For example, a DisplayName of 'Jo' alone
            // gives FirstName 'Jo' and LastName 'Jo'.
            if (String.IsNullOrEmpty(u.FirstName) & !String.IsNullOrEmpty(u.DisplayName))
            {
                u.FirstName = u.DisplayName;
            }

            if (!String.IsNullOrEmpty(u.FirstName) & String.IsNullOrEmpty(u.DisplayName))
            {
                u.DisplayName = u.FirstName;
            }

            if (String.IsNullOrEmpty(u.DisplayName))
            {
                // When the username is the email, only the part before '@' becomes the display
                // name.
                if (u.Username == u.Email)
                {
                    u.DisplayName = u.Username.Substring(0, u.Username.IndexOf("@"));
                }
                else
                {
                    u.DisplayName = u.Username;
                }
            }

            if (String.IsNullOrEmpty(u.FirstName))
            {
                u.FirstName = u.DisplayName;
            }

            if (String.IsNullOrEmpty(u.LastName))
            {
                u.LastName = u.FirstName;
            }

            // A missing password is replaced by a generated 7-character one, so the create call
            // below always receives a password.
            if (String.IsNullOrEmpty(u.Membership.Password))
            {
                u.Membership.Password = DotNetNuke.Entities.Users.UserController.GeneratePassword(7);
            }

            u.Profile.FirstName = u.FirstName;
            u.Profile.LastName = u.LastName;
            u.Email = u.Email;



            UserCreateStatus createStatus = UserCreateStatus.AddUser;

            // GetNewUser can return a different UserInfo object (through the by-ref CreateUser and
            // through ValidateUser), so the returned u is the one used from here on.
            u = GetNewUser(u, ref createStatus, autoLogin);

            if (createStatus == UserCreateStatus.Success)
            {

                // The profile properties are written again now that the account exists; each
                // lookup uses the lower-cased property name, and an empty value falls back to the
                // definition's default.
                user.Remove("FirstName");
                user.Remove("LastName");
                //Save Profile Properties
                foreach (ProfilePropertyDefinition p in pCol)
                {
                    string res = string.Empty;
                    if (user.ContainsKey(p.PropertyName.ToLowerInvariant()))
                    {
                        if (string.IsNullOrEmpty(user[p.PropertyName.ToLowerInvariant()]))
                        {
                            res = p.DefaultValue;
                        }
                        else
                        {
                            res = user[p.PropertyName.ToLowerInvariant()];
                        }
                        u.Profile.SetProfileProperty(p.PropertyName, XSS.FilterInput(res));
                    }
                }

                DotNetNuke.Entities.Users.UserController.UpdateUser(PortalId, u); //Once we've created the user...we need to save the profile data
            }


            // On this path the first field is u.UserID and the second is 0, for example
            // '57|0|Success'; a failed create also ends here, with its UserCreateStatus in the
            // third field.
            return u.UserID + "|0|" + createStatus;
        }

        /// <summary>
        /// Applies the portal's display-name format and approval rule, creates the account,
        /// validates it, sends the notifications and optionally logs the user in. createStatus is
        /// set by the portal's CreateUser and read by the caller.
        /// </summary>
        private UserInfo GetNewUser(UserInfo u, ref UserCreateStatus createStatus, bool autoLogin)
        {
            object userName = UserModuleBase.GetSetting(u.PortalID, "Security_DisplayNameFormat");

            if ((userName != null) && (!String.IsNullOrEmpty(Convert.ToString(userName))))
            {
                string displayName = Convert.ToString(userName);

                // The tokens are plain text replacements: the format '[FIRSTNAME] [LASTNAME]' with
                // the names Jo and Lee gives 'Jo Lee'. The result replaces any display name the
                // caller worked out.
                displayName = displayName.Replace("[FIRSTNAME]", u.FirstName);
                displayName = displayName.Replace("[LASTNAME]", u.LastName);
                displayName = displayName.Replace("[USERNAME]", u.Username);

                u.DisplayName = displayName;
            }

            var portalSettings = DotNetNuke.Entities.Portals.PortalController.GetCurrentPortalSettings();

            // Only public registration approves the account at once; private, verified and any
            // other mode leave it unapproved.
            if (portalSettings.UserRegistration == (int)Common.Globals.PortalRegistrationType.PublicRegistration)
            {
                u.Membership.Approved = true;
            }
            else
            {
                u.Membership.Approved = false;
            }

            // The plain password is kept here because ValidateUser needs it and because it is put
            // back on u after validation.
            string Password = u.Membership.Password;

            createStatus = DotNetNuke.Entities.Users.UserController.CreateUser(ref u);

            // Validation, notifications and login happen only after a successful create; on
            // failure, u is returned with only the settings applied above.
            if (createStatus == UserCreateStatus.Success)
            {
                //Update DisplayName to conform to Format
                DotNetNuke.Entities.Users.UserController.UpdateUser(u.PortalID, u);

                UserLoginStatus loginStatus = UserLoginStatus.LOGIN_FAILURE;
                // An unapproved user is validated without a verification code, so the
                // account stays unapproved until the admin or email step completes.
                string authenticationType = string.Empty;

                // If ValidateUser returns null, ?? keeps the created u, so the lines below always
                // have a user object.
                u = DotNetNuke.Entities.Users.UserController.ValidateUser(u.PortalID, u.Username, Password, authenticationType, portalSettings.PortalName, System.Web.HttpContext.Current.Request.UserHostAddress, ref loginStatus) ?? u;

                // The kept plain password is set on whichever object ValidateUser returned, before
                // the notifications are sent.
                u.Membership.Password = Password;
                this.SendCreateUserNotifications(portalSettings, u);

                if (autoLogin && u.Membership.Approved)
                {
                    // Login is attempted only for an approved user.
                    DotNetNuke.Entities.Users.UserController.UserLogin(u.PortalID, u, portalSettings.PortalName, System.Web.HttpContext.Current.Request.UserHostAddress, false);
                }
            }
            return u;
        }
        /// <summary>
        /// Writes a USER_CREATED event, mails the admin, then sends the user the mail that matches
        /// the registration type; any other registration type gets no user mail. Every exception is
        /// logged and swallowed, so a failed mail never fails the registration.
        /// </summary>
        private void SendCreateUserNotifications(DotNetNuke.Entities.Portals.PortalSettings settings, UserInfo user)
        {
            try
            {
                var objEventLog = new DotNetNuke.Services.Log.EventLog.EventLogController();
                objEventLog.AddLog(user, settings, user.UserID, user.Username, DotNetNuke.Services.Log.EventLog.EventLogController.EventLogType.USER_CREATED);
                //Send notification to Admin
                DotNetNuke.Services.Mail.Mail.SendMail(user, DotNetNuke.Services.Mail.MessageType.UserRegistrationAdmin, settings);
                switch ((Common.Globals.PortalRegistrationType)settings.UserRegistration)
                {
                    case Common.Globals.PortalRegistrationType.PrivateRegistration:
                        DotNetNuke.Services.Mail.Mail.SendMail(user, DotNetNuke.Services.Mail.MessageType.UserRegistrationPrivate, settings);
                        break;
                    case Common.Globals.PortalRegistrationType.PublicRegistration:
                        DotNetNuke.Services.Mail.Mail.SendMail(user, DotNetNuke.Services.Mail.MessageType.UserRegistrationPublic, settings);
                        break;
                    case Common.Globals.PortalRegistrationType.VerifiedRegistration:
                        DotNetNuke.Services.Mail.Mail.SendMail(user, DotNetNuke.Services.Mail.MessageType.UserRegistrationVerified, settings);
                        break;
                }
            }
            catch (Exception exc)
            {
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
            }
        }
        #endregion
        #region GetUserId...
        /// <summary>
        /// Returns the user id only when exactly one account has this email; no match or several
        /// matches give -1. A page size of int.MaxValue fetches every match in one page, and
        /// userResult receives the total count.
        /// </summary>
        internal static int GetUserIdByEmail(int PortalId, string txtEmail)
        {
            UserInfo obj = null;
            ArrayList objUsers = null;

            var userResult = new int();
            objUsers = DotNetNuke.Entities.Users.UserController.GetUsersByEmail(PortalId, txtEmail, 0, System.Int32.MaxValue, ref userResult);

            if ((objUsers != null) && objUsers.Count == 1)
            {
                obj = (UserInfo)objUsers[0];
                return obj.UserID;
            }
            else
            {
                return -1;
            }

        }
        /// <summary>
        /// Has the same contract as GetUserIdByEmail, but any exception during the lookup also
        /// gives -1, which registration then treats as a free username.
        /// </summary>
        internal static int GetUserIdByUserName(int PortalId, string txtUserName)
        {
            UserInfo obj = null;
            ArrayList objUsers = null;
            var userResult = new int();
            try
            {
                objUsers = DotNetNuke.Entities.Users.UserController.GetUsersByUserName(PortalId, txtUserName, 0, System.Int32.MaxValue, ref userResult);

                if ((objUsers != null) && objUsers.Count == 1)
                {
                    obj = (UserInfo)objUsers[0];
                    return obj.UserID;
                }
                else
                {
                    return -1;
                }
            }
            catch
            {
                return -1;
            }
        }
        /// <summary>
        /// Returns an empty string rather than null when the id is not found, as the two other
        /// by-id helpers below also do.
        /// </summary>
        internal static string GetUserNameByUserId(int PortalId, int UserId)
        {
            DotNetNuke.Entities.Users.UserController uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(PortalId, UserId);
            if (ui != null)
            {
                return ui.Username;
            }
            else
            {
                return string.Empty;
            }
        }
        internal static string GetUserDisplayNameByUserId(int PortalId, int UserId)
        {
            DotNetNuke.Entities.Users.UserController uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(PortalId, UserId);
            if (ui != null)
            {
                return ui.DisplayName;
            }
            else
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Returns an empty string when no user or several users match the name.
        /// </summary>
        internal static string GetUserDisplayNameByUserName(int PortalId, string txtUserName)
        {
            UserInfo obj = null;
            ArrayList objUsers = null;
            var userResult = new int();

            objUsers = DotNetNuke.Entities.Users.UserController.GetUsersByUserName(PortalId, txtUserName, 0, System.Int32.MaxValue, ref userResult);

            if ((objUsers != null) && objUsers.Count == 1)
            {
                obj = (UserInfo)objUsers[0];
                return obj.DisplayName;
            }
            else
            {
                return string.Empty;
            }
        }
        internal static string GetUserEmailByUserId(int PortalId, int UserId)
        {
            DotNetNuke.Entities.Users.UserController uc = new DotNetNuke.Entities.Users.UserController();
            UserInfo ui = uc.GetUser(PortalId, UserId);
            if (ui != null)
            {
                return ui.Email;
            }
            else
            {
                return string.Empty;
            }
        }
        #endregion
        /// <summary>
        /// Uses an exact, case-sensitive comparison through string == and returns true at the first
        /// match. A null array throws inside the loop, and that exception is rethrown as a plain
        /// Exception that carries only the original message.
        /// </summary>
        public static bool IsInRole(string[] sUserRoles, string sRoleName)
        {
            bool functionReturnValue = false;
            int iCount = 0;
            try
            {
                for (iCount = 0; iCount <= sUserRoles.Length - 1; iCount++)
                {
                    if (sUserRoles[iCount] == sRoleName)
                    {
                        functionReturnValue = true;
                        return functionReturnValue;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Turns each row of the search reader into a JSON object keyed by column name and places
        /// all of them in one array; DBNull becomes an empty string. Two rows give '[{...},{...}]'
        /// and no rows give '[]'.
        /// </summary>
        public string Users_Search(int PortalId, string Search)
        {
            var sb = new StringBuilder();
            var iRecord = 0;
            sb.Append("[");
            using (var dr = DataProvider.Instance().Users_Search(PortalId, Search))
            {
                while (dr.Read())
                {
                    sb.Append("{");
                    for (int i = 0; i <= dr.FieldCount - 1; i++)
                    {
                        if (dr.IsDBNull(i))
                        {
                            sb.Append(Utilities.JSON.Pair(dr.GetName(i).ToString(), string.Empty));
                        }
                        else
                        {
                            sb.Append(Utilities.JSON.Pair(dr.GetName(i).ToString(), dr[i].ToString()));
                        }
                        if (i < dr.FieldCount - 1)
                        {
                            sb.Append(",");
                        }
                    }
                    // Every row ends with '},'; after the loop the final comma is trimmed, but
                    // only if at least one row was written.
                    sb.Append("},");
                    iRecord++;
                }
                dr.Close();
            }

            if (iRecord > 0)
            {   //remove the last comma 
                sb.Remove(sb.Length - 1, 1);
            }

            sb.Append("]");
            return sb.ToString();
        }
    }
    #endregion
}
