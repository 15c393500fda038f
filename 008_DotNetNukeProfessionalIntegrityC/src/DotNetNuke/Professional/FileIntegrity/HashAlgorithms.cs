using System;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace DotNetNuke.Professional.FileIntegrity
{
    /// <summary>
    /// The hash algorithms a database entry may name, by object identifier.
    /// </summary>
    public static class HashAlgorithms
    {
        public const string Sha1 = "1.3.14.3.2.26";
        public const string Sha256 = "2.16.840.1.101.3.4.2.1";
        public const string Sha384 = "2.16.840.1.101.3.4.2.2";
        public const string Sha512 = "2.16.840.1.101.3.4.2.3";

        private static readonly Dictionary<string, string> Names = new Dictionary<string, string>
        {
            { Sha1, "SHA1" }, { Sha256, "SHA256" }, { Sha384, "SHA384" }, { Sha512, "SHA512" }
        };

        /// <summary>The algorithm's name, e.g. "SHA256"; an unknown identifier is returned as it is.</summary>
        public static string GetName(string algorithm)
        {
            string name;
            return Names.TryGetValue(algorithm ?? string.Empty, out name) ? name : algorithm;
        }

        public static HashAlgorithm Create(string algorithm)
        {
            string name;
            if (!Names.TryGetValue(algorithm ?? string.Empty, out name))
            {
                throw new NotSupportedException("Unknown hash algorithm " + algorithm);
            }
            return HashAlgorithm.Create(name);
        }
    }
}
