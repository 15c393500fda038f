/*
 * Serves a JPEG thumbnail for a document library picture and keeps each generated thumbnail on
 * disk for reuse. Page_Load reads the document, portal and tab-module ids and the target size from
 * the query string, then builds a cache file name from them. If that file already exists,
 * GetThumbnail streams it back. Otherwise the document is looked up for the current user and, if
 * it is a picture, CreateAndGetThumbnail scales it onto a background colour from
 * GetThumbnailBackgroundColor, saves the JPEG into the cache and writes the same bytes to the
 * response.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Web;
using System.Web.UI.WebControls;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Instrumentation;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Professional.DocumentLibrary
{
    public class GetThumbnailPage : System.Web.UI.Page
    {
        private void Page_Load(object sender, System.EventArgs e)
        {
            try
            {
                // -1 marks an id that was absent or could not be parsed, and the size defaults to
                // 125 x 125 pixels.
                int iDocumentId = -1, iPortalId = -1;
                int iWidth = 125, iHeight = 125;
                int iTabModuleId = -1;

                if (Request.QueryString["did"] != null)
                {
                    // A parse failure is logged and leaves the default, so a bad value never stops
                    // the request. Only the document id goes through Security.URLDecode.
                    try { iDocumentId = int.Parse(Security.URLDecode(Request.QueryString["did"])); }
                    catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                }

                if (Request.QueryString["pid"] != null)
                {
                    try { iPortalId = int.Parse(Request.QueryString["pid"]); }
                    catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                }

                if (Request.QueryString["tmid"] != null)
                {
                    try { iTabModuleId = int.Parse(Request.QueryString["tmid"]); }
                    catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                }

                if (Request.QueryString["width"] != null)
                {
                    try { iWidth = int.Parse(Request.QueryString["width"]); }
                    catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                }

                if (Request.QueryString["height"] != null)
                {
                    try { iHeight = int.Parse(Request.QueryString["height"]); }
                    catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
                }

                // Approve document only in module
                int iUserId = -1;
                if (Request.IsAuthenticated)
                {
                    // The user is looked up in the portal given by pid, so -1 is passed when pid
                    // was missing. Anonymous requests keep user id -1 for SelectDocument.
                    DotNetNuke.Entities.Users.UserInfo oUserInfo = DotNetNuke.Entities.Users.UserController.GetUserByName(iPortalId, Page.User.Identity.Name);
                    iUserId = oUserInfo.UserID;
                }

                // Example: tmid 7, did 42, width 125 and height 100 give 7_42_125_100.jpg under
                // Security.ThumbnailFolderPath, so each size of each document in each tab module
                // is cached separately and later requests skip resizing.
                string sThumbnailPath = Security.ThumbnailFolderPath + iTabModuleId + "_" + iDocumentId + "_" + iWidth + "_" + iHeight + ".jpg";
                if (!File.Exists(sThumbnailPath))
                {
                    DocumentLibraryController oController = new DocumentLibraryController();
                    // If the document is not found for this user, or its name is not a picture,
                    // nothing is written and the response stays empty.
                    DocumentLibraryInfoDocument oDocument = oController.SelectDocument(iDocumentId, iUserId);
                    if (oDocument != null)
                    {
                        if (Security.IsPicture(oDocument.DocumentName))
                        {
                            string sFolderPath = Security.GetFolderPath(oDocument.FolderId);
                            // The file on disk is named by DocumentNameInternal, not by the
                            // display name that IsPicture checked.
                            string sFileFullPath = Path.Combine(sFolderPath, oDocument.DocumentNameInternal);

                            Color oBackgroundColor = GetThumbnailBackgroundColor(iTabModuleId);

                            CreateAndGetThumbnail(sFileFullPath, sThumbnailPath, iWidth, iHeight, oBackgroundColor);
                        }
                    }
                }
                else GetThumbnail(sThumbnailPath);
            }
            catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
        }

        /// <summary>
        /// Reads the whole cached file into memory, then clears any buffered output so only the
        /// JPEG bytes and their headers are sent. CompleteRequest ends the pipeline after the
        /// write.
        /// </summary>
        private void GetThumbnail(string fileName)
        {
            // Response image or attachement
            FileStream oFileStream = File.OpenRead(fileName);
            int iContentLength = System.Convert.ToInt32(oFileStream.Length);
            byte[] baContent = new byte[oFileStream.Length];
            oFileStream.Read(baContent, 0, iContentLength);
            oFileStream.Close();

            Response.Clear();
            Response.ContentType = "image/jpeg";
            Response.AddHeader("Content-Length", iContentLength.ToString());
            Response.AddHeader("Accept-Ranges", "bytes");
            Response.AddHeader("Accept-Header", iContentLength.ToString());
            Response.BinaryWrite(baContent);
            HttpContext.Current.ApplicationInstance.CompleteRequest();
        }
        
        /// <summary>
        /// Does nothing if the source file is missing. Any failure while loading, scaling or saving
        /// falls to the catch, which streams the module's default image instead. The finally
        /// disposes the scaled bitmap.
        /// </summary>
        private void CreateAndGetThumbnail(string fileName, string thumbnailFileName, int width, int height, Color backgroundColor)
        {
            if (File.Exists(fileName))
            {
                Bitmap oBitmap = null, oResizedBitmap = null;

                try
                {
                    oResizedBitmap = new Bitmap(fileName);
                    ImageFormat oImageFormat = oResizedBitmap.RawFormat;
                    // As the Bitmap constructor below shows, iResizedHeight ends up as the output
                    // width and iResizedWidth as the output height. Both start at the requested
                    // box.
                    int iResizedHeight = width;
                    int iResizedWidth = height;
                    // When only one side is over the box, the other side is scaled by the same
                    // ratio: 300 x 100 into 125 x 125 gives 125 x 41. When both sides are over,
                    // the side with the larger overflow sets the scale.
                    if (oResizedBitmap.Width > width && oResizedBitmap.Height > height)
                    {
                        int iWidthDelta = oResizedBitmap.Width - width;
                        int iHeightDelta = oResizedBitmap.Height - height;
                        // Example with a 125 x 125 box: a 400 x 200 picture has deltas 275 and 75,
                        // so the height becomes 125 * 200 / 400 = 62 and the output is 125 x 62. A
                        // 200 x 400 picture gives 62 x 125, and equal deltas keep the full box.
                        if (iWidthDelta > iHeightDelta) iResizedWidth = width * oResizedBitmap.Height / oResizedBitmap.Width;
                        else if (iHeightDelta > iWidthDelta) iResizedHeight = height * oResizedBitmap.Width / oResizedBitmap.Height;
                    }
                    else if (oResizedBitmap.Width > width) iResizedWidth = width * oResizedBitmap.Height / oResizedBitmap.Width;
                    else if (oResizedBitmap.Height > height) iResizedHeight = height * oResizedBitmap.Width / oResizedBitmap.Height;
                    else
                    {
                        // A picture that already fits inside the box keeps its own size and is not
                        // enlarged.
                        iResizedHeight = oResizedBitmap.Width;
                        iResizedWidth = oResizedBitmap.Height;
                    }
                    oBitmap = new Bitmap(iResizedHeight, iResizedWidth);
                    Graphics g = Graphics.FromImage(oBitmap);
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    SolidBrush oSolidBrush = new SolidBrush(backgroundColor);
                    // The fill shows where the source has transparent pixels, because the JPEG
                    // output cannot keep an alpha channel.
                    g.FillRectangle(oSolidBrush, 0, 0, iResizedHeight, iResizedWidth);
                    g.DrawImage(oResizedBitmap, 0, 0, iResizedHeight, iResizedWidth);
                    // A Bitmap loaded from a file keeps that file locked until it is disposed, so
                    // the source is released before the thumbnail is written.
                    oResizedBitmap.Dispose();
                    // Save thumbnail file
                    FileStream oFileStream = new FileStream(thumbnailFileName, System.IO.FileMode.Create);
                    // The stream was opened with FileMode.Create, so an existing file at this path
                    // is replaced.
                    oBitmap.Save(oFileStream, ImageFormat.Jpeg);
                    // Response content 
                    byte[] baContent = new byte[oFileStream.Length];
                    // Save leaves the position at the end of the stream. Rewinding lets the bytes
                    // just written to the cache be read back for the response.
                    oFileStream.Position = 0;
                    oFileStream.Read(baContent, 0, (int)oFileStream.Length);
                    oFileStream.Close();
                    oFileStream.Dispose();

                    Response.ContentType = "image/jpeg";
                    Response.BinaryWrite(baContent);
                    HttpContext.Current.ApplicationInstance.CompleteRequest();
                }
                catch
                {
                    // Response default thumbnail image file path
                    FileStream oFileStream = new FileStream(Server.MapPath("~/DesktopModules/DrameTra/DocumentLibrary/images/tDocumentView.png"), System.IO.FileMode.Open);
                    // The fallback image is read from a fixed path under the application root. If
                    // that read fails too, the exception leaves this method and Page_Load logs it.
                    byte[] baContent = new byte[oFileStream.Length];
                    oFileStream.Read(baContent, 0, (int)oFileStream.Length);
                    oFileStream.Close();
                    oFileStream.Dispose();

                    Response.ContentType = "image/jpeg";
                    Response.BinaryWrite(baContent);
                    HttpContext.Current.ApplicationInstance.CompleteRequest();
                }
                finally
                {
                    if (oBitmap != null) oBitmap.Dispose();
                }
            }
        }

        private Color GetThumbnailBackgroundColor(int tabModuleId)
        {
            // White is returned when no tab module id was given, when there are no settings, or
            // when dl_ThumbnailBackgroundColor is empty or cannot be parsed.
            Color oColor = Color.White;
            if (tabModuleId == -1) return oColor;

            ModuleController oModuleController = new ModuleController();
            System.Collections.Hashtable oSettings = oModuleController.GetTabModuleSettings(tabModuleId);
            if (oSettings == null) return oColor;

            if (!string.IsNullOrEmpty((string)oSettings["dl_ThumbnailBackgroundColor"]))
            {
                // ColorTranslator.FromHtml accepts forms such as #RRGGBB or a named colour. A
                // parse error is logged and white is kept.
                try { oColor = System.Drawing.ColorTranslator.FromHtml(oSettings["dl_ThumbnailBackgroundColor"].ToString()); }
                catch (Exception exc) { Instrumentation.DorvatorLog.Error(exc); }
            }

            return oColor;
        }
        
        /// <summary>
        /// Matches the Image.GetThumbnailImageAbort signature and always returns true.
        /// </summary>
        public bool ThumbnailCallback()
        {
            return true;
        }
    }
}
