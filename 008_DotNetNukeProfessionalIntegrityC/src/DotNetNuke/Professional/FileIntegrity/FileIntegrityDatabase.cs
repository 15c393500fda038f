using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Hosting;
using System.Xml;

namespace DotNetNuke.Professional.FileIntegrity
{
    /// <summary>
    /// The signed list of a site's core files and their hashes. The file holds the entries, the signer's certificate and an
    /// RSA signature over the entries; opening it verifies the signature, so a database that was altered is never used.
    /// </summary>
    /// <remarks>
    /// Layout: &lt;fileIntegrityDatabase&gt;&lt;files&gt;&lt;file path="bin/A.dll" algorithm="OID" hash="base64"/&gt;...&lt;/files&gt;
    /// &lt;certificate&gt;base64 DER&lt;/certificate&gt;&lt;signature&gt;base64&lt;/signature&gt;&lt;/fileIntegrityDatabase&gt;.
    /// The signature (SHA-256, PKCS#1) covers the UTF-8 text of one line "algorithm hash path\n" per file, in file order.
    /// </remarks>
    public class FileIntegrityDatabase : IDisposable
    {
        public const string CoreDatabaseFileName = "DotNetNuke.signatures";

        private readonly SignedFileCollection _signedFiles = new SignedFileCollection();
        private readonly HashSet<string> _paths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        private FileIntegrityDatabase(X509Certificate2 certificate)
        {
            Certificate = certificate;
        }

        /// <summary>Opens the database of the running site's core files, kept at the site root.</summary>
        public static FileIntegrityDatabase OpenDotNetNukeCoreDatabase()
        {
            var root = HostingEnvironment.ApplicationPhysicalPath ?? AppDomain.CurrentDomain.BaseDirectory;
            return Open(Path.Combine(root, CoreDatabaseFileName), root);
        }

        /// <summary>Reads and verifies a database whose paths are relative to <paramref name="rootFolder"/>.</summary>
        public static FileIntegrityDatabase Open(string databaseFile, string rootFolder)
        {
            var doc = new XmlDocument();
            doc.Load(databaseFile);
            var rootNode = doc.DocumentElement;
            X509Certificate2 certificate;
            byte[] signature;
            try
            {
                certificate = new X509Certificate2(Convert.FromBase64String(rootNode.SelectSingleNode("certificate").InnerText.Trim()));
                signature = Convert.FromBase64String(rootNode.SelectSingleNode("signature").InnerText.Trim());
            }
            catch (Exception ex)
            {
                throw new SignatureVerificationException("The file integrity database has no readable certificate or signature.", ex);
            }

            var db = new FileIntegrityDatabase(certificate);
            var signedText = new StringBuilder();
            foreach (XmlElement node in rootNode.SelectNodes("files/file"))
            {
                var path = node.GetAttribute("path");
                var algorithm = node.GetAttribute("algorithm");
                var hash = node.GetAttribute("hash");
                signedText.Append(algorithm).Append(' ').Append(hash).Append(' ').Append(path).Append('\n');
                byte[] hashBytes;
                try
                {
                    hashBytes = Convert.FromBase64String(hash);
                }
                catch (FormatException ex)
                {
                    throw new SignatureVerificationException("The file integrity database holds a malformed hash.", ex);
                }
                db._signedFiles.Add(new SignedFile(rootFolder, path, algorithm, hashBytes));
                db._paths.Add(NormalizePath(path));
            }

            using (var rsa = certificate.GetRSAPublicKey())
            {
                if (rsa == null || !rsa.VerifyData(Encoding.UTF8.GetBytes(signedText.ToString()), signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
                {
                    db.Dispose();
                    throw new SignatureVerificationException("The signature of the file integrity database does not match its content.");
                }
            }
            return db;
        }

        public X509Certificate2 Certificate { get; private set; }

        public SignedFileCollection SignedFiles
        {
            get { return _signedFiles; }
        }

        public IEnumerable<SignedFile> FindUnmodifiedFiles()
        {
            return _signedFiles.Where(f => f.Exists && f.VerifyData());
        }

        public IEnumerable<SignedFile> FindModifiedFiles()
        {
            return _signedFiles.Where(f => f.Exists && !f.VerifyData());
        }

        public IEnumerable<SignedFile> FindMissingFiles()
        {
            return _signedFiles.Where(f => !f.Exists);
        }

        /// <summary>Whether the database lists the file, whichever separator the path uses.</summary>
        public bool ContainsEntryForFile(string relativePath)
        {
            return _paths.Contains(NormalizePath(relativePath));
        }

        private static string NormalizePath(string path)
        {
            return (path ?? string.Empty).Replace('\\', '/').TrimStart('/');
        }

        public void Dispose()
        {
            if (Certificate != null)
            {
                Certificate.Reset();
            }
        }
    }
}
