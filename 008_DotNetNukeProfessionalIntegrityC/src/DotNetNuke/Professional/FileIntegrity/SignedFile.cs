using System.IO;
using System.Linq;

namespace DotNetNuke.Professional.FileIntegrity
{
    /// <summary>
    /// One file of the integrity database: its path under the site root and the hash it had when the database was signed.
    /// </summary>
    public class SignedFile
    {
        private readonly string _rootFolder;

        public SignedFile(string rootFolder, string relativePath, string hashAlgorithm, byte[] hash)
        {
            _rootFolder = rootFolder;
            RelativePath = relativePath;
            HashAlgorithm = hashAlgorithm;
            Hash = hash;
        }

        public string RelativePath { get; private set; }

        /// <summary>Object identifier of the hash algorithm (see <see cref="HashAlgorithms"/>).</summary>
        public string HashAlgorithm { get; private set; }

        public byte[] Hash { get; private set; }

        public string FullPath
        {
            get { return Path.Combine(_rootFolder, RelativePath.Replace('\\', Path.DirectorySeparatorChar).Replace('/', Path.DirectorySeparatorChar)); }
        }

        public bool Exists
        {
            get { return File.Exists(FullPath); }
        }

        public byte[] CalculateActualHash()
        {
            using (var algorithm = HashAlgorithms.Create(HashAlgorithm))
            using (var stream = File.OpenRead(FullPath))
            {
                return algorithm.ComputeHash(stream);
            }
        }

        /// <summary>True when the file on disk still has the signed hash.</summary>
        public bool VerifyData()
        {
            return Exists && CalculateActualHash().SequenceEqual(Hash);
        }

        public SignedFileState State
        {
            get
            {
                if (!Exists)
                {
                    return SignedFileState.Missing;
                }
                return VerifyData() ? SignedFileState.Unmodified : SignedFileState.Modified;
            }
        }
    }
}
