// Stand-in for PDFBox's org.pdfbox.pdmodel.PDDocumentInformation: the document's info dictionary.
namespace org.pdfbox.pdmodel
{
    public partial class PDDocumentInformation
    {
        private readonly UglyToad.PdfPig.Content.DocumentInformation _information;

        /// <summary>
        /// Internal, over PdfPig's data; PDFBox's constructors are public.
        /// </summary>
        internal PDDocumentInformation(UglyToad.PdfPig.Content.DocumentInformation information)
        {
            _information = information;
        }

        public string getTitle()
        {
            return _information.Title;
        }
    }
}
