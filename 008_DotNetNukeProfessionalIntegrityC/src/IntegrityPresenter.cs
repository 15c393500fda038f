/*
 * Drives the integrity view: the base constructor hooks the view's Load event, and on Load the
 * presenter obtains a database through its loader, which defaults to the core database. Each
 * signed entry is sorted into missing, unmodified or modified. The application folder is then
 * walked recursively to collect files the database does not list and whose extension is not
 * whitelisted. Results go to the view setters before DataBind runs; a null database reports a load
 * failure, and a signature verification failure marks the issuer untrusted.
 */
using System.Collections.Generic;
using System.IO;
using DotNetNuke.Professional.FileIntegrity;
using DotNetNuke.Common;
using DotNetNuke.Entities.Host;
using System.Linq;
using System;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public class IntegrityPresenter : PresenterBase<IIntegrityView>
    {
        private readonly FileIntegrityDatabaseLoader _loader;

        public IntegrityPresenter(IIntegrityView view)
            : this(view, new FileIntegrityDatabaseLoader(LoadDorvatorCoreDatabase))
        {
        }

        public IntegrityPresenter(IIntegrityView view, FileIntegrityDatabaseLoader loader)
            : base(view)
        {
            if (loader == null)
            {
                throw new ArgumentNullException("loader");
            }
            _loader = loader;
        }

        private List<string> _extensionwhitelist;

        public List<string> Extensionwhitelist
        {
            get
            {
                // Built once per presenter and cached: host-allowed extensions upper-cased, plus a
                // fixed list. Entries such as .ASCX.CS can never equal FileInfo.Extension, which
                // holds only the last part, hence the EndsWith checks in ProcessFile.
                if (_extensionwhitelist == null)
                {
                    _extensionwhitelist = Host.AllowedExtensionWhitelist.AllowedExtensions.Select(ext => ext.ToUpperInvariant()).ToList();
                    _extensionwhitelist.AddRange(new[]
                                                     {
                                                         ".ASCX", ".ASCX.VB", ".ASCX.CS", ".RESX", ".RESOURCES",
                                                         ".SQLDATAPROVIDER", ".CONFIG", ".VBPROJ", ".CSPROJ",
                                                         ".SLN", ".DORVATOR", ".LOG", ".DB", ".LIC", ".SIGNATURES", ".MDF", ".LDF"
                                                     });
                }
                return _extensionwhitelist;
            }
        }

        /// <summary>
        /// Called from the base constructor before this class's constructor body runs, so _loader
        /// is still unset here; only the subscription happens now, and the handler runs later on
        /// Load.
        /// </summary>
        protected override void AttachToViewEvents(IIntegrityView view)
        {
            base.AttachToViewEvents(view);
            view.Load += View_Load;
        }

        private static FileIntegrityDatabase LoadDorvatorCoreDatabase()
        {
            return FileIntegrityDatabase.OpenDotNetNukeCoreDatabase();
        }

        private void View_Load(object sender, EventArgs args)
        {
            UpdateDataBindings();
        }
        private void UpdateDataBindings()
        {
            try
            {
                var db = _loader();
                if(db == null)
                {
                    View.FailedToLoadDb = true;
                }
                else
                {
                    using (db)
                    {
                        int valid = 0, missing = 0, invalid = 0;
                        SignedFileCollection missingCollection = new SignedFileCollection();
                        SignedFileCollection invalidCollection = new SignedFileCollection();
                        SignedFileCollection validCollection = new SignedFileCollection();

                        foreach (SignedFile entry in db.SignedFiles)
                        {
                            // Existence is checked first, so VerifyData only runs on files present
                            // on disk; present files that fail verification count as modified.
                            if (!entry.Exists)
                            {
                                missing++;
                                missingCollection.Add(entry);
                            }
                            else if (entry.VerifyData())
                            {
                                valid++;
                                validCollection.Add(entry);
                            }
                            else
                            {
                                invalid++;
                                invalidCollection.Add(entry);
                            }

                        }

                        List<string> newFiles = new List<string>();
                        var directory = new DirectoryInfo(Globals.ApplicationMapPath);
                        ProcessDirectory(directory, newFiles, Globals.ApplicationMapPath, db);


                        // All view values, including the certificate, are read before the using
                        // block disposes the database.
                        View.UnModifiedFiles = validCollection;
                        View.MissingFiles = missingCollection;
                        View.ModifiedFiles = invalidCollection;
                        View.NewFiles = newFiles;
                        View.Issuer = new FileIssuerInfo(db.Certificate);
                        View.IsIssuerTrusted = true;
                    }
                }
            }
            catch (SignatureVerificationException)
            {
                // A failed signature check shows the untrusted panel; other exceptions propagate
                // and skip DataBind.
                View.IsIssuerTrusted = false;
            }
            View.DataBind();
        }

        private void ProcessDirectory(DirectoryInfo directory, List<string> newfiles, string rootFolder, FileIntegrityDatabase db)
        {
            // Depth-first: subdirectories are walked as they are met, and every file is checked
            // against the same root and database.
            foreach (var fsi in directory.GetFileSystemInfos())
            {
                var subDir = fsi as DirectoryInfo;
                if (subDir != null)
                    ProcessDirectory(subDir, newfiles, rootFolder, db);

                var file = fsi as FileInfo;
                if (file != null)
                    ProcessFile(file, newfiles, rootFolder, db);
            }
        }

        private void ProcessFile(FileInfo file, List<string> newfiles, string rootFolder, FileIntegrityDatabase db)
        {

            // The root prefix is cut and leading separators trimmed, so root C:\site and file
            // C:\site\bin\X.dll give bin\X.dll, which is then looked up in the database.
            var relativePath = file.FullName.Substring(rootFolder.Length).TrimStart(new char[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar });
            if (db.ContainsEntryForFile(relativePath))
                return;
            // Files the database lists, and unlisted ones with a whitelisted extension or ending
            // in .ascx.vb or .ascx.cs in any case, are not reported as new.
            if (Extensionwhitelist.Contains(file.Extension.ToUpperInvariant())
                || file.Name.ToUpperInvariant().EndsWith(".ASCX.VB")
                || file.Name.ToUpperInvariant().EndsWith(".ASCX.CS")
                )
                return;
            newfiles.Add(relativePath);

        }
    }
}
