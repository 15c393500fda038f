// DocumentWorker imports this namespace; the PDF text itself comes from org.pdfbox.
namespace DotNetNuke.Professional.SearchCrawler.Pdf
{
}
