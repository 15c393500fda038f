/*
 * Loads an XML file from a fixed folder under the application's map path and collects the inner
 * text of each non-comment child of the first duplicatePatterns element. It returns that list, or
 * null when the file cannot be loaded or yields no entries.
 */
using System.Collections;
using System.Xml;


namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
	public class SearchSpiderDuplicatePatterns
	{
        public SearchSpiderDuplicatePatterns() { }

        public ArrayList GetDuplicatePatterns()
        {
            XmlDocument oXmlDocument = LoadXmlDocument();
            ArrayList oArrayList    = null;

            if (oXmlDocument != null)
            {
                oArrayList = GetXmlDocumentValues(oXmlDocument);
                // An empty list is turned into null, so callers check only for null to detect that
                // no patterns exist.
                if (oArrayList.Count > 0)
                {
                    return oArrayList;
                }
                else
                {
                    return null;
                }

            }
            else
            {
                return null;
            }
        }

        private XmlDocument LoadXmlDocument()
        {

            XmlDocument oXmlDocument = new XmlDocument();
            try
            {
                string filename = Common.Globals.ApplicationMapPath +
                    "\\DesktopModules\\DrameTra\\SearchCrawler\\SearchSpiderDuplicatePatterns.xml";

                oXmlDocument.Load(filename);
                return (oXmlDocument);
            }
            catch
            {
                // Any load failure, such as a missing file or malformed XML, is swallowed and
                // reported as null.
                return null;
            }
        }

        private ArrayList GetXmlDocumentValues(XmlDocument oXmlDocument)
        {

            ArrayList dictArray = new ArrayList();


            // The // path matches the element at any depth, and only the first match in document
            // order is read.
            XmlNode xmlDataTree = oXmlDocument.SelectSingleNode("//duplicatePatterns");

            if (xmlDataTree != null)
            {
                foreach (XmlNode node in xmlDataTree.ChildNodes)
                {
                    // Comment children are skipped, and every other child node adds its InnerText.
                    if (node != null && node.NodeType != XmlNodeType.Comment)
                    {
                        dictArray.Add(node.InnerText);
                    }
                }
            }
            // When the element is absent, this returns an empty list rather than null.
            return dictArray;

        }
	}
}
