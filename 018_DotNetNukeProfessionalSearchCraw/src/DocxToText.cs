/*
 * Opens a .docx file as a zip archive and reads its word/document.xml part as a stream. It keeps
 * the text inside WordprocessingML t elements, turns tab elements into tabs, and turns breaks and
 * paragraph ends into new lines. A missing document part yields an empty string.
 */
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The text of a Word 2007 document: the runs of word/document.xml, a line per paragraph.
    /// </summary>
    public class DocxToText
    {
        private const string WordNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";

        private readonly string _fileName;

        public DocxToText(string fileName)
        {
            _fileName = fileName;
        }

        public string ExtractText()
        {
            var text = new StringBuilder();
            // The archive is disposed when extraction ends, including on the early return.
            using (ZipArchive archive = ZipFile.OpenRead(_fileName))
            {
                ZipArchiveEntry document = archive.GetEntry("word/document.xml");
                if (document == null)
                    return string.Empty;

                using (XmlReader reader = XmlReader.Create(document.Open()))
                {
                    bool inText = false;
                    while (reader.Read())
                    {
                        // Text nodes carry no namespace, so they are tested before the namespace
                        // check, and only those inside an open t element are kept.
                        if ((reader.NodeType == XmlNodeType.Text || reader.NodeType == XmlNodeType.SignificantWhitespace || reader.NodeType == XmlNodeType.Whitespace) && inText)
                            text.Append(reader.Value);
                        else if (reader.NamespaceURI != WordNamespace)
                            continue;
                        else if (reader.NodeType == XmlNodeType.Element && reader.LocalName == "t")
                            inText = !reader.IsEmptyElement;
                        else if (reader.NodeType == XmlNodeType.EndElement && reader.LocalName == "t")
                            inText = false;
                        else if (reader.NodeType == XmlNodeType.Element && reader.LocalName == "tab")
                            text.Append('\t');
                        else if (reader.NodeType == XmlNodeType.Element && (reader.LocalName == "br" || reader.LocalName == "cr"))
                            text.AppendLine();
                        else if (reader.NodeType == XmlNodeType.EndElement && reader.LocalName == "p")
                            text.AppendLine();
                    }
                }
            }
            return text.ToString();
        }
    }
}
