/*
 * Builds a throwaway site and a matching platform copy in the temp folder, then runs the build's
 * MakeCoreSignatures.sh with bash to sign the site into its core signature database.
 * FileIntegrityDatabase then opens that database to check how files are sorted into unmodified,
 * modified and missing, and that tampering throws SignatureVerificationException. Two further
 * tests drive IntegrityPresenter with a fake view and a database factory that throws or gives
 * null. xUnit constructs and disposes the class around each test, so every test gets a fresh site,
 * and Dispose deletes the whole temp folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using DotNetNuke.Professional.FileIntegrity;
using DotNetNuke.Professional.IntegrityChecker.FileIntegrity;
using Xunit;

namespace IntegrityChecker.Tests
{
    /// <summary>
    /// The signed database the build writes (MakeCoreSignatures.sh) read by the file integrity library, on a small site of its own.
    /// </summary>
    public class FileIntegrityDatabaseTests : IDisposable
    {
        /// <summary>
        /// A new GUID for each instance keeps concurrent or repeated runs in separate folders.
        /// </summary>
        private readonly string _root = Path.Combine(Path.GetTempPath(), "integrity-" + Guid.NewGuid().ToString("N"));
        private readonly string _site;

        public FileIntegrityDatabaseTests()
        {
            _site = Path.Combine(_root, "site");
            var platform = Path.Combine(_root, "platform");
            // Each file is written with identical content under platform/Site and under the site,
            // its own relative path serving as the content.
            foreach (var file in new[] { "Default.aspx", "Portals/_default/skin.css", "Resources/a.js" })
            {
                Write(Path.Combine(platform, "Site", file), file);
                Write(Path.Combine(_site, file), file);
            }
            // The assembly exists only in the site, yet the first test expects it among the
            // unmodified files.
            Write(Path.Combine(_site, "bin/DotNetNuke.dll"), "assembly");
            var script = Path.Combine(TestSupport.SiteClient.RepositoryRoot(), "008_DotNetNukeProfessionalIntegrityC/src/MakeCoreSignatures.sh");
            // The script gets the site, the platform folder and a keys folder, each quoted so
            // paths with spaces stay whole.
            var process = Process.Start(new ProcessStartInfo("bash", string.Format("\"{0}\" \"{1}\" \"{2}\" \"{3}\"", script, _site, platform, Path.Combine(_root, "keys"))) { UseShellExecute = false });
            process.WaitForExit();
            // A non-zero exit means signing failed, so setup stops here.
            Assert.Equal(0, process.ExitCode);
        }

        private string DatabaseFile
        {
            // The database sits in the site root under the library's fixed file name.
            get { return Path.Combine(_site, FileIntegrityDatabase.CoreDatabaseFileName); }
        }

        [Fact]
        public void SignedDatabase_SortsFilesIntoUnmodifiedModifiedAndMissing()
        {
            File.AppendAllText(Path.Combine(_site, "Portals/_default/skin.css"), "/* changed */");
            File.Delete(Path.Combine(_site, "Resources/a.js"));

            using (var db = FileIntegrityDatabase.Open(DatabaseFile, _site))
            {
                // Ordinal sorting puts Default.aspx before bin/DotNetNuke.dll, since upper-case D
                // (0x44) comes before lower-case b (0x62).
                Assert.Equal(new[] { "Default.aspx", "bin/DotNetNuke.dll" }, db.FindUnmodifiedFiles().Select(f => f.RelativePath).OrderBy(p => p, StringComparer.Ordinal));
                var modified = db.FindModifiedFiles().Single();
                Assert.Equal("Portals/_default/skin.css", modified.RelativePath);
                Assert.Equal(SignedFileState.Modified, modified.State);
                Assert.NotEqual(modified.Hash, modified.CalculateActualHash());
                Assert.Equal("SHA256", HashAlgorithms.GetName(modified.HashAlgorithm));
                Assert.Equal("Resources/a.js", db.FindMissingFiles().Single().RelativePath);
                // The lookup must also succeed with backslashes, so either separator finds the
                // entry.
                Assert.True(db.ContainsEntryForFile("Portals\\_default\\skin.css"));
                Assert.False(db.ContainsEntryForFile("new.txt"));
                Assert.Equal("Site Build Signer", new FileIssuerInfo(db.Certificate).Issuer);
            }
        }

        [Fact]
        public void AlteredDatabase_FailsSignatureVerification()
        {
            var text = File.ReadAllText(DatabaseFile);
            // Takes the 8 characters after the first hash=" and swaps them, wherever they occur,
            // for a shifted copy. For example ABCDEFGH becomes BCDEFGHB, so the text always
            // changes.
            var hash = text.Substring(text.IndexOf("hash=\"", StringComparison.Ordinal) + 6, 8);
            File.WriteAllText(DatabaseFile, text.Replace(hash, hash.Substring(1) + (hash[0] == 'A' ? 'B' : 'A')));

            Assert.Throws<SignatureVerificationException>(() => FileIntegrityDatabase.Open(DatabaseFile, _site));
        }

        [Fact]
        public void Presenter_ShowsNotTrustedViewWhenSignatureFails()
        {
            var view = new FakeView();
            // Constructing the presenter is enough for it to handle the view's Load; the factory
            // throws as Open does on a tampered database.
            new IntegrityPresenter(view, () => { throw new SignatureVerificationException("broken"); });

            view.RaiseLoad();

            // On a failed signature the view is marked untrusted and still data-bound, but gets no
            // modified-file list.
            Assert.False(view.Trusted);
            Assert.True(view.Bound);
            Assert.Null(view.Modified);
        }

        [Fact]
        public void Presenter_ReportsDatabaseThatCouldNotBeLoaded()
        {
            var view = new FakeView();
            // A factory that gives null must lead to the load-failure flag, with trust left unset
            // (null).
            new IntegrityPresenter(view, () => null);

            view.RaiseLoad();

            Assert.True(view.LoadFailed);
            Assert.Null(view.Trusted);
        }

        public void Dispose()
        {
            Directory.Delete(_root, true);
        }

        private static void Write(string path, string content)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, content);
        }

        /// <summary>
        /// Records only what the presenter sets on it: trust, load failure, the modified files and
        /// whether DataBind ran; the other setters drop their values. RaiseLoad calls Load with no
        /// null check, so it needs a subscriber.
        /// </summary>
        private sealed class FakeView : IIntegrityView
        {
            public bool IsPostBack { get { return false; } }
            public event EventHandler Load;
            public bool Bound;
            public bool? Trusted;
            public bool LoadFailed;
            public SignedFileCollection Modified;

            public void RaiseLoad() { Load(this, EventArgs.Empty); }
            public void DataBind() { Bound = true; }
            public SignedFileCollection MissingFiles { set { } }
            public SignedFileCollection ModifiedFiles { set { Modified = value; } }
            public SignedFileCollection UnModifiedFiles { set { } }
            public List<string> NewFiles { set { } }
            public bool IsIssuerTrusted { set { Trusted = value; } }
            public FileIssuerInfo Issuer { set { } }
            public bool CanVerifyCertificate { set { } }
            public bool FailedToLoadDb { set { LoadFailed = value; } }
        }
    }
}
