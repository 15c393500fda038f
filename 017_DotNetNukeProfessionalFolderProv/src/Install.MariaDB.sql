-- 017 S3 folder provider: a folder mapping of portal 0 kept in the bucket "dnn-files" of the S3 server
-- on this machine (its access keys are saved, encrypted with the host GUID, on the File Manager page),
-- the mapping's top folder "S3/", and the platform's File Manager page (administrators).
INSERT INTO FolderMappings (PortalID, MappingName, FolderProviderType, Priority) VALUES (0, 'Amazon S3', 'AmazonS3FolderProvider', 3);
SET @s3MappingID = LAST_INSERT_ID();
INSERT INTO FolderMappingsSettings (FolderMappingID, SettingName, SettingValue) VALUES
  (@s3MappingID, 'Bucket', 'dnn-files'), (@s3MappingID, 'Protocol', 'HTTP'), (@s3MappingID, 'ServiceURL', 'http://127.0.0.1:4568');
INSERT INTO Folders (PortalID, FolderPath, FolderMappingID, LastUpdated, UniqueId, VersionGuid) VALUES (0, 'S3/', @s3MappingID, NOW(), UUID(), UUID());

CALL RegisterModuleControl('File Manager', '', 'DesktopModules/Admin/FileManagement/ViewFileManager.ascx', 'File Manager', 2);
