/*
 * Passes the store's file operations through to the shared data provider and turns the returned
 * readers into FileInfo objects with CBO. The product list can also be handed on as a JSON string
 * for client script.
 */
using System;
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce.Files
{
    public class FileController
    {
        /// <summary>
        /// Stores the file and returns the guid the provider gives it.
        /// </summary>
        public Guid FileSave(FileInfo fi)
        {
            return DataProvider.Instance().FileSave(fi);
        }

        /// <summary>
        /// Links a stored file to a product with a purchase date and returns the Guid the provider
        /// gives back.
        /// </summary>
        public Guid FileAddToProduct(Guid FileId, Guid ProductId, DateTime PurchaseDate)
        {
            return DataProvider.Instance().FileAddToProduct(FileId, ProductId, PurchaseDate);
        }

        /// <summary>The file, when the user bought (and paid for) a product that carries it; else null.</summary>
        public FileInfo FileGetForDownload(Guid FileId, int UserId)
        {
            return (FileInfo)CBO.FillObject(DataProvider.Instance().FileGetForDownload(FileId, UserId), typeof(FileInfo));
        }

        /// <summary>
        /// Writes one download record: file, product key, user, and the request's IP address, user
        /// agent and referrer.
        /// </summary>
        public void FilesSaveLog(Guid FileId, Guid FileProductKey, int UserId, string IpAddress, string UserAgent, string Referrer)
        {
            DataProvider.Instance().FilesSaveLog(FileId, FileProductKey, UserId, IpAddress, UserAgent, Referrer);
        }

        /// <summary>
        /// Only files on that order line are listed, and the user id is passed along with the
        /// line's guid.
        /// </summary>
        public List<FileInfo> FilesListByOrderDetail(Guid OrderDetailsId, int UserId)
        {
            return CBO.FillCollection<FileInfo>(DataProvider.Instance().FilesListByOrderDetail(OrderDetailsId, UserId));
        }

        public string FilesListByProductAsJSON(Guid ProductId)
        {
            // the list's procedure leaves out the files' data
            return JSON.ConvertFromListToJSON(CBO.FillCollection<FileInfo>(DataProvider.Instance().FilesListByProduct(ProductId)), null);
        }

        /// <summary>
        /// Takes only the file's guid.
        /// </summary>
        public void FilesDelete(Guid FileId)
        {
            DataProvider.Instance().FilesDelete(FileId);
        }
    }
}
