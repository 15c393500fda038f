// Stand-in for PDFBox's org.pdfbox.util.PDFTextStripper: the text of every page, through PdfPig.
using System.Text;
using org.pdfbox.pdmodel;

namespace org.pdfbox.util
{
    public partial class PDFTextStripper
    {
        public string getText(PDDocument document)
        {
            var text = new StringBuilder();
            foreach (var page in document.Document.GetPages())
            {
                text.AppendLine(UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(page));
            }
            return text.ToString();
        }
    }
}
