/*
 * Exposes DNN Web API endpoints for a dashboard module: version pings gated at three access
 * levels, a greeting with the current user and portal, an XML export of the installed dashboard
 * controls, and a per-user favourite control name. The favourite is kept as a host setting whose
 * key includes the user ID. POST writes it and GET reads it, and both wrap the outcome in the
 * result types from the module's JSON helper file.
 */
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Instrumentation;
using DotNetNuke.Modules.Dashboard;
using DotNetNuke.Modules.Dashboard.Components;
using DotNetNuke.Web.Api;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Xml;

namespace DorvatorDash.SimpleDashboard.Services {
    public class DashController : DorvatorApiController {
        [HttpGet]
        [AllowAnonymous]
        public string Ping() {
            return "Dorvator Dash Version 01.00.00";
        }

        [HttpGet]
        [DorvatorAuthorize(StaticRoles = "Administrators")]
        public string PingAdmin() {
            return "Dorvator Dash Version (Admin) 01.00.00";
        }

        [HttpGet]
        [RequireHost]
        public string PingHost() {
            return "Dorvator Dash Version (Host) 01.00.00";
        }

        [HttpGet]
        [AllowAnonymous]
        public HelloWorldInfo HelloWorld() {
            HelloWorldInfo hello = new HelloWorldInfo();
            hello.Username = UserInfo.Username;
            hello.portalId = PortalSettings.PortalId;
            hello.Message = "Hello, Webinar Attendees!";
            return hello;
        }

        [HttpGet]
        [RequireHost]
        public XmlElement Controls() {
            string xml = "<dashboard>";
            List<DashboardControl> objDashboardControls = DashboardController.GetDashboardControls(true);
            if (objDashboardControls != null && objDashboardControls.Count > 0) {
                string nodeFormat = "<dashControl name=\"{0}\">{1}</dashControl>";
                foreach (DashboardControl dc in objDashboardControls) {
                    StringWriter dataWriter = new StringWriter();
                    XmlTextWriter xmlWriter = new XmlTextWriter(dataWriter);
                    // Each control's controller class is created by reflection. A class that does
                    // not implement IDashboardData yields null, and that control is left out of
                    // the export instead of causing a failure.
                    IDashboardData objDashboardData = Activator.CreateInstance(Reflection.CreateType(dc.ControllerClass)) as IDashboardData;
                    if (objDashboardData != null) {
                        objDashboardData.ExportData(xmlWriter);
                        xmlWriter.Flush();
                        // For a control titled T, this appends <dashControl name="T">exported
                        // XML</dashControl> to the growing string.
                        xml += String.Format(nodeFormat, dc.LocalizedTitle, dataWriter.ToString());
                    }
                }
            }
            xml += "</dashboard>";

            XmlDocument doc = new XmlDocument();
            // Parsing the concatenated string gives a document from which the root dashboard
            // element can be returned. With no controls, the result is an empty dashboard element.
            doc.LoadXml(xml);
            XmlElement element = (XmlElement)doc.SelectSingleNode("dashboard");
            return element;
        }

        [HttpGet]
        [HttpPost]
        [RequireHost]
        public object FavoriteDashControl() {
            // Passing null makes a POST fall back to reading the raw request body.
            return FavoriteDashControl(null);
        }

        [HttpGet]
        [HttpPost]
        [RequireHost]
        public object FavoriteDashControl(string nameJson) {
            // This status is returned unchanged when there is no user, or when the request is
            // neither POST nor GET.
            SimpleResult result = new SimpleResult("Invalid Result");
            try {
                UserInfo user = UserInfo;
                if (user != null) {
                    HttpRequestMessage request = Request;
                    HttpRequest req = System.Web.HttpContext.Current.Request;
                    // For user ID 5 the key is dashControlName_User5, so each user keeps a
                    // separate favourite in the shared host settings.
                    var settingName = string.Format("dashControlName_User{0}", user.UserID);
                    if (req.RequestType == "POST") {
                        if (nameJson == null) {
                            // The body is rewound because the pipeline may already have read it;
                            // without the rewind, ReadToEnd could return an empty string.
                            req.InputStream.Position = 0;
                            nameJson = new StreamReader(req.InputStream).ReadToEnd();
                        }
                        SimpleRequest request2 = JsonSerializer.Deserialize<SimpleRequest>(nameJson);
                        // The body must look like {"data":"name"}. A data value that is not a
                        // string throws an invalid cast, and the catch turns that into an error
                        // result.
                        string dashControlName = (string)request2.data;
                        HostController.Instance.Update(settingName, dashControlName);
                        result.Result = "success";
                        result.data = null;
                    } else if (req.RequestType == "GET") {
                        string dashControlName = HostController.Instance.GetString(settingName, null);
                        if (String.IsNullOrEmpty(dashControlName)) {
                            // A missing or empty setting is reported as the literal text "null",
                            // not as a JSON null.
                            dashControlName = "null";
                        }
                        result = new SimpleResult("success");
                        result.data = dashControlName;
                    }
                }
            } catch (Exception ex) {
                // Any failure, including malformed JSON, replaces the result with an "error"
                // status that carries the exception message.
                result = new FullResult("error", ex);
            }
            return result;
        }
    }

    public class HelloWorldInfo {
        public string Username { get; set; }
        public int portalId { get; set; }
        public string Message { get; set; }
    }
}
