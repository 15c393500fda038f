/*
 * Write-only view contract the presenter fills: the three signed-file groups, unlisted new files,
 * issuer details and trust, and a load-failure flag.
 */
using System.Collections.Generic;
using DotNetNuke.Professional.FileIntegrity;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
	public interface IIntegrityView : IView
    {
        SignedFileCollection MissingFiles { set; }
        SignedFileCollection ModifiedFiles { set; }
        SignedFileCollection UnModifiedFiles { set; }
        List<string> NewFiles { set; }

        bool IsIssuerTrusted { set; }
        FileIssuerInfo Issuer { set; }
        bool CanVerifyCertificate { set; }

        bool FailedToLoadDb { set; }
	}
}
