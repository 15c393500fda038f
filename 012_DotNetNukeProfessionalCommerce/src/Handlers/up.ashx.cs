/*
 * Accepts an admin file upload posted as tmpUpload, saves it through FileController with its title
 * and description, and writes back the new file id, or "failed" when no file was posted. When a
 * prod query value is present, the saved file is also linked to that product with an optional
 * purchase date. A failure while linking is logged, and the file id is still returned.
 */
using System;
using System.Web;
using System.Threading;
using DotNetNuke.Professional.Commerce.Files;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce.Handlers
{
    public class up : HandlerBase
    {
        public override void ProcessRequest(HttpContext context)
        {
            // The admin requirement is set before base processing runs.
            this.AdminRequired = true;
            this.AdminRequired = true;

            base.ProcessRequest(context);

            string result = "failed";

            if (context.Request.Files.Count > 0)
            {
                HttpPostedFile f = context.Request.Files["tmpUpload"];

                FileInfo fi = new FileInfo();
                fi.ContentType = f.ContentType;
                fi.FileSize = f.ContentLength;
                // Spaces in the name become underscores; for example, "my file.pdf" is stored as
                // "my_file.pdf".
                fi.FileName = f.FileName.Replace(" ", "_");

                string desc = string.Empty;
                if (context.Request.Form["desc"] != null)
                {
                    desc = context.Request.Form["desc"];
                }
                fi.Description = desc;

                string title = string.Empty;
                if (context.Request.Form["title"] != null)
                {
                    title = context.Request.Form["title"];
                }
                fi.Title = title;

                fi.RequiresAgreement = false;
                fi.RequiresRole = false;
                fi.PortalId = this.PortalId;

                // The buffer is sized to the stream length, and the whole stream is read into it
                // in one call.
                byte[] fileContents = new Byte[Convert.ToInt32(f.InputStream.Length - 1) + 1];
                f.InputStream.Read(fileContents, 0, Convert.ToInt32(f.InputStream.Length));

                fi.FileData = fileContents;

                FileController fCtrl = new FileController();
                Guid fileId = fCtrl.FileSave(fi);

                if (!string.IsNullOrEmpty(context.Request.QueryString["prod"]))
                {
                    Guid productId = Guid.Empty;
                    try
                    {
                        productId = new Guid(context.Request.QueryString["prod"]);
                        DateTime purchDate = DateTime.MinValue;

                        if (!string.IsNullOrEmpty(context.Request.Form["purchasedate"]))
                        {
                            // The purchase date is parsed in the current thread's culture, and it
                            // stays DateTime.MinValue when none is posted.
                            purchDate = DateTime.Parse(context.Request.Form["purchasedate"].ToString(), System.Threading.Thread.CurrentThread.CurrentCulture);
                        }

                        // add file and purch date to product (settings for downloadable file)
                        fCtrl.FileAddToProduct(fileId, productId, purchDate);
                    }
                    catch (Exception e)
                    {
                        DotNetNuke.Services.Exceptions.Exceptions.LogException(e);
                    }
                }

                // The file id is returned whether or not linking to the product succeeded.
                result = fileId.ToString();
            }

            context.Response.ContentType = "text/plain";
            context.Response.Write(result);
        }
    }
}
