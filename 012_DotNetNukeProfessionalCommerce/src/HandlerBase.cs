/*
 * Gives each store handler a shared start. ProcessRequest gathers the query string, the form and a
 * JSON body into one case-insensitive table, where later sources overwrite earlier keys. It then
 * fixes the portal, module and user, and takes a shopper and cart from a posted amapck value. When
 * AdminRequired is set and the user is neither a super user nor a portal administrator, it ends
 * the response with 403. ShopperId and CartKey read the saved context, so they work only after
 * ProcessRequest has run.
 */
using System;
using System.Collections;
using System.IO;
using System.Web;
using System.Web.SessionState;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Base of the store's handlers: reads the request's parameters (query, form, or a JSON body)
    /// into Params, knows the portal, module, user, shopper and cart (from the posted amapck key,
    /// else the session), and refuses a non-administrator where AdminRequired is set.
    /// </summary>
    public class HandlerBase : IHttpHandler, IRequiresSessionState
    {
        /// <summary>
        /// Saved by ProcessRequest; ShopperId and CartKey read it, so reading them earlier throws
        /// NullReferenceException.
        /// </summary>
        private HttpContext _context;
        /// <summary>
        /// Guid.Empty means not yet known; it is set from amapck or from the session.
        /// </summary>
        private Guid _shopperId = Guid.Empty;
        /// <summary>
        /// Null means the session has not been read yet.
        /// </summary>
        private string _cartKey;

        public bool AdminRequired { get; set; }
        public bool IsValid { get; private set; }
        public Hashtable Params { get; private set; }
        public PortalSettings PS { get; private set; }
        public int PortalId { get; private set; }
        public int ModuleId { get; private set; }
        public int UserId { get; private set; }

        /// <summary>
        /// The instance holds per-request state, so ASP.NET must not reuse it for another request.
        /// </summary>
        public bool IsReusable
        {
            get { return false; }
        }

        /// <summary>The store's settings as saved now (read through the settings cache).</summary>
        public CommerceSettings Settings
        {
            get { return new CommerceSettings(PortalId, ModuleId); }
        }

        public Shopper CurrentUser
        {
            // Anonymous requests (UserId -1) give a Shopper built from null.
            get { return new Shopper(UserId > 0 ? DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo() : null); }
        }

        public Guid ShopperId
        {
            get
            {
                // Without a session the id stays Guid.Empty. The first read in a session creates a
                // guid and stores it, so an anonymous visitor keeps one shopper id across
                // requests.
                if (_shopperId == Guid.Empty && _context.Session != null)
                {
                    if (_context.Session["ShopperId"] == null)
                    {
                        _context.Session["ShopperId"] = Guid.NewGuid();
                    }
                    _shopperId = (Guid)_context.Session["ShopperId"];
                }
                return _shopperId;
            }
        }

        public string CartKey
        {
            get
            {
                // The session is read once and then cached in the field; an empty string is
                // returned instead of null.
                if (_cartKey == null && _context.Session != null && _context.Session["CartKey"] != null)
                {
                    _cartKey = Convert.ToString(_context.Session["CartKey"]);
                }
                return _cartKey ?? string.Empty;
            }
            set
            {
                // Setting it updates both the field and, when there is one, the session, so later
                // requests read the same cart key.
                _cartKey = value;
                if (_context.Session != null)
                {
                    _context.Session["CartKey"] = value;
                }
            }
        }

        public virtual void ProcessRequest(HttpContext context)
        {
            _context = context;
            // Keys ignore case, so "mid" and "MID" address the same entry.
            Params = new Hashtable(StringComparer.OrdinalIgnoreCase);
            foreach (string key in context.Request.QueryString.AllKeys)
            {
                if (key != null) Params[key] = context.Request.QueryString[key];
            }
            // Form fields come after the query string, so a posted value replaces a query value of
            // the same name. For example, ?mid=1 with posted mid=2 gives 2; JSON body entries then
            // replace both.
            foreach (string key in context.Request.Form.AllKeys)
            {
                if (key != null) Params[key] = context.Request.Form[key];
            }
            // Matching by prefix lets "application/json; charset=utf-8" qualify too.
            if (context.Request.ContentType != null && context.Request.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase))
            {
                // The whole body is read, and an empty body adds nothing.
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                if (!string.IsNullOrEmpty(body))
                {
                    foreach (DictionaryEntry entry in JSON.JSONToHashTable(body))
                    {
                        Params[entry.Key] = entry.Value;
                    }
                }
            }

            PS = PortalController.GetCurrentPortalSettings();
            PortalId = PS.PortalId;
            int moduleId = -1;
            // ModuleId is preferred over mid, and -1 stays when neither is present. An unparsable
            // value such as "abc" makes TryParse set 0, not -1.
            if (Params["ModuleId"] != null) int.TryParse(Params["ModuleId"].ToString(), out moduleId);
            else if (Params["mid"] != null) int.TryParse(Params["mid"].ToString(), out moduleId);
            ModuleId = moduleId;

            UserInfo user = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo();
            // -1 stands for no signed-in user.
            UserId = user == null ? -1 : user.UserID;

            if (Params["amapck"] != null && !string.IsNullOrEmpty(Params["amapck"].ToString()))
            {
                try
                {
                    // The decoded value is split on '|': the first part becomes the shopper guid,
                    // the second the cart key. Without a '|' the cart key is set to empty.
                    string[] key = CartController.GetShopperId(Params["amapck"].ToString()).Split('|');
                    // If the first part is not a guid, the FormatException is swallowed before
                    // CartKey is touched, so the session values stay in use.
                    _shopperId = new Guid(key[0]);
                    CartKey = key.Length > 1 ? key[1] : string.Empty;
                }
                catch (FormatException)
                {
                }
            }

            // A request is valid unless the administrator check below fails.
            IsValid = true;
            // Only a super user or a member of the portal's administrator role passes when
            // AdminRequired is set.
            if (AdminRequired && (user == null || !(user.IsSuperUser || user.IsInRole(PS.AdministratorRoleName))))
            {
                IsValid = false;
                context.Response.StatusCode = 403;
                context.Response.ContentType = "text/plain";
                // The body is a small JSON object with result "failed" and a message. Response.End
                // then raises ThreadAbortException, so the request stops here.
                context.Response.Write("{" + JSON.Pair("result", "failed") + "," + JSON.Pair("message", "Invalid Request") + "}");
                context.Response.End();
            }
        }
    }
}
