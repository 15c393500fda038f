/*
 * Delegate that supplies an opened integrity database, letting callers replace the default source.
 */
using DotNetNuke.Professional.FileIntegrity;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public delegate FileIntegrityDatabase FileIntegrityDatabaseLoader();
}
