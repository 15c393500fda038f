/*
 * Writes the file integrity section of a dashboard export as XML under one namespace. It opens the
 * core integrity database; if the signature check fails it writes only an empty InvalidDatabase
 * element. Otherwise it writes a ValidDatabase element holding the unmodified-file count, each
 * modified file with its hash algorithm and both hashes, and each missing file's path. On both
 * paths every element it opens is closed, so the writer stays balanced for the caller.
 */
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Modules.Dashboard.Components;
using DotNetNuke.Professional.FileIntegrity;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public class FileIntegrityDashboardDataExporter : IDashboardData
    {
        private const string Xmlns = "http://schemas.dotnetnuke.com/2009/01/integrity-report";

        public void ExportData(XmlWriter writer)
        {
            writer.WriteStartElement("FileIntegrityReport", Xmlns);
            FileIntegrityDatabase db = null;
            try
            {
                db = FileIntegrityDatabase.OpenDotNetNukeCoreDatabase();
            }
            catch (SignatureVerificationException)
            {
                // The empty InvalidDatabase element and the report root are both closed here
                // because the method returns early.
                writer.WriteStartElement("InvalidDatabase", Xmlns);
                writer.WriteEndElement();
                writer.WriteEndElement();
                return;
            }
            // The using block disposes the database once writing finishes, including when an
            // exception escapes.
            using (db)
            {
                writer.WriteStartElement("ValidDatabase", Xmlns);
                // Unmodified files are only counted, so the enumeration is walked just to tally
                // entries.
                int unmodifiedCount = 0;
                foreach (var file in db.FindUnmodifiedFiles())
                {
                    unmodifiedCount++;
                }
                writer.WriteElementString("UnmodifiedCount", Xmlns, unmodifiedCount.ToString());

                writer.WriteStartElement("ModifiedFiles", Xmlns);
                foreach (var file in db.FindModifiedFiles())
                {
                    writer.WriteStartElement("ModifiedFile", Xmlns);
                    writer.WriteAttributeString("path", file.RelativePath);
                    writer.WriteAttributeString("algorithm", HashAlgorithms.GetName(file.HashAlgorithm));
                    // The actual hash is computed from the file now and written next to the stored
                    // expected hash, both as base64 of the raw bytes.
                    var actualHash = file.CalculateActualHash();
                    writer.WriteStartElement("ActualHash", Xmlns);
                    writer.WriteBase64(actualHash, 0, actualHash.Length);
                    writer.WriteEndElement();
                    writer.WriteStartElement("ExpectedHash", Xmlns);
                    writer.WriteBase64(file.Hash, 0, file.Hash.Length);
                    writer.WriteEndElement();

                    writer.WriteEndElement();
                }
                writer.WriteEndElement();

                writer.WriteStartElement("MissingFiles", Xmlns);
                foreach (var file in db.FindMissingFiles())
                {
                    writer.WriteStartElement("MissingFile", Xmlns);
                    writer.WriteAttributeString("path", file.RelativePath);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
    }
}
