// Stand-in for the NeatUpload library: a file input whose posted file is read from the request and moved to disk.
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.Professional.Brettle.Web.NeatUpload
{
    public partial class InputFile : WebControl
    {
        public InputFile() : base(HtmlTextWriterTag.Input)
        {
        }

        private HttpPostedFile PostedFile
        {
            get { return Page == null ? null : Page.Request.Files[UniqueID]; }
        }

        public bool HasFile
        {
            get { return PostedFile != null && PostedFile.ContentLength > 0; }
        }

        public string FileName
        {
            get { return PostedFile == null ? null : PostedFile.FileName; }
        }

        public long ContentLength
        {
            get { return PostedFile == null ? 0 : PostedFile.ContentLength; }
        }

        /// <summary>
        /// The options argument is ignored in this stub, and SaveAs overwrites an existing file,
        /// unlike NeatUpload, which throws on an existing file unless Overwrite is set.
        /// </summary>
        public void MoveTo(string path, MoveToOptions options)
        {
            PostedFile.SaveAs(path);
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "file");
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            base.AddAttributesToRender(writer);
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            if (Page != null && Page.Form != null)
            {
                Page.Form.Enctype = "multipart/form-data";
            }
        }
    }
}
