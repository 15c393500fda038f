/*
 * Migrates an installation from the earlier document library module to this one through
 * ImportDataAndDeleteOldModule. It first copies database rows and renames settings through
 * DataProvider. Then, for each portal, it points the old module definitions at the new one,
 * renames stored files on disk and in the database when secure files are on, and renames or
 * removes the portal's working folders. If any portal's module has big uploads enabled, it
 * replaces the upload helper folder and edits web.config. Finally it runs the old uninstall
 * script, deletes the old package, folder and assemblies; several file-system steps log failures
 * through DorvatorLog and carry on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Instrumentation;
using DotNetNuke.Services.Installer.Packages;

namespace DotNetNuke.Professional.DocumentLibrary
{
    internal static class DocumentLibraryImport
    {
        /// <summary>
        /// Created once when the class initializes and reused by DoActionsForEachPortal for every
        /// portal's module and settings lookups.
        /// </summary>
        private static readonly ModuleController ModuleController = new ModuleController();

        /// <summary>
        /// The steps run in sequence with no catch at this level, so an exception escaping an
        /// earlier step stops every later one, including the uninstall.
        /// </summary>
        public static void ImportDataAndDeleteOldModule()
        {
            CopyDBDataFromPreviousVersion();
            RenameSettings();
            // ReplaceModule reports whether any portal had big uploads on; that flag decides
            // whether the upload folder and web.config are changed during uninstall.
            var isHugeUploadsEnabled = ReplaceModule();
            UninstallOldModule(isHugeUploadsEnabled);
        }

        private static void CopyDBDataFromPreviousVersion()
        {
            DataProvider.Instance().CopyDBDataFromPreviousVersion();
        }

        private static void RenameSettings()
        {
            DataProvider.Instance().RenameLocalSettings();
            DataProvider.Instance().RenameGlobalSettings();
        }

        private static bool ReplaceModule()
        {
            // Starts false and is only ever set to true, so it acts as an OR over portals: with
            // three portals where only the second has big uploads on, the result is true.
            var isHugeUploadsEnabled = false;
            // Resolved once before the loop because every portal is repointed to the same new
            // definition.
            var newModuleDefId = GetNewModuleDefId();
            var portalController = new PortalController();

            // Cast turns the collection from GetPortals into PortalInfo items; an element of
            // another type would throw InvalidCastException.
            foreach (var portal in portalController.GetPortals().Cast<PortalInfo>())
            {
                DoActionsForEachPortal(newModuleDefId, ref isHugeUploadsEnabled, portal.PortalID);
            }
            return isHugeUploadsEnabled;
        }

        private static int GetNewModuleDefId()
        {
            // Null.NullInteger is passed as the portal id; neither lookup is null-checked, so the
            // new module and its "DocumentLibrary" definition must already be installed when this
            // runs.
            var desktopModule = DesktopModuleController.GetDesktopModuleByModuleName("DocumentLibrary", Null.NullInteger);
            return desktopModule.ModuleDefinitions["DocumentLibrary"].ModuleDefID;
        }

        private static void DoActionsForEachPortal(int newModuleDefinitionId, ref bool isHugeUploadsEnabled, int portalId)
        {
            // Repointing comes first, so the lookup by the "DocumentLibrary" definition name below
            // runs after old modules have been moved onto the new definition.
            ReplaceModule(newModuleDefinitionId, portalId);

            // Only one module per portal is returned, and its settings decide both the file
            // renaming and the big-uploads flag for that portal.
            var moduleInfo = ModuleController.GetModuleByDefinition(portalId, "DocumentLibrary");
            if (moduleInfo != null)
            {
                var oModuleSettings = ModuleController.GetModuleSettings(moduleInfo.ModuleID);
                if (SecuritySettingIsEnabled(oModuleSettings))
                {
                    RenameFiles(oModuleSettings);
                }

                if (HugeUploadsIsEnabled(oModuleSettings))
                {
                    isHugeUploadsEnabled = true;
                }
            }
            // Runs for every portal, even when no module was found above.
            RenameFolders(portalId);
        }

        private static void ReplaceModule(int newModuleDefId, int portalId)
        {
            // Returns early when the old module is not present for this portal, leaving nothing to
            // repoint.
            var desktopModule = DesktopModuleController.GetDesktopModuleByModuleName("Open-DocumentLibrary", portalId);
            if (desktopModule == null) return;
            var oldModuleDefinitions = desktopModule.ModuleDefinitions;
            foreach (var moduleDefinitionInfo in oldModuleDefinitions.Values.Cast<ModuleDefinitionInfo>())
            {
                // Every old definition id is mapped onto the same new definition id.
                DataProvider.Instance().UpdateModuleDefinition(moduleDefinitionInfo.ModuleDefID, newModuleDefId);
            }
        }

        private static bool SecuritySettingIsEnabled(IDictionary oModuleSettings)
        {
            // The null check comes before ToString to avoid a NullReferenceException; ToUpper
            // makes "true", "True" and "TRUE" all match, while values such as "1" or "yes" do not.
            return oModuleSettings["dl_SecureFiles"] != null && oModuleSettings["dl_SecureFiles"].ToString().ToUpper() == "TRUE";
        }

        private static void RenameFiles(IDictionary oModuleSettings)
        {
            // Without a root folder setting, both the disk rename and the database rename for
            // "Document" are skipped.
            if (oModuleSettings["dl_RootFolderPath"] == null) return;
            var oRoot = new DirectoryInfo(oModuleSettings["dl_RootFolderPath"].ToString());
            // Disk files are renamed before the database rows so the stored names and the files
            // change together.
            RenameFilesDisk(oRoot);
            RenameFilesDatabase("Document");
        }

        /// <summary>
        /// Walks a folder tree depth-first, descending into subfolders and renaming each file as it
        /// goes.
        /// </summary>
        private static void RenameFilesDisk(FileSystemInfo oFileParentSystemInfo)
        {
            try
            {
                // Rebuilds a DirectoryInfo from FullName because recursive calls pass the child
                // entries as plain FileSystemInfo objects.
                var oFileParentDirectoryInfo = new DirectoryInfo(oFileParentSystemInfo.FullName);
                foreach (var oFileChildSysteminfo in oFileParentDirectoryInfo.GetFileSystemInfos())
                {
                    // Tests the Directory bit of the attribute flags to tell folders from files.
                    if ((oFileChildSysteminfo.Attributes & FileAttributes.Directory) > 0)
                    {
                        RenameFilesDisk(oFileChildSysteminfo);
                    }
                    else
                    {
                        try
                        {
                            // Replace changes every occurrence of ".xsdl." in the full path, for
                            // example "doc.xsdl.pdf" becomes "doc.dl.pdf" in the same folder.
                            File.Move(oFileChildSysteminfo.FullName, oFileChildSysteminfo.FullName.Replace(".xsdl.", ".dl."));
                        }
                        catch (Exception exception)
                        {
                            // Catching per file means one failed move is logged and the remaining
                            // siblings are still processed.
                            DorvatorLog.Error(exception);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // Catches failures to list this folder; inside a recursive call this abandons only
                // that subtree, and the parent loop carries on.
                DorvatorLog.Error(exception);
            }
        }

        private static void RenameFilesDatabase(string tableName)
        {
            DataProvider.Instance().RenameFiles(tableName);
        }

        private static bool HugeUploadsIsEnabled(IDictionary oModuleSettings)
        {
            // Same null-then-uppercase check as SecuritySettingIsEnabled, applied to the
            // big-uploads setting.
            return oModuleSettings["dl_BigUploads"] != null && oModuleSettings["dl_BigUploads"].ToString().ToUpper() == "TRUE";
        }

        private static void UninstallOldModule(bool isHugeUploadsEnabled)
        {
            // Only when at least one portal had big uploads on are the upload folder and
            // web.config touched.
            if (isHugeUploadsEnabled)
            {
                ReplaceNeatUploadFolder();
                ModifyWebConfigFile();
            }

            // The uninstall script is read from the old module folder, so it must run before
            // DeleteOldModuleFiles removes that folder.
            UninstallFromDB();
            DeleteOldModuleFiles();
        }

        private static void ReplaceNeatUploadFolder()
        {
            // The old folder is deleted before the new files are copied; a failed delete is logged
            // and the copy still runs.
            DeleteOldNeatUploadFolder();
            CopyDORVATORNeatUploadFolder();
        }

        private static void DeleteOldNeatUploadFolder()
        {
            var oldNeatUploadLocation = Path.Combine(Globals.ApplicationMapPath, "XSNeatUpload");
            // Nothing to delete when the folder is absent; the recursive delete below removes it
            // with all contents.
            if (!Directory.Exists(oldNeatUploadLocation)) return;
            try
            {
                Directory.Delete(oldNeatUploadLocation, true);
            }
            catch (Exception exception)
            {
                DorvatorLog.Error(exception);
            }
        }

        private static void CopyDORVATORNeatUploadFolder()
        {
            // Copies only the top-level files of this folder, overwriting existing ones;
            // subfolders are not copied, and a missing source folder lets GetFiles throw out of
            // this method.
            var origin = Path.Combine(Globals.ApplicationMapPath, @"DesktopModules\DrameTra\DocumentLibrary\Components\FileUploader\NeatUpload");
            var destiny = Path.Combine(Globals.ApplicationMapPath, "DORVATORNeatUpload");
            if (!Directory.Exists(destiny))
            {
                Directory.CreateDirectory(destiny);
            }
            var diOrigin = new DirectoryInfo(origin);
            foreach (var fiOrigin in diOrigin.GetFiles())
            {
                fiOrigin.CopyTo(Path.Combine(destiny, fiOrigin.Name), true);
            }
        }

        private static void ModifyWebConfigFile()
        {
            var webConfigLocation = Path.Combine(Globals.ApplicationMapPath, "web.config");
            var xmlDoc = new XmlDocument();
            // With no resolver, the parser does not fetch external resources such as DTDs
            // referenced by the file.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(webConfigLocation);

            // Old entries are removed before new ones are added, and the whole document is written
            // back once.
            RemoveOldWebConfigEntries(xmlDoc);
            AddNewWebConfigEntries(xmlDoc);

            // rewrite config file
            var xmlWriter = new XmlTextWriter(webConfigLocation, null) { Formatting = Formatting.Indented };
            // The writer above already truncated web.config when it was constructed, with a null
            // encoding meaning UTF-8 output; the finally block closes the file even when writing
            // fails.
            try
            {
                xmlDoc.WriteTo(xmlWriter);
                xmlWriter.Flush();
            }
            finally
            {
                xmlWriter.Close();
            }
        }

        private static void RemoveOldWebConfigEntries(XmlDocument oXmlDocument)
        {
            // A document without a root element is left unchanged.
            if (oXmlDocument.DocumentElement == null)
            {
                return;
            }
            // <configSections><section name="xsNeatUpload" ... />
            var oXmlNode = oXmlDocument.DocumentElement.SelectSingleNode("configSections/section[@name=\"xsNeatUpload\"]");
            // Matches the section by its name attribute and removes it from whatever element holds
            // it.
            if (oXmlNode != null)
            {
                var oXmlParentNode = oXmlNode.ParentNode;
                if (oXmlParentNode != null)
                {
                    oXmlParentNode.RemoveChild(oXmlNode);
                }
            }
            // <nu:xsNeatUpload ... />
            var nsmgrConfig = new XmlNamespaceManager(oXmlDocument.NameTable);
            // The "nu" prefix exists only for this XPath query; the element is matched by
            // namespace URI, not by the prefix used in the file.
            nsmgrConfig.AddNamespace("nu", "http://www.brettle.com/neatupload/config/2008");
            var oXmlElementConfigxsNeatUpload = oXmlDocument.DocumentElement.SelectSingleNode("nu:xsNeatUpload", nsmgrConfig);
            if (oXmlElementConfigxsNeatUpload != null)
            {
                // Removed only when it is a direct child of the root element, which is where the
                // query looked.
                oXmlDocument.DocumentElement.RemoveChild(oXmlElementConfigxsNeatUpload);
            }
            // <system.web><httpModules><add name="XSUploadHttpModule" ... />
            var oXmlNodeXsUploadHttpModule = oXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules/add[@name=\"XSUploadHttpModule\"]");
            // The system.web module is removed whenever it is present.
            if (oXmlNodeXsUploadHttpModule != null)
            {
                var oXmlParentNode2 = oXmlNodeXsUploadHttpModule.ParentNode;
                if (oXmlParentNode2 != null)
                {
                    oXmlParentNode2.RemoveChild(oXmlNodeXsUploadHttpModule);
                }
            }
            // <system.webServer><modules><add name="XSUploadHttpModule" ... />
            var oXmlNodeXsUploadHttpModule2 = oXmlDocument.DocumentElement.SelectSingleNode("system.webServer/modules/add[@name=\"XSUploadHttpModule\"]");
            // Each missing piece ends the method early, since this is the last entry to remove.
            if (oXmlNodeXsUploadHttpModule2 == null)
            {
                return;
            }
            var oXmlParentNode3 = oXmlNodeXsUploadHttpModule2.ParentNode;
            if (oXmlParentNode3 == null)
            {
                return;
            }
            oXmlParentNode3.RemoveChild(oXmlNodeXsUploadHttpModule2);
            // A modules element left completely empty is removed too; one still holding anything,
            // comments included, is kept.
            if (!oXmlParentNode3.HasChildNodes && oXmlParentNode3.ParentNode != null)
            {
                oXmlParentNode3.ParentNode.RemoveChild(oXmlParentNode3);
            }
        }

        private static void AddNewWebConfigEntries(XmlDocument oXmlDocument)
        {
            if (oXmlDocument.DocumentElement == null)
            {
                return;
            }
            // <configSections><section name="dorvatorNeatUpload" ... />
            var oXmlNodeDorvatorNeatUploadSection = oXmlDocument.DocumentElement.SelectSingleNode("configSections/section[@name=\"dorvatorNeatUpload\"]");
            // Every addition in this method is guarded by an existence check, so running it on an
            // already updated file adds no duplicates.
            if (oXmlNodeDorvatorNeatUploadSection == null)
            {
                var oXmlNodeNew = oXmlDocument.CreateElement("section");
                var oXmlAttributeName = oXmlDocument.CreateAttribute("name");
                var oXmlAttributeType = oXmlDocument.CreateAttribute("type");
                var oXmlAttributeAllowLocation = oXmlDocument.CreateAttribute("allowLocation");
                oXmlAttributeName.Value = "dorvatorNeatUpload";
                oXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.ConfigSectionHandler, DotNetNuke.Professional.Brettle.Web.NeatUpload";
                oXmlAttributeAllowLocation.Value = "true";
                if (oXmlNodeNew.Attributes != null)
                {
                    oXmlNodeNew.Attributes.Append(oXmlAttributeName);
                    oXmlNodeNew.Attributes.Append(oXmlAttributeType);
                    oXmlNodeNew.Attributes.Append(oXmlAttributeAllowLocation);
                }
                // Assumes configSections exists; SelectSingleNode would return null and
                // AppendChild would throw if it did not.
                oXmlDocument.DocumentElement.SelectSingleNode("configSections").AppendChild(oXmlNodeNew);
            }
            // <dorvatorNeatUpload ... />
            var oXmlNodeDorvatorNeatUpload = oXmlDocument.DocumentElement.SelectSingleNode("dorvatorNeatUpload");
            if (oXmlNodeDorvatorNeatUpload == null)
            {
                var oXmlNodeNew = oXmlDocument.CreateElement("dorvatorNeatUpload");
                var oXmlAttributeXmlns = oXmlDocument.CreateAttribute("xmlns");
                var oXmlAttributeUseHttpModule = oXmlDocument.CreateAttribute("useHttpModule");
                oXmlAttributeXmlns.Value = "http://www.brettle.com/neatupload/config/2008";
                oXmlAttributeUseHttpModule.Value = "false";
                if (oXmlNodeNew.Attributes != null)
                {
                    oXmlNodeNew.Attributes.Append(oXmlAttributeXmlns);
                    oXmlNodeNew.Attributes.Append(oXmlAttributeUseHttpModule);
                }
                // Added as the last child of the root element.
                oXmlDocument.DocumentElement.AppendChild(oXmlNodeNew);
            }
            // <system.web><httpModules><add name="DORVATORUploadHttpModule" ... />
            var oXmlNodeDorvatorUploadHttpModule = oXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules/add[@name=\"DORVATORUploadHttpModule\"]");
            if (oXmlNodeDorvatorUploadHttpModule == null)
            {
                var oXmlNodeNew = oXmlDocument.CreateElement("add");
                var oXmlAttributeName = oXmlDocument.CreateAttribute("name");
                var oXmlAttributeType = oXmlDocument.CreateAttribute("type");
                oXmlAttributeName.Value = "DORVATORUploadHttpModule";
                oXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload";
                if (oXmlNodeNew.Attributes != null)
                {
                    oXmlNodeNew.Attributes.Append(oXmlAttributeName);
                    oXmlNodeNew.Attributes.Append(oXmlAttributeType);
                }
                // PrependChild places the module first among the httpModules entries;
                // system.web/httpModules must already exist.
                oXmlDocument.DocumentElement.SelectSingleNode("system.web/httpModules").PrependChild(oXmlNodeNew);
            }
            // The system.webServer, security, requestFiltering and requestLimits chain is built
            // one level at a time, creating only the missing levels and reusing existing ones.
            var oXmlSystemWebServerNode = oXmlDocument.DocumentElement.SelectSingleNode("system.webServer");
            if (oXmlSystemWebServerNode == null)
            {
                oXmlSystemWebServerNode = oXmlDocument.CreateElement("system.webServer");
                oXmlDocument.DocumentElement.AppendChild(oXmlSystemWebServerNode);
            }
            var oXmlSecurityNode = oXmlSystemWebServerNode.SelectSingleNode("security");
            if (oXmlSecurityNode == null)
            {
                oXmlSecurityNode = oXmlDocument.CreateElement("security");
                oXmlSystemWebServerNode.AppendChild(oXmlSecurityNode);
            }
            var oXmlRequestFilteringNode = oXmlSecurityNode.SelectSingleNode("requestFiltering");
            if (oXmlRequestFilteringNode == null)
            {
                oXmlRequestFilteringNode = oXmlDocument.CreateElement("requestFiltering");
                oXmlSecurityNode.AppendChild(oXmlRequestFilteringNode);
            }
            var oXmlRequestLimitsNode = oXmlRequestFilteringNode.SelectSingleNode("requestLimits");
            if (oXmlRequestLimitsNode == null)
            {
                oXmlRequestLimitsNode = oXmlDocument.CreateElement("requestLimits");
                var oXmlAttributeMaxAllowedContentLength = oXmlDocument.CreateAttribute("maxAllowedContentLength");
                // The limit is in bytes: 2147483648 is 2^31, that is 2 × 1024 × 1024 × 1024.
                oXmlAttributeMaxAllowedContentLength.Value = "2147483648"; /* 2GB */
                if (oXmlRequestLimitsNode.Attributes != null)
                {
                    oXmlRequestLimitsNode.Attributes.Append(oXmlAttributeMaxAllowedContentLength);
                }
                // When requestLimits already existed, its attributes are not changed, so an
                // existing limit is kept as it is.
                oXmlRequestFilteringNode.AppendChild(oXmlRequestLimitsNode);
            }
            var oXmlSystemWebServerModulesNode = oXmlSystemWebServerNode.SelectSingleNode("modules");
            if (oXmlSystemWebServerModulesNode == null)
            {
                oXmlSystemWebServerModulesNode = oXmlDocument.CreateElement("modules");
                oXmlSystemWebServerNode.AppendChild(oXmlSystemWebServerModulesNode);
            }
            var oXmlNodeDorvatorUploadHttpModule2 = oXmlSystemWebServerModulesNode.SelectSingleNode("add[@name=\"DORVATORUploadHttpModule\"]");
            if (oXmlNodeDorvatorUploadHttpModule2 == null)
            {
                oXmlNodeDorvatorUploadHttpModule2 = oXmlDocument.CreateElement("add");
                var oXmlAttributeName = oXmlDocument.CreateAttribute("name");
                var oXmlAttributeType = oXmlDocument.CreateAttribute("type");
                var oXmlAttributePreCondition = oXmlDocument.CreateAttribute("preCondition");
                oXmlAttributeName.Value = "DORVATORUploadHttpModule";
                oXmlAttributeType.Value = "DotNetNuke.Professional.Brettle.Web.NeatUpload.UploadHttpModule, DotNetNuke.Professional.Brettle.Web.NeatUpload";
                // managedHandler limits the module to requests served by managed handlers in the
                // integrated pipeline.
                oXmlAttributePreCondition.Value = "managedHandler";
                if (oXmlNodeDorvatorUploadHttpModule2.Attributes != null)
                {
                    oXmlNodeDorvatorUploadHttpModule2.Attributes.Append(oXmlAttributeName);
                    oXmlNodeDorvatorUploadHttpModule2.Attributes.Append(oXmlAttributeType);
                    oXmlNodeDorvatorUploadHttpModule2.Attributes.Append(oXmlAttributePreCondition);
                }
                oXmlSystemWebServerModulesNode.AppendChild(oXmlNodeDorvatorUploadHttpModule2);
            }
            // An existing validation element is left as it is; the attribute is set only on a
            // newly created element.
            var oXmlValidationNode = oXmlSystemWebServerNode.SelectSingleNode("validation");
            if (oXmlValidationNode == null)
            {
                oXmlValidationNode = oXmlDocument.CreateElement("validation");
                var oXmlAttributeValidateIntegratedModeConfiguration = oXmlDocument.CreateAttribute("validateIntegratedModeConfiguration");
                oXmlAttributeValidateIntegratedModeConfiguration.Value = "false";
                if (oXmlValidationNode.Attributes != null)
                {
                    oXmlValidationNode.Attributes.Append(oXmlAttributeValidateIntegratedModeConfiguration);
                }
                oXmlSystemWebServerNode.AppendChild(oXmlValidationNode);
            }
        }

        private static void UninstallFromDB()
        {
            var oldDesktopModuleFolderLocation = Path.Combine(Globals.ApplicationMapPath, @"DesktopModules\XSDocumentLibrary");
            var oldModuleDataProviderLocation = Path.Combine(oldDesktopModuleFolderLocation, "uninstall.sqldataprovider");
            // The script runs only when the old module's uninstall file is still on disk.
            if (File.Exists(oldModuleDataProviderLocation))
            {
                var uninstallScript = File.ReadAllText(oldModuleDataProviderLocation);
                RunUninstallScript(uninstallScript);
            }
            // Tries the first package name and falls back to the second only when no package with
            // the first name is found.
            var package = PackageController.GetPackageByName("Open-DocumentLibrary") ?? PackageController.GetPackageByName("DocumentLibrary");
            if (package != null)
                PackageController.DeletePackage(package.PackageID);
        }

        private static void RunUninstallScript(string uninstallScript)
        {
            // Fully qualified because inside this namespace the bare name DataProvider resolves to
            // the module's own class; this calls the platform provider's ExecuteScript instead.
            DotNetNuke.Data.DataProvider.Instance().ExecuteScript(uninstallScript);
        }

        private static void DeleteOldModuleFiles()
        {
            DeleteOldModuleFolder();
            DeleteDlls();
        }

        private static void DeleteOldModuleFolder()
        {
            // Deletes the old module folder recursively; unlike most other file steps, a failure
            // here is not caught.
            var oOldModuleFolderInfo = new DirectoryInfo(Path.Combine(Globals.ApplicationMapPath, @"DesktopModules\XSDocumentLibrary"));
            if (oOldModuleFolderInfo.Exists)
            {
                oOldModuleFolderInfo.Delete(true);
            }
        }

        private static void DeleteDlls()
        {
            var binFolderPath = Path.Combine(Globals.ApplicationMapPath, "bin");
            // A fixed list of the old module's assemblies in the application's bin folder.
            var oldModuleDllPaths = new[] { Path.Combine(binFolderPath, "MelmedexSolutions.Anthem.dll"), Path.Combine(binFolderPath, "MelmedexSolutions.Brettle.Web.NeatUpload.dll"), Path.Combine(binFolderPath, "MelmedexSolutions.XSDocumentlibrary.dll"), Path.Combine(binFolderPath, "MelmedexSolutions.XSWebDav.dll") };
            // Where(File.Exists) skips assemblies already gone, and each delete has its own catch
            // so one locked file does not stop the rest.
            foreach (var oldDllPath in oldModuleDllPaths.Where(File.Exists))
            {
                try
                {
                    File.Delete(oldDllPath);
                }
                catch (Exception exception)
                {
                    DorvatorLog.Error(exception);
                }
            }
        }

        private static void RenameFolders(int portalId)
        {
            // Builds the portal's folder from its id, for example portal 0 gives "<application
            // path>\Portals\0".
            var folder = Path.Combine(Globals.ApplicationMapPath, "Portals\\" + portalId);
            var moderateFolder = Path.Combine(folder, "_odlModerate");
            var versioningFolder = Path.Combine(folder, "_odlVersioning");
            var thumbnailFolder = Path.Combine(folder, "_odlThumbnail");

            if (Directory.Exists(moderateFolder))
            {
                try
                {
                    var oRoot = new DirectoryInfo(moderateFolder);
                    // The files are renamed, then the "DocumentModerate" rows, then the folder
                    // moved, all in one try, so a failure in an earlier step skips the folder
                    // move.
                    RenameFilesDisk(oRoot);
                    RenameFilesDatabase("DocumentModerate");

                    Directory.Move(moderateFolder, moderateFolder.Replace("_odlModerate", "_dlModerate"));
                }
                catch (Exception exception)
                {
                    DorvatorLog.Error(exception);
                }
            }

            if (Directory.Exists(versioningFolder))
            {
                try
                {
                    // The versioning folder is only renamed; its files are not renamed here.
                    Directory.Move(versioningFolder, versioningFolder.Replace("_odlVersioning", "_dlVersioning"));
                }
                catch (Exception exception)
                {
                    DorvatorLog.Error(exception);
                }
            }
            if (Directory.Exists(thumbnailFolder))
            {
                try
                {
                    // Thumbnails are deleted recursively rather than moved, and each folder step
                    // has its own catch so a failure on one folder does not stop the others.
                    Directory.Delete(thumbnailFolder, true);
                }
                catch (Exception exception)
                {
                    DorvatorLog.Error(exception);
                }
            }
        }
    }
}
