/*
 * Static helper for the document library with several jobs. It keeps per-request user and
 * configuration values in HttpContext.Items, and it works out a user's effective rights on folders
 * and categories from role and user associations. It signs and checks time-limited URL values,
 * maps stored file names to their on-disk form when secure files are on, and keeps document
 * versions. It also sends tracking and moderation mail on background threads. Request code must
 * set the properties (user, roles, admin role name, MailInfo, SecureFiles, PortalRootFolder)
 * before the other methods read them. Mail sending carries its inputs through ThreadStatic fields
 * into a new thread, where a lock makes the sends run one batch at a time.
 */
using System;
using System.Collections;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Text.RegularExpressions;

using System.IO;
using System.Text;
using System.Threading;
using System.Security.Cryptography;
using System.Globalization;

using DotNetNuke.Common;
using DotNetNuke.Security;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Mail;

using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// Every member is static. State lives in one of three places: the current request's Items,
    /// ThreadStatic fields, or a few process-wide statics (the URL key, the MD5 instance and the
    /// two mail locks).
    /// </summary>
    public class Security
    {
        #region "Enumerations"

        public enum DocumentModerateStatus
        {
            /// <summary>
            /// None is 0, which is the default value of an unset field of this enum type.
            /// </summary>
            None = 0,
            Submitted = 1,
            Revise = 2,
            Rejected = 3
        }

        #endregion

        #region "Constants"

        public const string DocmentNoDescriptionUpdate = "#NODESCRIPTIONUPDATE#";

        #endregion

        #region "Variables"

        private static string[] _sUserRoles = new string[] { "" };
        /// <summary>
        /// Key that URLEncode and URLDecode pass to the tamper-proof encoder. Both sides must use
        /// the same value, or every decode fails its MAC check.
        /// </summary>
        private static string _key = "YOUR-URL-SIGNING-KEY";
        /// <summary>
        /// Process-wide lock held by SendTrackMailThread, so tracking mails from different requests
        /// go out one batch at a time.
        /// </summary>
        private static readonly object _LockerTrackDoc = new object();
        /// <summary>
        /// Each thread sees its own copy of a ThreadStatic field. The mail methods set these fields
        /// on the request thread, and the thread-start lambdas set them again on the new thread,
        /// which would otherwise read its own unset copies.
        /// </summary>
        [ThreadStatic]
        private static int _iDocumentId = System.Int32.MinValue;
        [ThreadStatic]
        private static string _sMailSubject = string.Empty;
        [ThreadStatic]
        private static string _sMailBody = string.Empty;
        [ThreadStatic]
        private static string _sMailFrom = string.Empty;
        [ThreadStatic]
        private static string _sSMTPServer = string.Empty;
        [ThreadStatic]
        private static string _sSMTPAuthentication = string.Empty;
        [ThreadStatic]
        private static string _sSMTPUsername = string.Empty;
        [ThreadStatic]
        private static string _sSMTPPassword = string.Empty;
        [ThreadStatic]
        private static string _sPortalAlias = string.Empty;
        /// <summary>
        /// Separate process-wide lock for moderation mail, so tracking and moderation sends do not
        /// wait on each other.
        /// </summary>
        private static readonly object _LockerModerate = new object();
        [ThreadStatic]
        private static int _iDocumentModerateId = System.Int32.MinValue;
        [ThreadStatic]
        private static string _sDocumentName = string.Empty;
        [ThreadStatic]
        private static int _iFolderId = System.Int32.MinValue;
        [ThreadStatic]
        private static int _iDORVATORUserId = System.Int32.MinValue;
        [ThreadStatic]
        private static int _iPortalId = System.Int32.MinValue;
        [ThreadStatic]
        private static string _sMailModerateSubject = string.Empty;
        [ThreadStatic]
        private static string _sMailModerateBody = string.Empty;
        /// <summary>
        /// One MD5 instance shared by every thread. GetMD5 creates it on first use and HashText
        /// reuses it.
        /// </summary>
        private static System.Security.Cryptography.MD5 _oMD5;
        /// <summary>
        /// Chooses between the single-document path (_iDocumentId) and the multiple-document path
        /// (_sDocumentsIds) in SendTrackMailThread.
        /// </summary>
        [ThreadStatic]
        private static bool _bSendMultipleDocuments = false;
        [ThreadStatic]
        private static string[] _sDocumentsIds;
        /// <summary>
        /// When true, moderation mail goes to every moderator of the folder; when false, it goes
        /// only to the uploader.
        /// </summary>
        [ThreadStatic]
        private static bool _bSendModeratorsEmail = false;

        #endregion

        #region "Public Properties"

        /// <summary>
        /// Per-request flag stored under key dlUIA. Like most setters here, it adds the value only
        /// when the key is missing, so the first value set in a request wins and later sets are
        /// ignored. With nothing set the getter returns false. It reads HttpContext.Current
        /// directly, so it needs a current request.
        /// </summary>
        public static bool UserIsAuthenticated
        {
            get
            {
                if (HttpContext.Current.Items["dlUIA"] != null)
                {
                    return (bool)HttpContext.Current.Items["dlUIA"];
                }
                else
                {
                    return false;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUIA"))
                {
                    HttpContext.Current.Items.Add("dlUIA", value);
                }
            }
        }

        /// <summary>
        /// Same first-set-wins pattern under dlUISU. Together with membership in
        /// UserAdministratorRoleName, it grants every right in the two security methods.
        /// </summary>
        public static bool UserIsSuperUser
        {
            get
            {
                if (HttpContext.Current.Items["dlUISU"] != null)
                {
                    return (bool)HttpContext.Current.Items["dlUISU"];
                }
                else
                {
                    return false;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUISU"))
                {
                    HttpContext.Current.Items.Add("dlUISU", value);
                }
            }
        }

        /// <summary>
        /// Role name checked with PortalSecurity.IsInRole to grant all rights. It is an empty
        /// string when unset.
        /// </summary>
        public static string UserAdministratorRoleName
        {
            get
            {
                if (HttpContext.Current.Items["dlUARN"] != null)
                {
                    return (string)HttpContext.Current.Items["dlUARN"];
                }
                else
                {
                    return "";
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUARN"))
                {
                    HttpContext.Current.Items.Add("dlUARN", value);
                }
            }
        }

        /// <summary>
        /// Names of the current user's roles, compared case-insensitively with association role
        /// names. The default is a one-element array holding an empty string, not null. The null
        /// checks in the security methods therefore pass, and the loop compares against an empty
        /// name.
        /// </summary>
        public static string[] UserRoles
        {
            get
            {
                if (HttpContext.Current.Items["dlUR"] != null)
                {
                    return (string[])HttpContext.Current.Items["dlUR"];
                }
                else
                {
                    return new string[] { "" };
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUR"))
                {
                    HttpContext.Current.Items.Add("dlUR", value);
                }
            }
        }

        /// <summary>
        /// Stored under dlRFP with the first-set-wins rule; empty string when unset.
        /// </summary>
        public static string RootFolderPath
        {
            get
            {
                if (HttpContext.Current.Items["dlRFP"] != null)
                {
                    return (string)HttpContext.Current.Items["dlRFP"];
                }
                else
                {
                    return "";
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlRFP"))
                {
                    HttpContext.Current.Items.Add("dlRFP", value);
                }
            }
        }

        /// <summary>
        /// Unlike the first-set-wins properties, this one overwrites on every set, and it also
        /// works without a request. Outside an HTTP context it uses the thread's named data slot
        /// portalRootFolder. A background thread must therefore set it itself before reading
        /// VersioningFolderPath or ModerateFolderPath.
        /// </summary>
        public static string PortalRootFolder
        {
            get
            {
                if (HttpContext.Current != null)
                {
                    if (HttpContext.Current.Items["dlHFP"] != null)
                    {
                        return (string)HttpContext.Current.Items["dlHFP"];
                    }
                    else
                    {
                        return "";
                    }
                }
                else
                {
                    if (Thread.GetNamedDataSlot("portalRootFolder") != null)
                    {
                        // The named slot is per thread, so only a value set earlier on this same
                        // thread is seen here.
                        return Thread.GetData(Thread.GetNamedDataSlot("portalRootFolder")).ToString();
                    }
                    else
                    {
                        return "";
                    }

                }
            }
            set
            {
                if (HttpContext.Current != null)
                {
                    HttpContext.Current.Items["dlHFP"] = value;
                }
                else
                {
                    Thread.SetData(Thread.GetNamedDataSlot("portalRootFolder"), value);
                }
            }
        }

        /// <summary>
        /// Built on each read and has no trailing separator, so callers add one. A root R gives
        /// R\_dlVersioning.
        /// </summary>
        public static string VersioningFolderPath
        {
            get
            {
                return PortalRootFolder + '\\' + "_dlVersioning";
            }
        }

        /// <summary>
        /// Reading this creates the folder if it does not exist. The returned path ends with a
        /// backslash.
        /// </summary>
        public static string ModerateFolderPath
        {
            get
            {
                string sModerateFolderPath = PortalRootFolder + '\\' + "_dlModerate\\";

                if (Directory.Exists(sModerateFolderPath) == false)
                {
                    Directory.CreateDirectory(sModerateFolderPath);
                }

                return sModerateFolderPath;
            }
        }

        /// <summary>
        /// Maps the current portal's home directory to a physical path, appends _dlThumbnail\, and
        /// creates that folder if it is missing. It needs a current request and current portal
        /// settings.
        /// </summary>
        public static string ThumbnailFolderPath
        {
            get
            {
                string sThumbnailFolderPath = System.Web.HttpContext.Current.Server.MapPath(DotNetNuke.Entities.Portals.PortalController.GetCurrentPortalSettings().HomeDirectory) + "_dlThumbnail\\";

                if (Directory.Exists(sThumbnailFolderPath) == false)
                {
                    Directory.CreateDirectory(sThumbnailFolderPath);
                }

                return sThumbnailFolderPath;
            }
        }

        /// <summary>
        /// -1 when no value has been set during the request.
        /// </summary>
        public static int TabModuleId
        {
            get
            {
                if (HttpContext.Current.Items["dlTMI"] != null)
                {
                    return (int)HttpContext.Current.Items["dlTMI"];
                }
                else
                {
                    return -1;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlTMI"))
                {
                    HttpContext.Current.Items.Add("dlTMI", value);
                }
            }
        }

        /// <summary>
        /// -1 means anonymous or unset. GetUserFolderSecurity skips user associations in that case.
        /// </summary>
        public static int UserId
        {
            get
            {
                if (HttpContext.Current.Items["dlUI"] != null)
                {
                    return (int)HttpContext.Current.Items["dlUI"];
                }
                else
                {
                    return -1;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUI"))
                {
                    HttpContext.Current.Items.Add("dlUI", value);
                }
            }
        }

        public static string UserName
        {
            get
            {
                if (HttpContext.Current.Items["dlUN"] != null)
                {
                    return (string)HttpContext.Current.Items["dlUN"];
                }
                else
                {
                    return "";
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUN"))
                {
                    HttpContext.Current.Items.Add("dlUN", value);
                }
            }
        }

        public static string UserFullName
        {
            get
            {
                if (HttpContext.Current.Items["dlUFN"] != null)
                {
                    return (string)HttpContext.Current.Items["dlUFN"];
                }
                else
                {
                    return "";
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlUFN"))
                {
                    HttpContext.Current.Items.Add("dlUFN", value);
                }
            }
        }

        /// <summary>
        /// Controls the stored form of files. When true, GetFileNameInternal and
        /// GetFullFilePathAdjusted produce names ending in .resx. Like PortalRootFolder, it
        /// overwrites on set and falls back to the secureFiles thread slot when there is no
        /// request.
        /// </summary>
        public static bool SecureFiles
        {
            get
            {
                if (HttpContext.Current != null)
                {
                    if (HttpContext.Current.Items["dlADD"] != null)
                    {
                        return (bool)HttpContext.Current.Items["dlADD"];
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    if (Thread.GetNamedDataSlot("secureFiles") != null)
                    {
                        // Without a request, the value comes from this thread's secureFiles slot,
                        // so it must have been set on the same thread.
                        return (bool)Thread.GetData(Thread.GetNamedDataSlot("secureFiles"));
                    }
                    else
                    {
                        return false;
                    }

                }
            }
            set
            {
                if (HttpContext.Current != null)
                {
                    HttpContext.Current.Items["dlADD"] = value;
                }
                else
                {
                    Thread.SetData(Thread.GetNamedDataSlot("secureFiles"), value);
                }
            }
        }

        /// <summary>
        /// Stored under dlCD with the first-set-wins rule; false when unset.
        /// </summary>
        public static bool ConfirmDownload
        {
            get
            {
                if (HttpContext.Current.Items["dlCD"] != null)
                {
                    return (bool)HttpContext.Current.Items["dlCD"];
                }
                else
                {
                    return false;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlCD"))
                {
                    HttpContext.Current.Items.Add("dlCD", value);
                }
            }
        }

        /// <summary>
        /// Suffix added to stored file names when SecureFiles is on. Its last extension is .resx,
        /// which lets GetFullFilePathAdjusted recognize such names and not add a second suffix.
        /// </summary>
        public static string FileExtension
        {
            get
            {
                return ".dl.resx";
            }
        }

        /// <summary>
        /// Mail settings read by SendTrackMail and SendModerateMail under the keys MailFrom,
        /// SMTPServer, SMTPAuthentication, SMTPUsername, SMTPPassword and PortalAlias. If it was
        /// never set, those reads throw, the caught exception is logged, and no mail goes out.
        /// </summary>
        public static Hashtable MailInfo
        {
            get
            {
                if (HttpContext.Current.Items["dlAMI"] != null)
                {
                    return (Hashtable)HttpContext.Current.Items["dlAMI"];
                }
                else
                {
                    return null;
                }
            }
            set
            {
                if (!HttpContext.Current.Items.Contains("dlAMI"))
                {
                    HttpContext.Current.Items.Add("dlAMI", value);
                }
            }
        }

        #endregion

        #region "User Folder Security"

        /// <summary>
        /// Returns rights keyed view, add, edit, delete, track, moderate, changesecurity, adddoc,
        /// editdoc and trackdoc, or null when nothing applies to the user. Administrators and
        /// superusers get all ten true without any database lookup. Otherwise role associations are
        /// merged by OR first, then a matching user association overrides them key by key. Example:
        /// role A gives view true and add false, role B gives add true, so both end true. A user
        /// entry with view false then turns view false.
        /// </summary>
        public static Hashtable GetUserFolderSecurity(int iFolderId)
        {
            Hashtable oFolderSecurity = new System.Collections.Hashtable();

            if (PortalSecurity.IsInRole(UserAdministratorRoleName) || UserIsSuperUser)
            {
                oFolderSecurity.Add("view", true);
                oFolderSecurity.Add("add", true);
                oFolderSecurity.Add("edit", true);
                oFolderSecurity.Add("delete", true);
                oFolderSecurity.Add("track", true);
                oFolderSecurity.Add("moderate", true);
                oFolderSecurity.Add("changesecurity", true);
                oFolderSecurity.Add("adddoc", true);
                oFolderSecurity.Add("editdoc", true);
                oFolderSecurity.Add("trackdoc", true);
            }
            else
            {
                DocumentLibraryController objController = new DocumentLibraryController();
                ArrayList oFoldersDORVATORRoleInfo = new ArrayList();

                // Each role association of the folder can apply in three ways: through a role the
                // user holds, through the Unauthenticated Users pseudo-role when not logged in, or
                // through All Users for everyone.
                oFoldersDORVATORRoleInfo = objController.SelectFolderDORVATORRoleAssocByFolderId(iFolderId);

                foreach (DocumentLibraryInfoFolderDORVATORRole oFolderDORVATORRoleInfo in oFoldersDORVATORRoleInfo)
                {
                    if (UserRoles != null)
                    {
                        // Role names match without regard to case. The break stops after the
                        // user's first matching name, so this loop merges an association at most
                        // once.
                        foreach (string sRoleName in UserRoles)
                        {
                            if (sRoleName.ToLower() == oFolderDORVATORRoleInfo.DORVATORRoleName.ToLower())
                            {
                                AssignFolderSecurityRights(oFolderSecurity, oFolderDORVATORRoleInfo);
                                break;
                            }
                        }
                    }

                    // These two checks sit outside the role loop, so one association may be merged
                    // more than once. The OR merge makes such repeats harmless.
                    if (oFolderDORVATORRoleInfo.DORVATORRoleName.ToLower() == "Unauthenticated Users".ToLower() && UserIsAuthenticated == false)
                    {
                        AssignFolderSecurityRights(oFolderSecurity, oFolderDORVATORRoleInfo);
                    }

                    if (oFolderDORVATORRoleInfo.DORVATORRoleName.ToLower() == "All Users".ToLower())
                    {
                        AssignFolderSecurityRights(oFolderSecurity, oFolderDORVATORRoleInfo);
                    }
                }

                ArrayList oFoldersDORVATORUserInfo = new ArrayList();

                oFoldersDORVATORUserInfo = objController.SelectFolderDORVATORUserAssocByFolderId(iFolderId);

                foreach (DocumentLibraryInfoFolderDORVATORUser oFolderDORVATORUserInfo in oFoldersDORVATORUserInfo)
                {
                    // Anonymous users (UserId -1) never pick up user associations. Only the first
                    // association carrying the user's id is applied, and it runs after all roles
                    // so it can override them.
                    if (UserId != -1)
                    {
                        if (UserId == oFolderDORVATORUserInfo.DORVATORUserId)
                        {
                            AssignFolderSecurityRights(oFolderSecurity, oFolderDORVATORUserInfo);
                            break;
                        }
                    }
                }
            }

            // An empty table means no association matched. That case is reported as null rather
            // than as all-false rights, so callers must handle null.
            if (oFolderSecurity.Count > 0)
            {
                return oFolderSecurity;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Role merge. A key missing from the table takes the association's value, and a key
        /// already true stays true, so rights only widen across roles. The Hashtable indexer
        /// returns null for a missing key, which is how a first use is told apart from a stored
        /// false.
        /// </summary>
        private static void AssignFolderSecurityRights(Hashtable oFolderSecurity, DocumentLibraryInfoFolderDORVATORRole oFolderDORVATORRoleInfo)
        {
            if (oFolderSecurity["view"] != null)
            {
                if ((bool)oFolderSecurity["view"] == false)
                {
                    oFolderSecurity["view"] = oFolderDORVATORRoleInfo.View;
                }
            }
            else
            {
                oFolderSecurity.Add("view", oFolderDORVATORRoleInfo.View);
            }
            if (oFolderSecurity["add"] != null)
            {
                if ((bool)oFolderSecurity["add"] == false)
                {
                    oFolderSecurity["add"] = oFolderDORVATORRoleInfo.Add;
                }
            }
            else
            {
                oFolderSecurity.Add("add", oFolderDORVATORRoleInfo.Add);
            }
            if (oFolderSecurity["edit"] != null)
            {
                if ((bool)oFolderSecurity["edit"] == false)
                {
                    oFolderSecurity["edit"] = oFolderDORVATORRoleInfo.Edit;
                }
            }
            else
            {
                oFolderSecurity.Add("edit", oFolderDORVATORRoleInfo.Edit);
            }
            if (oFolderSecurity["delete"] != null)
            {
                if ((bool)oFolderSecurity["delete"] == false)
                {
                    oFolderSecurity["delete"] = oFolderDORVATORRoleInfo.Delete;
                }
            }
            else
            {
                oFolderSecurity.Add("delete", oFolderDORVATORRoleInfo.Delete);
            }
            if (oFolderSecurity["track"] != null)
            {
                if ((bool)oFolderSecurity["track"] == false)
                {
                    oFolderSecurity["track"] = oFolderDORVATORRoleInfo.Track;
                }
            }
            else
            {
                oFolderSecurity.Add("track", oFolderDORVATORRoleInfo.Track);
            }
            if (oFolderSecurity["moderate"] != null)
            {
                if ((bool)oFolderSecurity["moderate"] == false)
                {
                    oFolderSecurity["moderate"] = oFolderDORVATORRoleInfo.Moderate;
                }
            }
            else
            {
                oFolderSecurity.Add("moderate", oFolderDORVATORRoleInfo.Moderate);
            }
            if (oFolderSecurity["changesecurity"] != null)
            {
                if ((bool)oFolderSecurity["changesecurity"] == false)
                {
                    oFolderSecurity["changesecurity"] = oFolderDORVATORRoleInfo.ChangeSecurity;
                }
            }
            else
            {
                oFolderSecurity.Add("changesecurity", oFolderDORVATORRoleInfo.ChangeSecurity);
            }
            if (oFolderSecurity["adddoc"] != null)
            {
                if ((bool)oFolderSecurity["adddoc"] == false)
                {
                    oFolderSecurity["adddoc"] = oFolderDORVATORRoleInfo.AddDoc;
                }
            }
            else
            {
                oFolderSecurity.Add("adddoc", oFolderDORVATORRoleInfo.AddDoc);
            }
            if (oFolderSecurity["editdoc"] != null)
            {
                if ((bool)oFolderSecurity["editdoc"] == false)
                {
                    oFolderSecurity["editdoc"] = oFolderDORVATORRoleInfo.EditDoc;
                }
            }
            else
            {
                oFolderSecurity.Add("editdoc", oFolderDORVATORRoleInfo.EditDoc);
            }
            if (oFolderSecurity["trackdoc"] != null)
            {
                if ((bool)oFolderSecurity["trackdoc"] == false)
                {
                    oFolderSecurity["trackdoc"] = oFolderDORVATORRoleInfo.TrackDoc;
                }
            }
            else
            {
                oFolderSecurity.Add("trackdoc", oFolderDORVATORRoleInfo.TrackDoc);
            }
        }

        /// <summary>
        /// User merge. Every key is overwritten by the user association's value, so a user entry
        /// can narrow what roles granted, for example view true from a role becoming false.
        /// </summary>
        private static void AssignFolderSecurityRights(Hashtable oFolderSecurity, DocumentLibraryInfoFolderDORVATORUser oFolderDORVATORUserInfo)
        {
            if (oFolderSecurity["view"] != null)
            {
                oFolderSecurity["view"] = oFolderDORVATORUserInfo.View;
            }
            else
            {
                oFolderSecurity.Add("view", oFolderDORVATORUserInfo.View);
            }
            if (oFolderSecurity["add"] != null)
            {
                oFolderSecurity["add"] = oFolderDORVATORUserInfo.Add;
            }
            else
            {
                oFolderSecurity.Add("add", oFolderDORVATORUserInfo.Add);
            }
            if (oFolderSecurity["edit"] != null)
            {
                oFolderSecurity["edit"] = oFolderDORVATORUserInfo.Edit;
            }
            else
            {
                oFolderSecurity.Add("edit", oFolderDORVATORUserInfo.Edit);
            }
            if (oFolderSecurity["delete"] != null)
            {
                oFolderSecurity["delete"] = oFolderDORVATORUserInfo.Delete;
            }
            else
            {
                oFolderSecurity.Add("delete", oFolderDORVATORUserInfo.Delete);
            }
            if (oFolderSecurity["track"] != null)
            {
                oFolderSecurity["track"] = oFolderDORVATORUserInfo.Track;
            }
            else
            {
                oFolderSecurity.Add("track", oFolderDORVATORUserInfo.Track);
            }
            // moderate alone keeps the OR rule: a true value from a role survives a user entry
            // that has it false.
            if (oFolderSecurity["moderate"] != null)
            {
                if ((bool)oFolderSecurity["moderate"] == false)
                {
                    oFolderSecurity["moderate"] = oFolderDORVATORUserInfo.Moderate;
                }
            }
            else
            {
                oFolderSecurity.Add("moderate", oFolderDORVATORUserInfo.Moderate);
            }
            if (oFolderSecurity["changesecurity"] != null)
            {
                oFolderSecurity["changesecurity"] = oFolderDORVATORUserInfo.ChangeSecurity;
            }
            else
            {
                oFolderSecurity.Add("changesecurity", oFolderDORVATORUserInfo.ChangeSecurity);
            }
            if (oFolderSecurity["adddoc"] != null)
            {
                oFolderSecurity["adddoc"] = oFolderDORVATORUserInfo.AddDoc;
            }
            else
            {
                oFolderSecurity.Add("adddoc", oFolderDORVATORUserInfo.AddDoc);
            }
            if (oFolderSecurity["editdoc"] != null)
            {
                oFolderSecurity["editdoc"] = oFolderDORVATORUserInfo.EditDoc;
            }
            else
            {
                oFolderSecurity.Add("editdoc", oFolderDORVATORUserInfo.EditDoc);
            }
            if (oFolderSecurity["trackdoc"] != null)
            {
                oFolderSecurity["trackdoc"] = oFolderDORVATORUserInfo.TrackDoc;
            }
            else
            {
                oFolderSecurity.Add("trackdoc", oFolderDORVATORUserInfo.TrackDoc);
            }
        }

        #endregion

        #region "User Category Security"

        /// <summary>
        /// Category version of GetUserFolderSecurity. It has six keys (no track, adddoc, editdoc or
        /// trackdoc) and no per-user associations. Role associations are OR-merged the same way,
        /// administrators and superusers get all six true, and null is returned when nothing
        /// matched.
        /// </summary>
        public static Hashtable GetUserCategorySecurity(int iCategoryId)
        {
            Hashtable oCategorySecurity = new System.Collections.Hashtable();

            if (PortalSecurity.IsInRole(UserAdministratorRoleName) || UserIsSuperUser)
            {
                oCategorySecurity.Add("view", true);
                oCategorySecurity.Add("add", true);
                oCategorySecurity.Add("edit", true);
                oCategorySecurity.Add("delete", true);
                oCategorySecurity.Add("moderate", true);
                oCategorySecurity.Add("changesecurity", true);
            }
            else
            {
                DocumentLibraryController objController = new DocumentLibraryController();
                ArrayList oCategorysDORVATORRoleInfo = new ArrayList();

                oCategorysDORVATORRoleInfo = objController.SelectCategoryDORVATORRoleAssocByCategoryId(iCategoryId);

                foreach (DocumentLibraryInfoCategoryDORVATORRole oCategoryDORVATORRoleInfo in oCategorysDORVATORRoleInfo)
                {
                    if (UserRoles != null)
                    {
                        foreach (string sRoleName in UserRoles)
                        {
                            if (sRoleName.ToLower() == oCategoryDORVATORRoleInfo.DORVATORRoleName.ToLower())
                            {
                                AssignCategorySecurityRights(oCategorySecurity, oCategoryDORVATORRoleInfo);
                                break;
                            }
                        }
                    }

                    if (oCategoryDORVATORRoleInfo.DORVATORRoleName.ToLower() == "Unauthenticated Users".ToLower() && UserIsAuthenticated == false)
                    {
                        AssignCategorySecurityRights(oCategorySecurity, oCategoryDORVATORRoleInfo);
                    }

                    if (oCategoryDORVATORRoleInfo.DORVATORRoleName.ToLower() == "All Users".ToLower())
                    {
                        AssignCategorySecurityRights(oCategorySecurity, oCategoryDORVATORRoleInfo);
                    }
                }
            }

            if (oCategorySecurity.Count > 0)
            {
                return oCategorySecurity;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Same widening-only merge as the folder role overload, applied to the six category keys.
        /// </summary>
        private static void AssignCategorySecurityRights(Hashtable oCategorySecurity, DocumentLibraryInfoCategoryDORVATORRole oCategoryDORVATORRoleInfo)
        {
            if (oCategorySecurity["view"] != null)
            {
                if ((bool)oCategorySecurity["view"] == false)
                {
                    oCategorySecurity["view"] = oCategoryDORVATORRoleInfo.View;
                }
            }
            else
            {
                oCategorySecurity.Add("view", oCategoryDORVATORRoleInfo.View);
            }
            if (oCategorySecurity["add"] != null)
            {
                if ((bool)oCategorySecurity["add"] == false)
                {
                    oCategorySecurity["add"] = oCategoryDORVATORRoleInfo.Add;
                }
            }
            else
            {
                oCategorySecurity.Add("add", oCategoryDORVATORRoleInfo.Add);
            }
            if (oCategorySecurity["edit"] != null)
            {
                if ((bool)oCategorySecurity["edit"] == false)
                {
                    oCategorySecurity["edit"] = oCategoryDORVATORRoleInfo.Edit;
                }
            }
            else
            {
                oCategorySecurity.Add("edit", oCategoryDORVATORRoleInfo.Edit);
            }
            if (oCategorySecurity["delete"] != null)
            {
                if ((bool)oCategorySecurity["delete"] == false)
                {
                    oCategorySecurity["delete"] = oCategoryDORVATORRoleInfo.Delete;
                }
            }
            else
            {
                oCategorySecurity.Add("delete", oCategoryDORVATORRoleInfo.Delete);
            }
            if (oCategorySecurity["moderate"] != null)
            {
                if ((bool)oCategorySecurity["moderate"] == false)
                {
                    oCategorySecurity["moderate"] = oCategoryDORVATORRoleInfo.Moderate;
                }
            }
            else
            {
                oCategorySecurity.Add("moderate", oCategoryDORVATORRoleInfo.Moderate);
            }
            if (oCategorySecurity["changesecurity"] != null)
            {
                if ((bool)oCategorySecurity["changesecurity"] == false)
                {
                    oCategorySecurity["changesecurity"] = oCategoryDORVATORRoleInfo.ChangeSecurity;
                }
            }
            else
            {
                oCategorySecurity.Add("changesecurity", oCategoryDORVATORRoleInfo.ChangeSecurity);
            }
        }

        #endregion

        #region "Methods"

        /// <summary>
        /// Creates the MD5 instance on first access and returns that same instance on every later
        /// call.
        /// </summary>
        private static MD5 GetMD5
        {
            get
            {
                if (_oMD5 == null)
                {
                    _oMD5 = MD5.Create();

                    return _oMD5;
                }
                else
                {
                    return _oMD5;
                }
            }
        }

        /// <summary>
        /// Hashes the UTF-16 (Encoding.Unicode) bytes of the text with MD5 and returns the Base64
        /// form with every / replaced by _. The 16-byte digest always gives 24 characters ending in
        /// ==. Plus signs and equals signs are left unchanged.
        /// </summary>
        public static string HashText(string sText)
        {
            byte[] oBytes = Encoding.Unicode.GetBytes(sText);
            byte[] oHash = GetMD5.ComputeHash(oBytes);

            string sHash = Convert.ToBase64String(oHash);

            sHash = sHash.Replace("/", "_");

            return sHash;
        }

        /// <summary>
        /// Builds value-MAC-date from three Base64 parts joined by hyphens. The key is hashed with
        /// MD5 into the 16 bytes used as the TripleDES MAC key, and the date is the current local
        /// time as invariant-culture text. The MAC covers the encoded value and date joined by a
        /// hyphen, so neither can change without the MAC failing. Base64 never contains a hyphen,
        /// which keeps the decoder's three-way split unambiguous.
        /// </summary>
        private static string TamperProofStringEncode(string value, string key)
        {
            MACTripleDES mac3des = new MACTripleDES();

            MD5CryptoServiceProvider md5cryptoServiceProvider = new MD5CryptoServiceProvider();

            mac3des.Key = md5cryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(key));

            string sValueEncoded = Convert.ToBase64String(Encoding.UTF8.GetBytes(value));
            string sDateEncoded = Convert.ToBase64String(Encoding.UTF8.GetBytes(System.DateTime.Now.ToString(CultureInfo.InvariantCulture)));

            return sValueEncoded + "-" + Convert.ToBase64String(mac3des.ComputeHash(Encoding.UTF8.GetBytes(sValueEncoded + "-" + sDateEncoded))) + "-" + sDateEncoded;
        }

        /// <summary>
        /// Reverses TamperProofStringEncode. A MAC mismatch or any malformed input ends as an
        /// ArgumentException with the message Invalid TamperProofString, because the catch wraps
        /// everything, including the mismatch thrown inside. A valid value older than one hour
        /// yields an empty string instead of the value.
        /// </summary>
        private static string TamperProofStringDecode(string value, string key)
        {
            string sValue = "";
            string sValueComputed = "";
            string sValueHash = "";
            DateTime requestDateTime = DateTime.MinValue;

            MACTripleDES mac3des = new MACTripleDES();

            MD5CryptoServiceProvider md5cryptoServiceProvider = new MD5CryptoServiceProvider();

            mac3des.Key = md5cryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(key));

            try
            {
                sValue = Encoding.UTF8.GetString(Convert.FromBase64String(value.Split('-')[0]));

                sValueHash = Encoding.UTF8.GetString(Convert.FromBase64String(value.Split('-')[1]));

                // The MAC is recomputed over the first and third parts exactly as they appear in
                // the input, before any decoding, matching how the encoder built it.
                sValueComputed = Encoding.UTF8.GetString(mac3des.ComputeHash(Encoding.UTF8.GetBytes(value.Split('-')[0] + "-" + value.Split('-')[2])));

                if (sValueHash != sValueComputed)
                {
                    throw new ArgumentException("Hash value does not match");
                }

                requestDateTime = DateTime.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(value.Split('-')[2])), CultureInfo.InvariantCulture);

                // Expiry compares the stamp plus one hour with the local time now. Example: a
                // value stamped 10:00:00 still decodes at 10:59:59, and from 11:00:01 it returns
                // an empty string.
                if (requestDateTime.AddHours(1).CompareTo(System.DateTime.Now) < 0)
                {
                    return "";
                }
            }
            catch
            {
                throw new ArgumentException("Invalid TamperProofString");
            }

            return sValue;
        }

        /// <summary>
        /// Signs the value, swaps every + in the result for @, then URL-encodes it. The signed text
        /// contains no @ of its own, so URLDecode can swap back without ambiguity.
        /// </summary>
        public static string URLEncode(string value)
        {
            return HttpUtility.UrlEncode(TamperProofStringEncode(value, _key).Replace('+', '@'));
        }

        /// <summary>
        /// Inverse of URLEncode. It throws ArgumentException on tampered or malformed input and
        /// returns an empty string once the value is more than an hour old.
        /// </summary>
        public static string URLDecode(string value)
        {
            return TamperProofStringDecode(HttpUtility.UrlDecode(value).Replace('@', '+'), _key);
        }

        /// <summary>
        /// Removes every occurrence of FileExtension, not only a trailing one. Example:
        /// report.pdf.dl.resx gives report.pdf.
        /// </summary>
        public static string GetFileName(string sFileName)
        {
            sFileName = sFileName.Replace(FileExtension, "");

            return sFileName;
        }

        /// <summary>
        /// Gives the on-disk name. The suffix is stripped first so it is never doubled, then added
        /// back only when SecureFiles is on. Example: report.pdf gives report.pdf.dl.resx with
        /// SecureFiles on, and report.pdf with it off.
        /// </summary>
        public static string GetFileNameInternal(string sFileName)
        {
            sFileName = sFileName.Replace(FileExtension, "");

            if ((SecureFiles))
            {
                sFileName = sFileName + FileExtension;
            }

            return sFileName;
        }

        public static string GetFileNameVersioned(string sFileName)
        {
            object _sFileName = sFileName;

            // Appends a timestamp and .resx to the name. No part is zero-padded: year, month and
            // day run together, then a hyphen, then hour, minute and second. At 9:07:04 the time
            // part is 974, so report.pdf ends as report.pdf., then the date digits, then
            // -974.resx.
            sFileName = _sFileName + "." + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day + "-" + DateTime.Now.Hour + DateTime.Now.Minute + DateTime.Now.Second + ".resx";

            return sFileName;
        }

        /// <summary>
        /// Removes full Environment.NewLine sequences, turns single and double quotes into spaces,
        /// and turns backslashes into forward slashes. Example: a\b "x" becomes a/b  x  with spaces
        /// where the quotes were. A lone newline character that is not the full NewLine sequence
        /// stays.
        /// </summary>
        public static string GetHtmlSafeText(string sText)
        {
            sText = sText.Replace(Environment.NewLine, "");
            sText = sText.Replace('\'', ' ');
            sText = sText.Replace("\"", " ");
            sText = sText.Replace("\\", "/");

            return sText;
        }

        /// <summary>
        /// Doubles each single quote, so O'Neil becomes O''Neil. Nothing else is changed.
        /// </summary>
        public static string GetSqlSafeText(string sText)
        {
            sText = sText.Replace("'", "''");

            return sText;
        }

        /// <summary>
        /// True when the extension appears in any of the video, audio or picture lists below.
        /// </summary>
        public static bool IsMultimedia(string oDocumentName)
        {
            if (IsVideo(oDocumentName) ||
                IsAudio(oDocumentName) ||
                IsPicture(oDocumentName))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public static bool IsVideo(string oDocumentName)
        {
            ArrayList oExtensions = new ArrayList();

            oExtensions.Add(".flv");
            oExtensions.Add(".avi");
            oExtensions.Add(".asf");
            oExtensions.Add(".wmv");
            oExtensions.Add(".mpg");
            oExtensions.Add(".mov");
            oExtensions.Add(".qt");
            oExtensions.Add(".mp4");

            // The extension is lowercased before lookup, so clip.MP4 matches. A name without an
            // extension gives an empty string, which matches nothing.
            if (oExtensions.Contains(Path.GetExtension(oDocumentName).ToLower()))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public static bool IsAudio(string oDocumentName)
        {
            ArrayList oExtensions = new ArrayList();

            oExtensions.Add(".wav");
            oExtensions.Add(".aif");
            oExtensions.Add(".wma");
            oExtensions.Add(".mp3");
            oExtensions.Add(".mpa");
            oExtensions.Add(".mid");
            oExtensions.Add(".midi");

            // Same case-insensitive lookup as IsVideo, against the audio list.
            if (oExtensions.Contains(Path.GetExtension(oDocumentName).ToLower()))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public static bool IsPicture(string oDocumentName)
        {
            ArrayList oExtensions = new ArrayList();

            oExtensions.Add(".jpg");
            oExtensions.Add(".jpeg");
            oExtensions.Add(".gif");
            oExtensions.Add(".png");
            oExtensions.Add(".bmp");

            // Same case-insensitive lookup, against the picture list.
            if (oExtensions.Contains(Path.GetExtension(oDocumentName).ToLower()))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public static string GetFolderPath(int iFolderId)
        {
            DocumentLibraryController objController = new DocumentLibraryController();

            // Looks up the folder as seen by the current UserId and returns its stored path.
            return objController.SelectFolder(iFolderId, UserId).FolderPath;
        }

        /// <summary>
        /// Keeps a copy of a file before it is replaced. It reads dl_VersioningEnabled (default
        /// true) and dl_VersioningMaxNumber (default 5) from module settings. Only when a document
        /// with this name already exists in the folder is the file at sFileFullPath copied into the
        /// versioning folder and recorded with the previous document's metadata. If that leaves
        /// more versions than the maximum, the extras are deleted.
        /// </summary>
        public static void SaveVersion(int iFolderId, string sFileName, string sFileFullPath, int iModuleId)
        {
            ModuleController objModules = new ModuleController();
            Hashtable htSettings = objModules.GetModuleSettings(iModuleId);

            bool bVersioningEnabled = true;
            int iVersioningMaxNumber = 5;

            string sVersioningEnabled = (string)htSettings["dl_VersioningEnabled"];
            string sVersioningMaxNumber = (string)htSettings["dl_VersioningMaxNumber"];

            string sSecurityRootFolderPath = (string)htSettings["dl_RootFolderPath"];

            // An absent or empty setting keeps the default. An unparsable flag is logged, while an
            // unparsable count is ignored silently; both leave the default.
            if (sVersioningEnabled != null && sVersioningEnabled != String.Empty)
            {
                try
                {
                    bVersioningEnabled = Boolean.Parse(sVersioningEnabled);
                }
                catch (Exception ex)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(ex);
                }
            }

            if (sVersioningMaxNumber != null && sVersioningMaxNumber != String.Empty)
            {
                try
                {
                    iVersioningMaxNumber = Int32.Parse(sVersioningMaxNumber);
                }
                catch
                {
                }
            }

            if (bVersioningEnabled)
            {
                // sNewFileName is also stored in the version row, so the file on disk and its
                // database entry share one name.
                string sNewFileName = GetFileNameVersioned(sFileName);
                string sNewFileFolderPath = VersioningFolderPath + "\\" + sNewFileName;
                string sNewFilePathFolder = VersioningFolderPath + "\\";

                DocumentLibraryController objController = new DocumentLibraryController();
                // The lookup is by name within the folder. For a first upload there is no earlier
                // document, so nothing is copied or recorded.
                DocumentLibraryInfoDocument oDocumentPrevious = objController.SelectDocumentByDocumentName(sFileName, iFolderId);

                if (oDocumentPrevious != null)
                {
                    if (Directory.Exists(sNewFilePathFolder) == false)
                    {
                        Directory.CreateDirectory(sNewFilePathFolder);
                    }

                    // The copy happens before the insert. If the insert or the pruning throws, the
                    // catch deletes this copy and rethrows, so the failed attempt leaves no
                    // version file behind.
                    File.Copy(sFileFullPath, sNewFileFolderPath, true);

                    try
                    {
                        // The row pairs the version file name with the previous document's
                        // description, size, dates and users, so the version keeps the metadata
                        // that applied before the replacement.
                        objController.InsertDocumentVersion(
                            oDocumentPrevious.DocumentId,
                            oDocumentPrevious.DocumentName,
                            sNewFileName,
                            oDocumentPrevious.DocumentDescription,
                            oDocumentPrevious.DocumentSize,
                            oDocumentPrevious.DocumentDate_Uploaded,
                            oDocumentPrevious.DORVATORUserId_Uploaded,
                            oDocumentPrevious.DORVATORUserName_Uploaded,
                            oDocumentPrevious.DORVATORUserFullName_Uploaded,
                            oDocumentPrevious.DocumentDate_Modified,
                            oDocumentPrevious.DORVATORUserId_Modified,
                            oDocumentPrevious.DORVATORUserName_Modified,
                            oDocumentPrevious.DORVATORUserFullName_Modified,
                            oDocumentPrevious.DocumentDate_Expiration);

                        int iVersioningCount = objController.SelectDocumentVersionCount(oDocumentPrevious.DocumentId);

                        // Example: with the default of 5, a sixth version makes the count 6, and
                        // DeleteDocumentExtraVersions is called with 5.
                        if (iVersioningCount > iVersioningMaxNumber)
                        {
                            objController.DeleteDocumentExtraVersions(iVersioningMaxNumber, oDocumentPrevious.DocumentId);
                        }
                    }
                    catch (Exception ex)
                    {
                        File.Delete(sNewFileFolderPath);
                        // throw ex rethrows the same exception object but restarts its stack trace
                        // at this line.
                        throw ex;
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as SaveVersion: read the settings, copy into the versioning folder when a
        /// previous document exists, and insert a version row, removing the copy on failure. It
        /// does not prune extra versions afterwards.
        /// </summary>
        public static void SaveModerate(int iFolderId, string sFileName, string sFileFullPath, int iModuleId)
        {
            ModuleController objModules = new ModuleController();
            Hashtable htSettings = objModules.GetModuleSettings(iModuleId);

            bool bVersioningEnabled = true;
            int iVersioningMaxNumber = 5;

            string sVersioningEnabled = (string)htSettings["dl_VersioningEnabled"];
            string sVersioningMaxNumber = (string)htSettings["dl_VersioningMaxNumber"];

            string sSecurityRootFolderPath = (string)htSettings["dl_RootFolderPath"];

            if (sVersioningEnabled != null && sVersioningEnabled != String.Empty)
            {
                try
                {
                    bVersioningEnabled = Boolean.Parse(sVersioningEnabled);
                }
                catch (Exception ex)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(ex);
                }
            }

            if (sVersioningMaxNumber != null && sVersioningMaxNumber != String.Empty)
            {
                try
                {
                    iVersioningMaxNumber = Int32.Parse(sVersioningMaxNumber);
                }
                catch
                {
                }
            }

            if (bVersioningEnabled)
            {
                string sNewFileName = GetFileNameVersioned(sFileName);
                // This folder path has no trailing separator, so the file path adds its own
                // backslash.
                string sNewFilePathFolder = VersioningFolderPath;
                string sNewFilePath = VersioningFolderPath + "\\" + sNewFileName;

                DocumentLibraryController objController = new DocumentLibraryController();
                DocumentLibraryInfoDocument oDocumentPrevious = objController.SelectDocumentByDocumentName(sFileName, iFolderId);

                if (oDocumentPrevious != null)
                {
                    if (Directory.Exists(sNewFilePathFolder) == false)
                    {
                        Directory.CreateDirectory(sNewFilePathFolder);
                    }

                    File.Copy(sFileFullPath, sNewFilePath, true);

                    try
                    {
                        objController.InsertDocumentVersion(
                            oDocumentPrevious.DocumentId,
                            oDocumentPrevious.DocumentName,
                            sNewFileName,
                            oDocumentPrevious.DocumentDescription,
                            oDocumentPrevious.DocumentSize,
                            oDocumentPrevious.DocumentDate_Uploaded,
                            oDocumentPrevious.DORVATORUserId_Uploaded,
                            oDocumentPrevious.DORVATORUserName_Uploaded,
                            oDocumentPrevious.DORVATORUserFullName_Uploaded,
                            oDocumentPrevious.DocumentDate_Modified,
                            oDocumentPrevious.DORVATORUserId_Modified,
                            oDocumentPrevious.DORVATORUserName_Modified,
                            oDocumentPrevious.DORVATORUserFullName_Modified,
                            oDocumentPrevious.DocumentDate_Expiration);
                    }
                    catch (Exception ex)
                    {
                        File.Delete(sNewFilePath);
                        throw ex;
                    }
                }
            }
        }

        /// <summary>
        /// With SecureFiles on, a path whose extension is not .resx gets .resx appended; otherwise
        /// the path is returned as given. Example: a.pdf becomes a.pdf.resx, while a.pdf.dl.resx
        /// already ends in .resx and stays unchanged. The extension check ignores case.
        /// </summary>
        private static string GetFullFilePathAdjusted(string sFileFullPath)
        {
            string sFileFullPathAdjusted = sFileFullPath;

            if (SecureFiles && Path.GetExtension(sFileFullPath).ToLower() != ".resx")
            {
                sFileFullPath = sFileFullPath + ".resx";
                sFileFullPathAdjusted = sFileFullPath;
            }

            return sFileFullPathAdjusted;
        }

        public static bool FileExists(string sFileFullPath)
        {
            string sFileFullPathAdjusted = GetFullFilePathAdjusted(sFileFullPath);

            // True if the adjusted path exists, or, when adjustment changed the path, if the plain
            // path exists. This way files stored in either form are found.
            return (File.Exists(sFileFullPathAdjusted) || (sFileFullPathAdjusted != sFileFullPath && File.Exists(sFileFullPath)));
        }

        public static FileStream FileOpenRead(string sFileFullPath)
        {
            string sFileFullPathAdjusted = GetFullFilePathAdjusted(sFileFullPath);

            // Opens the adjusted path when it exists or when it equals the given path; in the
            // second case a missing file throws from OpenRead. Otherwise the given path is opened.
            // Example: with SecureFiles on and only a.pdf on disk, a.pdf.resx is missing, so a.pdf
            // is opened.
            System.IO.FileStream oFileStream = (File.Exists(sFileFullPathAdjusted) || sFileFullPathAdjusted == sFileFullPath) ? System.IO.File.OpenRead(sFileFullPathAdjusted) : null;

            if (oFileStream == null && sFileFullPathAdjusted != sFileFullPath)
            {
                return System.IO.File.OpenRead(sFileFullPath);
            }
            else
            {
                return oFileStream;
            }
        }

        public static void FileDelete(string sFileFullPath)
        {
            string sFileFullPathAdjusted = GetFullFilePathAdjusted(sFileFullPath);

            // Deletes both forms. File.Delete does not throw for a missing file, so whichever form
            // is absent is passed over. When both paths are equal, the second delete does nothing.
            File.Delete(sFileFullPathAdjusted);
            File.Delete(sFileFullPath);
        }

        /// <summary>
        /// Reads from the adjusted source if it exists, otherwise from the given source. The
        /// destination is used exactly as given and overwritten.
        /// </summary>
        public static void FileCopy(string sFileFullPathFrom, string sFileFullPathTo)
        {
            string sFileFullPathFromAdjusted = GetFullFilePathAdjusted(sFileFullPathFrom);

            if (File.Exists(sFileFullPathFromAdjusted))
            {
                File.Copy(sFileFullPathFromAdjusted, sFileFullPathTo, true);
            }
            else
            {
                File.Copy(sFileFullPathFrom, sFileFullPathTo, true);
            }
        }

        /// <summary>
        /// Like FileCopy but moves the file. File.Move throws if the destination already exists.
        /// </summary>
        public static void FileMove(string sFileFullPathFrom, string sFileFullPathTo)
        {
            string sFileFullPathFromAdjusted = GetFullFilePathAdjusted(sFileFullPathFrom);

            if (File.Exists(sFileFullPathFromAdjusted))
            {
                File.Move(sFileFullPathFromAdjusted, sFileFullPathTo);
            }
            else
            {
                File.Move(sFileFullPathFrom, sFileFullPathTo);
            }
        }

        #endregion

        #region "Send Track Mail"

        /// <summary>
        /// Queues tracking mail for one document. The arguments go into ThreadStatic fields, which
        /// the private overload and SendTrackMailThreadStart then read on this same thread.
        /// sMailBody is a format string: {0} receives the portal alias and {1} the document's
        /// folder path.
        /// </summary>
        public static void SendTrackMail(int iDocumentId, string sMailSubject, string sMailBody)
        {
            _iDocumentId = iDocumentId;
            _sMailSubject = sMailSubject;
            _sMailBody = sMailBody;
            _bSendMultipleDocuments = false;

            SendTrackMail();
        }

        /// <summary>
        /// Multiple-document form. sDocumentsIds holds ids as text, and mail is grouped so each
        /// address gets one message listing all its tracked documents.
        /// </summary>
        public static void SendTrackMail(string[] sDocumentsIds, string sMailSubject, string sMailBody)
        {
            _sDocumentsIds = sDocumentsIds;
            _sMailSubject = sMailSubject;
            _sMailBody = sMailBody;
            _bSendMultipleDocuments = true;

            SendTrackMail();
        }

        /// <summary>
        /// Copies the SMTP settings from MailInfo into the ThreadStatic fields and starts the
        /// sending thread. Any failure here, including a null MailInfo, is logged and swallowed, so
        /// the caller never sees it.
        /// </summary>
        private static void SendTrackMail()
        {
            try
            {
                _sMailFrom = MailInfo["MailFrom"].ToString();
                _sSMTPServer = MailInfo["SMTPServer"].ToString();
                _sSMTPAuthentication = MailInfo["SMTPAuthentication"].ToString();
                _sSMTPUsername = MailInfo["SMTPUsername"].ToString();
                _sSMTPPassword = MailInfo["SMTPPassword"].ToString();
                _sPortalAlias = MailInfo["PortalAlias"].ToString();

                SendTrackMailThreadStart();
            }
            catch (Exception ex)
            {
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Copies every ThreadStatic input into locals that the lambda captures, because the new
        /// thread starts with its own copies of those fields unset. The lambda writes them back
        /// into the new thread's fields before calling SendTrackMailThread, which reads them there.
        /// The request thread returns without waiting for the mail.
        /// </summary>
        private static void SendTrackMailThreadStart()
        {
            bool bSendMultipleDocuments = _bSendMultipleDocuments;
            int iDocumentId = _iDocumentId;
            string[] sDocumentsIds = _sDocumentsIds;
            string sMailSubject = _sMailSubject;
            string sMailBody = _sMailBody;
            string sMailFrom = _sMailFrom;
            string sSMTPServer = _sSMTPServer;
            string sSMTPAuthentication = _sSMTPAuthentication;
            string sSMTPUsername = _sSMTPUsername;
            string sSMTPPassword = _sSMTPPassword;
            string sPortalAlias = _sPortalAlias;

            ThreadStart oStart = new ThreadStart(() =>
            {
                _bSendMultipleDocuments = bSendMultipleDocuments;
                _iDocumentId = iDocumentId;
                _sDocumentsIds = sDocumentsIds;
                _sMailSubject = sMailSubject;
                _sMailBody = sMailBody;
                _sMailFrom = sMailFrom;
                _sSMTPServer = sSMTPServer;
                _sSMTPAuthentication = sSMTPAuthentication;
                _sSMTPUsername = sSMTPUsername;
                _sSMTPPassword = sSMTPPassword;
                _sPortalAlias = sPortalAlias;

                SendTrackMailThread();
            });
            System.Threading.Thread oThread = new System.Threading.Thread(oStart);

            oThread.Start();
        }

        private static void SendTrackMailThread()
        {
            // Makes tracking sends from all threads run one at a time. Each thread still reads
            // only its own ThreadStatic values.
            lock (_LockerTrackDoc)
            {
                try
                {
                    bool bSendMultipleDocuments = _bSendMultipleDocuments;
                    int iDocumentId = _iDocumentId;
                    string[] sDocumentsIds = _sDocumentsIds;
                    string sMailSubject = _sMailSubject;
                    string sMailBody = _sMailBody;
                    string sMailFrom = _sMailFrom;
                    string sSMTPServer = _sSMTPServer;
                    string sSMTPAuthentication = _sSMTPAuthentication;
                    string sSMTPUsername = _sSMTPUsername;
                    string sSMTPPassword = _sSMTPPassword;
                    string sPortalAlias = _sPortalAlias;

                    DocumentLibraryController objController = new DocumentLibraryController();

                    if (bSendMultipleDocuments == false)
                    {
                        ArrayList oDocumentTracks = new ArrayList();

                        // One mail per track row; each row carries the recipient's address, the
                        // document name, the folder and the portal.
                        oDocumentTracks = objController.SelectDocumentTrack(iDocumentId);

                        foreach (DocumentLibraryInfoDocumentTrack oDocumentTrack in oDocumentTracks)
                        {
                            string sDocumentDescription = "";
                            // The path is the parent folder names, in the order returned, joined
                            // by slashes, then the document name, with outer slashes trimmed.
                            // Example: parents Docs and HR with a.pdf give /Docs/HR/a.pdf, trimmed
                            // to Docs/HR/a.pdf.
                            ArrayList oFolderParents = objController.SelectFolderParents(oDocumentTrack.FolderId, oDocumentTrack.PortalId);

                            foreach (DocumentLibraryInfoFolder oFolder in oFolderParents)
                            {
                                sDocumentDescription = sDocumentDescription + "/" + oFolder.FolderName;
                            }

                            sDocumentDescription = sDocumentDescription + "/" + oDocumentTrack.DocumentName;
                            sDocumentDescription = sDocumentDescription.Trim('/');

                            string sDocumentDescriptionFinal = sDocumentDescription;

                            // If the body holds a placeholder beyond {1}, String.Format throws.
                            // The outer catch then logs the error and the remaining rows are not
                            // mailed.
                            string sMailBodyFinal = String.Format(sMailBody, sPortalAlias, sDocumentDescriptionFinal);

                            // A send failure for one recipient is logged, and the loop moves on to
                            // the next.
                            try
                            {
                                Mail.SendMail(sMailFrom, oDocumentTrack.DORVATORUserEmail, string.Empty, string.Empty, MailPriority.Normal, sMailSubject, MailFormat.Text, System.Text.Encoding.UTF8, sMailBodyFinal, string.Empty, sSMTPServer, sSMTPAuthentication, sSMTPUsername, sSMTPPassword);
                            }
                            catch (Exception exc)
                            {
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                            }
                        }
                    }
                    else
                    {
                        // Maps a lowercased address to the accumulated text of its document paths,
                        // so addresses that differ only in case share one mail.
                        Hashtable oDocumentTracksByEmails = new Hashtable();

                        //Build DocumentsTracks by emails HashTable
                        for (int iDocumentIndex = 0; iDocumentIndex < sDocumentsIds.Length; iDocumentIndex++)
                        {
                            ArrayList oDocumentTracks = new ArrayList();

                            // int.Parse throws on a non-numeric id. The outer catch logs it, and
                            // because sending starts only after all ids are grouped, no mail of
                            // the batch goes out.
                            oDocumentTracks = objController.SelectDocumentTrack(int.Parse(sDocumentsIds[iDocumentIndex]));

                            foreach (DocumentLibraryInfoDocumentTrack oDocumentTrack in oDocumentTracks)
                            {
                                string sDocumentDescription = "";
                                ArrayList oFolderParents = objController.SelectFolderParents(oDocumentTrack.FolderId, oDocumentTrack.PortalId);

                                foreach (DocumentLibraryInfoFolder oFolder in oFolderParents)
                                {
                                    sDocumentDescription = sDocumentDescription + "/" + oFolder.FolderName;
                                }

                                sDocumentDescription = sDocumentDescription + "/" + oDocumentTrack.DocumentName;
                                sDocumentDescription = sDocumentDescription.Trim('/');

                                string sDocumentDescriptionFinal = sDocumentDescription;

                                if (oDocumentTracksByEmails.ContainsKey(oDocumentTrack.DORVATORUserEmail.ToLower()) == false)
                                {
                                    // Each path is preceded by a newline, so the {1} text starts
                                    // on its own line. Example: two tracked documents give
                                    // NewLine, Docs/a.pdf, NewLine, Docs/b.pdf.
                                    oDocumentTracksByEmails.Add(oDocumentTrack.DORVATORUserEmail.ToLower(), Environment.NewLine + sDocumentDescriptionFinal);
                                }
                                else
                                {
                                    oDocumentTracksByEmails[oDocumentTrack.DORVATORUserEmail.ToLower()] = oDocumentTracksByEmails[oDocumentTrack.DORVATORUserEmail.ToLower()] + Environment.NewLine + sDocumentDescriptionFinal;
                                }
                            }
                        }

                        // Hashtable enumeration order is not defined, so recipients are mailed in
                        // no particular order.
                        foreach (DictionaryEntry oDocumentTracksByEmail in oDocumentTracksByEmails)
                        {
                            string sEmail = oDocumentTracksByEmail.Key.ToString();
                            string sDocumentDescriptionFinal = oDocumentTracksByEmail.Value.ToString();

                            string sMailBodyFinal = String.Format(sMailBody, sPortalAlias, sDocumentDescriptionFinal);

                            try
                            {
                                Mail.SendMail(sMailFrom, sEmail, string.Empty, string.Empty, MailPriority.Normal, sMailSubject, MailFormat.Text, System.Text.Encoding.UTF8, sMailBodyFinal, string.Empty, sSMTPServer, sSMTPAuthentication, sSMTPUsername, sSMTPPassword);
                            }
                            catch (Exception exc)
                            {
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
                }
            }
        }

        #endregion

        #region "Send Moderate Mail"

        /// <summary>
        /// Queues a moderation mail for one moderated document, passing its inputs through
        /// ThreadStatic fields as SendTrackMail does. With bSendModeratorsEmail false the uploader
        /// is mailed; with true every moderator of the folder is mailed. In the body, {0} is the
        /// portal alias and {1} the document path.
        /// </summary>
        public static void SendModerateMail(int iDocumentModerateId, int iPortalId, string sMailModerateSubject, string sMailModerateBody, bool bSendModeratorsEmail)
        {
            _iDocumentModerateId = iDocumentModerateId;
            _iPortalId = iPortalId;
            _sMailModerateSubject = sMailModerateSubject;
            _sMailModerateBody = sMailModerateBody;
            _bSendModeratorsEmail = bSendModeratorsEmail;

            SendModerateMail();
        }

        /// <summary>
        /// Runs on the request thread. It loads the SMTP settings, looks up the moderated document,
        /// derives its path, folder and uploader, then starts the thread. If no document is found,
        /// those three fields keep whatever this thread last held and the thread is still started.
        /// Errors are logged, not thrown.
        /// </summary>
        private static void SendModerateMail()
        {
            try
            {
                _sMailFrom = MailInfo["MailFrom"].ToString();
                _sSMTPServer = MailInfo["SMTPServer"].ToString();
                _sSMTPAuthentication = MailInfo["SMTPAuthentication"].ToString();
                _sSMTPUsername = MailInfo["SMTPUsername"].ToString();
                _sSMTPPassword = MailInfo["SMTPPassword"].ToString();
                _sPortalAlias = MailInfo["PortalAlias"].ToString();

                DocumentLibraryController objController = new DocumentLibraryController();
                DocumentLibraryInfoDocument oDocument = objController.SelectDocumentModerate(_iDocumentModerateId);

                if (oDocument != null)
                {
                    string sDocumentDescription = "";
                    // Builds the same slash-joined path as the tracking mail, with the folder
                    // parents looked up for the given portal id.
                    ArrayList oFolderParents = objController.SelectFolderParents(oDocument.FolderId, _iPortalId);

                    foreach (DocumentLibraryInfoFolder oFolder in oFolderParents)
                    {
                        sDocumentDescription = sDocumentDescription + "/" + oFolder.FolderName;
                    }

                    sDocumentDescription = sDocumentDescription + "/" + oDocument.DocumentName;
                    sDocumentDescription = sDocumentDescription.Trim('/');

                    _sDocumentName = sDocumentDescription;
                    _iFolderId = oDocument.FolderId;
                    _iDORVATORUserId = oDocument.DORVATORUserId_Uploaded;
                }

                SendModerateMailThreadStart();
            }
            catch (Exception ex)
            {
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Same copy-and-restore pattern as SendTrackMailThreadStart, carrying the moderation
        /// fields into the new thread's ThreadStatic copies.
        /// </summary>
        private static void SendModerateMailThreadStart()
        {
            bool bSendModeratorsEmail = _bSendModeratorsEmail;
            string sDocumentName = _sDocumentName;
            int iFolderId = _iFolderId;
            int iDORVATORUserId = _iDORVATORUserId;
            int iDocumentModerateId = _iDocumentModerateId;
            int iPortalId = _iPortalId;
            string sMailModerateSubject = _sMailModerateSubject;
            string sMailModerateBody = _sMailModerateBody;
            string sMailFrom = _sMailFrom;
            string sSMTPServer = _sSMTPServer;
            string sSMTPAuthentication = _sSMTPAuthentication;
            string sSMTPUsername = _sSMTPUsername;
            string sSMTPPassword = _sSMTPPassword;
            string sPortalAlias = _sPortalAlias;

            ThreadStart oStart = new ThreadStart(() =>
            {
                _bSendModeratorsEmail = bSendModeratorsEmail;
                _sDocumentName = sDocumentName;
                _iFolderId = iFolderId;
                _iDORVATORUserId = iDORVATORUserId;
                _iDocumentModerateId = iDocumentModerateId;
                _iPortalId = iPortalId;
                _sMailModerateSubject = sMailModerateSubject;
                _sMailModerateBody = sMailModerateBody;
                _sMailFrom = sMailFrom;
                _sSMTPServer = sSMTPServer;
                _sSMTPAuthentication = sSMTPAuthentication;
                _sSMTPUsername = sSMTPUsername;
                _sSMTPPassword = sSMTPPassword;
                _sPortalAlias = sPortalAlias;

                SendModerateMailThread();
            });
            System.Threading.Thread oThread = new System.Threading.Thread(oStart);

            oThread.Start();
        }

        private static void SendModerateMailThread()
        {
            // Makes moderation sends run one at a time under the second lock, which is separate
            // from the tracking lock.
            lock (_LockerModerate)
            {
                try
                {
                    bool bSendModeratorsEmail = _bSendModeratorsEmail;
                    string sDocumentName = _sDocumentName;
                    int iFolderId = _iFolderId;
                    int iDORVATORUserId = _iDORVATORUserId;
                    int iDocumentModerateId = _iDocumentModerateId;
                    int iPortalId = _iPortalId;
                    string sMailModerateSubject = _sMailModerateSubject;
                    string sMailModerateBody = _sMailModerateBody;
                    string sMailFrom = _sMailFrom;
                    string sSMTPServer = _sSMTPServer;
                    string sSMTPAuthentication = _sSMTPAuthentication;
                    string sSMTPUsername = _sSMTPUsername;
                    string sSMTPPassword = _sSMTPPassword;
                    string sPortalAlias = _sPortalAlias;

                    if (bSendModeratorsEmail == false)
                    {
                        // Uploader branch: the recipient is the user whose id was taken from the
                        // document's uploader.
                        DotNetNuke.Entities.Users.UserInfo objUser = DotNetNuke.Entities.Users.UserController.GetUserById(iPortalId, iDORVATORUserId);

                        sMailModerateBody = String.Format(sMailModerateBody, sPortalAlias, sDocumentName);

                        try
                        {
                            Mail.SendMail(sMailFrom, objUser.Email, string.Empty, string.Empty, MailPriority.Normal, sMailModerateSubject, MailFormat.Text, System.Text.Encoding.UTF8, sMailModerateBody, string.Empty, sSMTPServer, sSMTPAuthentication, sSMTPUsername, sSMTPPassword);
                        }
                        catch (Exception exc)
                        {
                            DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                        }
                    }
                    else
                    {
                        DocumentLibraryController objController = new DocumentLibraryController();

                        // Collects moderator addresses in lowercase, so a person reached through
                        // several roles, or also listed directly, is mailed once.
                        Hashtable htEmails = new Hashtable();

                        ArrayList oFoldersDORVATORRoleInfo = new ArrayList();

                        oFoldersDORVATORRoleInfo = objController.SelectFolderDORVATORRoleAssocByFolderId(iFolderId);

                        foreach (DocumentLibraryInfoFolderDORVATORRole oFolderDORVATORRoleInfo in oFoldersDORVATORRoleInfo)
                        {
                            // Only associations with Moderate set count, and each such role is
                            // expanded to its users in the portal.
                            if (oFolderDORVATORRoleInfo.Moderate == true)
                            {
                                DotNetNuke.Security.Roles.RoleController objRoles = new DotNetNuke.Security.Roles.RoleController();
                                ArrayList oUsers = objRoles.GetUsersByRoleName(iPortalId, oFolderDORVATORRoleInfo.DORVATORRoleName);

                                foreach (DotNetNuke.Entities.Users.UserInfo objUser in oUsers)
                                {
                                    if (htEmails.ContainsKey(objUser.Email.ToLower()) == false)
                                    {
                                        htEmails.Add(objUser.Email.ToLower(), sDocumentName);
                                    }
                                }
                            }
                        }

                        ArrayList oFoldersDORVATORUserInfo = new ArrayList();

                        oFoldersDORVATORUserInfo = objController.SelectFolderDORVATORUserAssocByFolderId(iFolderId);

                        foreach (DocumentLibraryInfoFolderDORVATORUser oFolderDORVATORUserInfo in oFoldersDORVATORUserInfo)
                        {
                            // Direct user associations with Moderate set add their user's address
                            // too, unless it is already collected.
                            if (oFolderDORVATORUserInfo.Moderate == true)
                            {
                                DotNetNuke.Entities.Users.UserInfo objUser = DotNetNuke.Entities.Users.UserController.GetUserById(iPortalId, oFolderDORVATORUserInfo.DORVATORUserId);

                                if (htEmails.ContainsKey(objUser.Email.ToLower()) == false)
                                {
                                    htEmails.Add(objUser.Email.ToLower(), sDocumentName);
                                }
                            }
                        }

                        foreach (DictionaryEntry oEmail in htEmails)
                        {
                            string sEmail = oEmail.Key.ToString();

                            // The body is formatted from the template again for each recipient;
                            // the template itself is left unchanged.
                            string sMailModerateBodyFinal = String.Format(sMailModerateBody, sPortalAlias, sDocumentName);

                            try
                            {
                                Mail.SendMail(sMailFrom, sEmail, string.Empty, string.Empty, MailPriority.Normal, sMailModerateSubject, MailFormat.Text, System.Text.Encoding.UTF8, sMailModerateBodyFinal, string.Empty, sSMTPServer, sSMTPAuthentication, sSMTPUsername, sSMTPPassword);
                            }
                            catch (Exception exc)
                            {
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(ex);
                }
            }
        }

        #endregion

        #region "Returnl Url Handling"

        /// <summary>
        /// Extracts the fid, fk, cid, ck and m query values from the URL's absolute form with
        /// regular expressions, ignoring case. It returns them in a table, or null when none was
        /// found. Keys missing from the URL are left out of the table.
        /// </summary>
        public static Hashtable GetReturnUrlParameters(Uri oUri)
        {
            string sUrl = oUri.AbsoluteUri;
            string sFolderId = string.Empty;
            string sFolderKey = string.Empty;
            string sCategoryId = string.Empty;
            string sCategoryKey = string.Empty;
            string sMode = string.Empty;

            // fid and cid may follow ? or &, and capture digits followed by one more non-&
            // character. Example: ?fid=12&m=x captures 12, with the last digit filling the final
            // class. A lone ?fid=7 captures 7.
            string sPatternFolderId = "\\?fid=(?<fid>\\d*[^&])|&fid=(?<fid>\\d*[^&])";
            // fk and ck are recognized only after &. They capture letters, digits, underscore and
            // the characters ? | @ . - ! ~ #, followed by one more non-& character. Example:
            // &fk=ab-c&x captures ab-c.
            string sPatternFolderKey = "&fk=(?<fk>[\\?|@|\\.|\\-|\\!|~|#|\\w]*[^&])";
            string sPatternCategoryId = "\\?cid=(?<cid>\\d*[^&])|&cid=(?<cid>\\d*[^&])";
            string sPatternCategoryKey = "&ck=(?<ck>[\\?|@|\\.|\\-|\\!|~|#|\\w]*[^&])";
            string sPatternMode = "\\?m=(?<m>.*?[^&])|&m=(?<m>.*?[^&])";

            System.Text.RegularExpressions.Match oMatch = null;
            System.Text.RegularExpressions.Group oGroup = null;
            System.Text.RegularExpressions.Regex oRegex = null;

            oRegex = new System.Text.RegularExpressions.Regex(
                sPatternFolderId,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            oMatch = oRegex.Match(sUrl);

            // On a failed match the named group is unsuccessful and its Value is an empty string,
            // so the check below leaves the default empty value.
            oGroup = oMatch.Groups["fid"];

            if (oGroup.Value != null && oGroup.Value != "")
            {
                try
                {
                    sFolderId = oGroup.Value;
                }
                catch (System.Exception exc)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
                }
            }

            oRegex = new System.Text.RegularExpressions.Regex(
                sPatternFolderKey,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            oMatch = oRegex.Match(sUrl);

            oGroup = oMatch.Groups["fk"];

            if (oGroup.Value != null && oGroup.Value != "")
            {
                try
                {
                    sFolderKey = oGroup.Value;
                }
                catch (System.Exception exc)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
                }
            }

            oRegex = new System.Text.RegularExpressions.Regex(
                sPatternCategoryId,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            oMatch = oRegex.Match(sUrl);

            oGroup = oMatch.Groups["cid"];

            if (oGroup.Value != null && oGroup.Value != "")
            {
                try
                {
                    sCategoryId = oGroup.Value;
                }
                catch (System.Exception exc)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
                }
            }

            oRegex = new System.Text.RegularExpressions.Regex(
                sPatternCategoryKey,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            oMatch = oRegex.Match(sUrl);

            oGroup = oMatch.Groups["ck"];

            if (oGroup.Value != null && oGroup.Value != "")
            {
                try
                {
                    sCategoryKey = oGroup.Value;
                }
                catch (System.Exception exc)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
                }
            }

            oRegex = new System.Text.RegularExpressions.Regex(
                sPatternMode,
                RegexOptions.IgnoreCase | RegexOptions.Singleline);

            oMatch = oRegex.Match(sUrl);

            oGroup = oMatch.Groups["m"];

            if (oGroup.Value != null && oGroup.Value != "")
            {
                try
                {
                    sMode = oGroup.Value;
                }
                catch (System.Exception exc)
                {
                    DotNetNuke.Instrumentation.DorvatorLog.Error(exc);
                }
            }

            // Each value is added only when non-empty, so the table holds between zero and five
            // entries.
            Hashtable htParameters = new Hashtable();

            if (sFolderId != string.Empty)
            {
                htParameters.Add("fid", sFolderId);
            }

            if (sFolderKey != string.Empty)
            {
                htParameters.Add("fk", sFolderKey);
            }

            if (sCategoryId != string.Empty)
            {
                htParameters.Add("cid", sCategoryId);
            }

            if (sCategoryKey != string.Empty)
            {
                htParameters.Add("ck", sCategoryKey);
            }

            if (sMode != string.Empty)
            {
                htParameters.Add("m", sMode);
            }

            // Null, rather than an empty table, signals that no parameter was found.
            if (htParameters.Count > 0)
            {
                return htParameters;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Turns each entry into key=value and passes the array to NavigateURL with the tab and
        /// control key. Hashtable enumeration order is not defined, so parameter order in the URL
        /// can vary. Count is read first, so a null result from GetReturnUrlParameters must be
        /// checked before it is passed here.
        /// </summary>
        public static string GetNavigateUrl(int iTabId, string sControlKey, Hashtable oUrlParameters)
        {
            string[] oUrlParametersAdjusted = new string[oUrlParameters.Count];
            int i = 0;

            foreach (DictionaryEntry oUrlParameter in oUrlParameters)
            {
                // Example: entries fid 12 and m x become the strings fid=12 and m=x.
                oUrlParametersAdjusted[i] = oUrlParameter.Key + "=" + oUrlParameter.Value;
                i++;
            }

            return DotNetNuke.Common.Globals.NavigateURL(iTabId, sControlKey, oUrlParametersAdjusted);
        }
        #endregion
    }
}
