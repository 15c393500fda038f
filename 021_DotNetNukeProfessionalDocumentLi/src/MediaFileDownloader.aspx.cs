namespace DotNetNuke.Professional.DocumentLibrary
{
    using System;
    using DotNetNuke.Services.Exceptions;

    // Incase IIS is setup to allow certain file extensions only(jpg, gif, bmp etc), we cannot
    // skip through it to download the file.So we use a virtual aspx page to
    // download the file.
	/// <summary>
	/// Media File downloader
	/// </summary>
	public class MediaFileDownloaderPage : System.Web.UI.Page
	{
        /// <summary>
        /// Handles the Load event of the Page control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected void Page_Load(object sender, EventArgs e)
		{
			try
			{
				if (Request.Browser.Cookies == true)
				{
					if (Request.Cookies["MediaFileDownload"] != null)
					{
						var objCookie = Request.Cookies["MediaFileDownload"];
                        Response.Redirect(objCookie.Value, true);
					}
				}
			}
			catch (Exception exc)
			{
				// Module failed to load
				Exceptions.ProcessModuleLoadException(this, exc);
			}
		}
	}
}
