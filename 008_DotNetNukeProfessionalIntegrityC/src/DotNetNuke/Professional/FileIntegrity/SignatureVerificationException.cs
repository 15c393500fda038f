using System;

namespace DotNetNuke.Professional.FileIntegrity
{
    /// <summary>
    /// The integrity database's signature does not verify against its certificate, so none of its hashes can be trusted.
    /// </summary>
    public class SignatureVerificationException : Exception
    {
        public SignatureVerificationException(string message)
            : base(message)
        {
        }

        public SignatureVerificationException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
