// Stand-in for PDFBox's org.pdfbox.pdmodel.PDDocument: a PDF file opened through PdfPig.
namespace org.pdfbox.pdmodel
{
    public partial class PDDocument
    {
        internal UglyToad.PdfPig.PdfDocument Document { get; private set; }

        public static PDDocument load(string fileName)
        {
            // Parse errors throw PdfPig exceptions, not PDFBox's java.io.IOException.
            return new PDDocument { Document = UglyToad.PdfPig.PdfDocument.Open(fileName) };
        }

        public PDDocumentInformation getDocumentInformation()
        {
            return new PDDocumentInformation(Document.Information);
        }

        public void close()
        {
            Document.Dispose();
        }
    }
}
