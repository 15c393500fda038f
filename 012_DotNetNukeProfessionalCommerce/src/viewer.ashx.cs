/*
 * Streams a stored file as a download. This happens only when the fk query value parses as a GUID
 * and FileGetForDownload returns a file for that key and the current user. The download is logged
 * before any bytes are written, and a logging failure is swallowed so it does not stop the
 * download.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

using DotNetNuke;
using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.Files; 

namespace DotNetNuke.Professional.Commerce
{
	/// <summary>
	/// Protected file downloads, for PDS (and possibly other providers)
	/// </summary>
	/// <remarks></remarks>
	public class viewer: HandlerBase
	{
		public override void ProcessRequest(HttpContext context)
		{
			        
		    base.ProcessRequest(context);             
            
			Guid FileKey = Guid.Empty;
			string ContentType = string.Empty;

			if (context.Request.QueryString["fk"] != null)
			{
				try
				{
					// A malformed fk makes the Guid constructor throw; the catch resets the key to
					// Empty, so the request ends without sending a file.
					FileKey = new Guid(context.Request.QueryString["fk"]);
				}
				catch
				{
					FileKey = Guid.Empty;
				}
			}
			
			if (FileKey != Guid.Empty)
			{
				// Lookup FileKey
				FileController oFC = new FileController();
				// A null result sends nothing and leaves the response untouched.
				Files.FileInfo oF = oFC.FileGetForDownload(FileKey, UserId);
                // v5 purchase check
				if (oF != null)
				{					
						try
						{
							ContentType = oF.ContentType;
							// Log the download
							oFC.FilesSaveLog(oF.FileId, FileKey, UserId, context.Request.UserHostAddress, context.Request.UserAgent, context.Request.UrlReferrer != null ? context.Request.UrlReferrer.ToString() : string.Empty);
						}
						catch
						{ }
						
						// stream the file
                        byte[] byteData = null;
                        byteData = ((byte[])oF.FileData);

						context.Response.Clear();
						context.Response.ContentType = ContentType;
						// The attachment disposition tells browsers to save the file rather than
						// display it inline.
						context.Response.AddHeader("Content-Disposition", "attachment;filename=" + HttpUtility.HtmlEncode(oF.FileName.ToString()));
                        context.Response.BinaryWrite(byteData);
				}
			}
		}
	}
}
