/*
 * Ordered list of signed files that FileIntegrityDatabase fills while reading.
 */
using System.Collections.ObjectModel;

namespace DotNetNuke.Professional.FileIntegrity
{
    public class SignedFileCollection : Collection<SignedFile>
    {
    }
}
