/*
 * Maps DotNetNuke folder-provider operations onto one S3 bucket per folder mapping. A file's
 * object key is its folder path followed by its file name, and a folder is a zero-length object
 * whose key is the folder path. Each public method builds a fresh client through the
 * CreateAmazonS3Client overloads and disposes it when its using block ends. Those overloads
 * resolve the folder mapping, validate it, decrypt its credentials and hand back the bucket name.
 * Listing methods use the "/" delimiter to treat key segments as folders. Renames copy each object
 * to its new key and then delete the old key.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

using Amazon;
using Amazon.S3;
using Amazon.S3.Model;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Host;
using DotNetNuke.Framework;
using DotNetNuke.Security;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Professional.FolderProviders.AmazonS3FolderProvider
{
    /// <summary>
    /// Holds no per-call state besides the security helper and key below, so every operation reads
    /// bucket, credentials and protocol from its folder mapping afresh.
    /// </summary>
    public class AmazonFolderProvider : FolderProvider
    {
        //friendly string for setting access key id
        const string AccessKeyId = "AccessKeyId";

        //friendly string for setting secret access key
        const string SecretAccessKey = "SecretAccessKey";

        //friendly string for setting bucket
        const string Bucket = "Bucket";

        //friendly string for setting protocol
        const string Protocol = "Protocol";

        //friendly string for setting the service endpoint (optional)
        const string ServiceUrl = "ServiceURL";

        /// <summary>
        /// Decrypts the stored access key id and secret access key, and is shared by every call on
        /// this instance.
        /// </summary>
        readonly PortalSecurity _portalSecurity = new PortalSecurity();
        /// <summary>
        /// Key for decrypting those two settings, taken from the host GUID when the provider is
        /// constructed.
        /// </summary>
        readonly string _encryptionKey = Host.GUID;
        
        #region FolderProvider methods

        public override void AddFile(IFolderInfo folder, string fileName, Stream content)
        {
            Requires.NotNull("folder", folder);
            Requires.NotNullOrEmpty("fileName", fileName);
            Requires.NotNull("content", content);

            // Adding and overwriting are the same PUT request, so this defers to UpdateFile, which
            // writes the key folder path plus file name.
            UpdateFile(folder, fileName, content);
        }

        public override void AddFolder(string folderPath, FolderMappingInfo folderMapping)
        {
            Requires.NotNull("folderPath", folderPath);
            Requires.NotNull("folderMapping", folderMapping);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folderMapping, out bucket))
            {
                // An empty path is the bucket root, which needs no marker object, so nothing is
                // written for it.
                if (folderPath.Length > 0)
                {
                    var putObjectRequest = new PutObjectRequest
                        {
                            BucketName = bucket,
                            Key = folderPath
                        };
                    // An empty body makes a zero-length object whose key is the folder path;
                    // FolderExists, GetFiles and RenameFolder all treat that key as the folder
                    // itself.
                    putObjectRequest.InputStream = new MemoryStream();
                    amazonS3Client.PutObject(putObjectRequest);
                }
            }
        }

        public override void DeleteFile(IFileInfo file)
        {
            Requires.NotNull("file", file);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket))
            {
                // The key is file.Folder plus the file name, so folder "Images/" and "a.png" give
                // "Images/a.png"; most IFileInfo methods build the key the same way, so they
                // address the same object.
                var deleteObjectRequest = new DeleteObjectRequest
                    {
                        BucketName = bucket,
                        Key = file.Folder + file.FileName
                    };

                amazonS3Client.DeleteObject(deleteObjectRequest);
            }
        }

        public override void DeleteFolder(IFolderInfo folder)
        {
            Requires.NotNull("folder", folder);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                // Only the folder's own marker key is deleted here, and nothing is sent for the
                // root (empty path).
                if (!String.IsNullOrEmpty(folder.FolderPath))
                {
                    var deleteObjectRequest = new DeleteObjectRequest
                        {
                            BucketName = bucket,
                            Key = folder.FolderPath
                        };

                    amazonS3Client.DeleteObject(deleteObjectRequest);
                }
            }
        }

        public override bool FileExists(IFolderInfo folder, string fileName)
        {
            Requires.NotNull("folder", folder);
            Requires.NotNullOrEmpty("fileName", fileName);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                try
                {
                    // A metadata request fetches headers without the body; success means the
                    // object exists.
                    var getObjectMetadataRequest = new GetObjectMetadataRequest
                        {
                            BucketName = bucket,
                            Key = folder.FolderPath + fileName
                        };

                    // Only success matters here.
                    amazonS3Client.GetObjectMetadata(getObjectMetadataRequest);
                    return true;
                }
                catch (AmazonS3Exception ex)
                {
                    // A 404 is reported as absent, while any other S3 error is rethrown rather
                    // than treated as missing.
                    if (ex.StatusCode == HttpStatusCode.NotFound)
                    {
                        return false;
                    }

                    throw;
                }
            }
        }

        public override bool FolderExists(string folderPath, FolderMappingInfo folderMapping)
        {
            Requires.NotNull("folderPath", folderPath);
            Requires.NotNull("folderMapping", folderMapping);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folderMapping, out bucket))
            {
                if (folderPath.Length == 0) // Root folder always exist
                    return true;

                var getObjectMetadataRequest = new GetObjectMetadataRequest
                    {
                        BucketName = bucket,
                        Key = folderPath
                    };

                try
                {
                    amazonS3Client.GetObjectMetadata(getObjectMetadataRequest);
                    return true;
                }
                catch (AmazonS3Exception exception)
                {
                    if (exception.StatusCode == HttpStatusCode.NotFound)
                    {
                        //object with this key wasn't found, try to find objects with such prefix
                        var listRequest = new ListObjectsRequest
                            {
                                BucketName = bucket,
                                Prefix = folderPath
                            };

                        // A folder can exist without a marker object when files were put under its
                        // prefix directly, so any key starting with the path counts. For example,
                        // "Docs/" with only "Docs/x.pdf" in the bucket returns true.
                        var listResponse = amazonS3Client.ListObjects(listRequest);
                        return listResponse.S3Objects.Count > 0;
                    }

                    throw;
                }
            }
        }

        public override FileAttributes? GetFileAttributes(IFileInfo file)
        {
            // Null means no attributes are available, consistent with SupportsFileAttributes
            // returning false.
            return null;
        }

        public override string[] GetFiles(IFolderInfo folder)
        {
            Requires.NotNull("folder", folder);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                // Prefix limits the list to this folder. Marker starts the listing after the
                // folder's own marker key, so that zero-length object is not returned as a file.
                // The "/" delimiter moves deeper keys into CommonPrefixes, so only direct children
                // remain in S3Objects.
                var listObjectsRequest = new ListObjectsRequest
                    {
                        BucketName = bucket,
                        Prefix = folder.FolderPath,
                        Marker = folder.FolderPath,
                        Delimiter = "/"
                    };

                var listObjectsResponse = amazonS3Client.ListObjects(listObjectsRequest);
                // Path.GetFileName keeps only the last segment, so "Images/a.png" becomes "a.png".
                return listObjectsResponse.S3Objects.Select(obj => Path.GetFileName(obj.Key)).ToArray();
            }
        }

        public override long GetFileSize(IFileInfo file)
        {
            Requires.NotNull("file", file);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket))
            {
                var request = new GetObjectMetadataRequest
                    {
                        BucketName = bucket,
                        Key = file.Folder + file.FileName
                    };

                var response = amazonS3Client.GetObjectMetadata(request);
                {
                    // The size is the Content-Length response header parsed as a number; a missing
                    // or non-numeric header makes long.Parse throw.
                    return long.Parse(response.Headers["Content-Length"]);
                }
            }
        }

        public override Stream GetFileStream(IFileInfo file)
        {
            Requires.NotNull("file", file);

            // The file carries only a folder id here, so the folder is looked up to get the
            // FolderPath used in the key.
            var folder = FolderManager.Instance.GetFolder(file.FolderId);

            return GetFileStream(folder, file.FileName);
        }

        public override Stream GetFileStream(IFolderInfo folder, string fileName)
        {
            Requires.NotNull("folder", folder);
            Requires.NotNullOrEmpty("fileName", fileName);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                var getObjectRequest = new GetObjectRequest
                    {
                        BucketName = bucket,
                        Key = folder.FolderPath + fileName
                    };

                var response = amazonS3Client.GetObject(getObjectRequest);
                // Wrapping the response ties its lifetime to the returned stream: when the caller
                // disposes that stream, the response is disposed.
                var stream = new AmazonStream(response);

                return stream;
            }
        }

        public override string GetFileUrl(IFileInfo file)
        {
            Requires.NotNull("file", file);

            string bucket;
            string protocol;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket, out protocol))
            {
                var request = new GetPreSignedUrlRequest();
                // Any protocol setting other than exactly "HTTP" produces an HTTPS URL.
                request.Protocol = protocol == "HTTP" ? Amazon.S3.Protocol.HTTP : Amazon.S3.Protocol.HTTPS;
                request.BucketName = bucket;
                request.Key = file.Folder + file.FileName;
                // The signed URL expires at a fixed absolute instant rather than after a span
                // measured from now.
                request.Expires = new DateTime(2038, 1, 1);

                return amazonS3Client.GetPreSignedURL(request);
            }
        }

        public override string GetFolderProviderIconPath()
        {
            // Resolves the application-relative icon path to a URL for the current site.
            return Globals.ResolveUrl("~/Providers/FolderProviders/AmazonS3FolderProvider/images/icon_afp.png");
        }

        public override DateTime GetLastModificationTime(IFileInfo file)
        {
            Requires.NotNull("file", file);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket))
            {
                var request = new GetObjectMetadataRequest
                    {
                        BucketName = bucket,
                        Key = file.Folder + file.FileName
                    };

                var response = amazonS3Client.GetObjectMetadata(request);
                {
                    // AWSSDK 2.x reads the Last-Modified header into LastModified.
                    return response.LastModified;
                }
            }
        }

        public override IEnumerable<string> GetSubFolders(string folderPath, FolderMappingInfo folderMapping)
        {
            Requires.NotNull("folderPath", folderPath);
            Requires.NotNull("folderMapping", folderMapping);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folderMapping, out bucket))
            {
                // Uses the same Prefix, Marker and "/" delimiter as GetFiles, but returns the
                // grouped CommonPrefixes. For example, prefix "A/" with key "A/B/c.txt" yields
                // "A/B/".
                var request = new ListObjectsRequest
                    {
                        BucketName = bucket,
                        Prefix = folderPath,
                        Marker = folderPath,
                        Delimiter = "/"
                    };

                var response = amazonS3Client.ListObjects(request);
                return response.CommonPrefixes;
            }
        }

        public override bool IsInSync(IFileInfo file)
        {
            // Always reports the file as not in sync.
            return false;
        }

        public override void RenameFile(IFileInfo file, string newFileName)
        {
            Requires.NotNull("file", file);
            Requires.NotNullOrEmpty("newFileName", newFileName);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket))
            {
                var copyObjectRequest = new CopyObjectRequest
                    {
                        SourceBucket = bucket,
                        SourceKey = file.Folder + file.FileName,
                        DestinationBucket = bucket,
                        DestinationKey = file.Folder + newFileName
                    };

                // The delete below runs only after the copy returns; if the copy throws, the old
                // key is left in place.
                amazonS3Client.CopyObject(copyObjectRequest);

                var deleteObjectRequest = new DeleteObjectRequest
                    {
                        BucketName = bucket,
                        Key = file.Folder + file.FileName
                    };

                amazonS3Client.DeleteObject(deleteObjectRequest);
            }
        }

        public override void RenameFolder(IFolderInfo folder, string newFolderName)
        {
            Requires.NotNull("folder", folder);
            Requires.NotNullOrEmpty("newFolderName", newFolderName);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                if (!String.IsNullOrEmpty(folder.FolderPath))
                {
                    // The new path is everything before the last occurrence of the folder name,
                    // plus the new name, passed through FormatFolderPath. For example,
                    // "Images/Old/" with folder name "Old" and new name "New" gives "Images/" +
                    // "New".
                    var newFolderPath = PathUtils.Instance.FormatFolderPath(
                        folder.FolderPath.Substring(0, folder.FolderPath.LastIndexOf(folder.FolderName)) + newFolderName);

                    //get list of all objects in this folder
                    var request = new ListObjectsRequest
                        {
                            BucketName = bucket,
                            Prefix = folder.FolderPath
                        };

                    ListObjectsResponse response;
                    do
                    {
                        // Each call returns one page of keys at any depth, since the request has
                        // no delimiter. Each object's key is rewritten under the new path: for
                        // example, "Images/Old/sub/a.png" keeps its tail "sub/a.png" after the new
                        // folder path.
                        response = amazonS3Client.ListObjects(request);

                        //for each object - copy to new destination and delete original
                        foreach (var s3Object in response.S3Objects)
                        {
                            //adjust output file path. If it is equal to objects we currently rename,
                            //this is folder path, otherwise construct new file path
                            string destinationKey = s3Object.Key == folder.FolderPath
                                ? newFolderPath
                                : newFolderPath + s3Object.Key.Substring(folder.FolderPath.Length);

                            //copy file
                            var copyRequest = new CopyObjectRequest
                                {
                                    SourceBucket = bucket,
                                    SourceKey = s3Object.Key,
                                    DestinationBucket = bucket,
                                    DestinationKey = destinationKey
                                };
                            amazonS3Client.CopyObject(copyRequest);

                            //delete original file
                            var deleteRequest = new DeleteObjectRequest
                                {
                                    BucketName = bucket,
                                    Key = s3Object.Key
                                };
                            // Deleting keys that were already listed does not disturb paging,
                            // because the next page starts after the Marker key rather than at a
                            // numeric position.
                            amazonS3Client.DeleteObject(deleteRequest);
                        }

                        //continue with the next page after the last listed key
                        if (response.IsTruncated && response.S3Objects.Count > 0)
                            request.Marker = response.S3Objects.Last().Key;
                    } while (response.IsTruncated && response.S3Objects.Count > 0);
                }
            }
        }

        public override void SetFileAttributes(IFileInfo file, FileAttributes fileAttributes)
        {
        }

        public override bool SupportsFileAttributes()
        {
            return false;
        }

        public override void UpdateFile(IFileInfo file, Stream content)
        {
            Requires.NotNull("file", file);
            Requires.NotNull("content", content);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(file, out bucket))
            {
                var request = new PutObjectRequest
                    {
                        BucketName = bucket,
                        Key = file.Folder + file.FileName
                    };

                // AutoCloseStream false leaves the caller's content stream open after the upload,
                // so the caller still owns it and must dispose it.
                request.AutoCloseStream = false;
                request.InputStream = content;

                amazonS3Client.PutObject(request);
            }
        }

        public override void UpdateFile(IFolderInfo folder, string fileName, Stream content)
        {
            Requires.NotNull("folder", folder);
            Requires.NotNullOrEmpty("fileName", fileName);
            Requires.NotNull("content", content);

            string bucket;
            using (var amazonS3Client = CreateAmazonS3Client(folder, out bucket))
            {
                var request = new PutObjectRequest
                    {
                        BucketName = bucket,
                        Key = folder.FolderPath + fileName
                    };

                // Works like the IFileInfo overload, except the key is built from the folder's
                // FolderPath and the given file name.
                request.AutoCloseStream = false;
                request.InputStream = content;

                amazonS3Client.PutObject(request);
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Every overload ends in the three-argument FolderMappingInfo version. The file and folder
        /// overloads first look up the mapping by FolderMappingID, and those without a protocol
        /// out-parameter discard it.
        /// </summary>
        private IAmazonS3 CreateAmazonS3Client(IFileInfo file, out string bucket, out string protocol)
        {
            return CreateAmazonS3Client(FolderMappingController.Instance.GetFolderMapping(file.FolderMappingID),
                                        out bucket, out protocol);
        }

        private IAmazonS3 CreateAmazonS3Client(IFileInfo file, out string bucket)
        {
            string protocolSetting;
            return CreateAmazonS3Client(FolderMappingController.Instance.GetFolderMapping(file.FolderMappingID),
                                        out bucket, out protocolSetting);
        }

        private IAmazonS3 CreateAmazonS3Client(IFolderInfo folder, out string bucket)
        {
            string protocolSetting;
            return CreateAmazonS3Client(FolderMappingController.Instance.GetFolderMapping(folder.FolderMappingID),
                                        out bucket, out protocolSetting);
        }

        private IAmazonS3 CreateAmazonS3Client(FolderMappingInfo folderMapping, out string bucket)
        {
            string protocolSetting;
            return CreateAmazonS3Client(folderMapping, out bucket, out protocolSetting);

        }

        private IAmazonS3 CreateAmazonS3Client(FolderMappingInfo folderMapping, out string bucket, out string protocol)
        {
            // Runs first so that a missing required setting throws here, before decryption or
            // ToString would meet a null entry.
            CheckSettings(folderMapping);

            string accessKeyId = GetEncryptedSetting(folderMapping, AccessKeyId);
            string secretAccessKey = GetEncryptedSetting(folderMapping, SecretAccessKey);
            protocol = GetSetting(folderMapping, Protocol);

            // ServiceURL is optional and is not checked, so it is cast rather than converted with
            // ToString. A missing entry gives null, which leaves the config's endpoint unset.
            var config = GetAmazonConfig(protocol, (string) folderMapping.FolderMappingSettings[ServiceUrl]);
            bucket = GetSetting(folderMapping, Bucket);

            return AWSClientFactory.CreateAmazonS3Client(accessKeyId, secretAccessKey, config);
        }

        private string GetEncryptedSetting(FolderMappingInfo folderMapping, string settingName)
        {
            // Only the access key id and secret access key are stored encrypted; bucket and
            // protocol are read as plain text through GetSetting.
            return _portalSecurity.Decrypt(_encryptionKey, folderMapping.FolderMappingSettings[settingName].ToString());
        }

        private static string GetSetting(FolderMappingInfo folderMapping, string settingName)
        {
            return folderMapping.FolderMappingSettings[settingName].ToString();
        }

        private static void CheckSettings(FolderMappingInfo folderMapping)
        {
            Hashtable settings = folderMapping.FolderMappingSettings;
            if (String.IsNullOrEmpty((string) settings[AccessKeyId]) ||
                String.IsNullOrEmpty((string) settings[SecretAccessKey]) ||
                String.IsNullOrEmpty((string) settings[Bucket]) ||
                String.IsNullOrEmpty((string) settings[Protocol]))
            {
                // If any one of the four required settings is absent or empty, the whole operation
                // fails.
                throw new Exception("Settings cannot be found.");
            }
        }

        private static AmazonS3Config GetAmazonConfig(string protocol, string serviceUrl)
        {
            var config = new AmazonS3Config();
            // The comparison is exact and case-sensitive; any other value leaves UseHttp unset.
            if (protocol == "HTTP")
            {
                config.UseHttp = true;
            }

            // A mapping may name its S3 endpoint (such as a server on this machine), addressed in
            // path style.
            if (!String.IsNullOrEmpty(serviceUrl))
            {
                config.ServiceURL = serviceUrl;
                config.ForcePathStyle = true;
            }
            return config;
        }
        #endregion
    }
}
