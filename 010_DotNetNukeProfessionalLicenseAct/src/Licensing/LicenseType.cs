/*
 * Names the three kinds of licence: trial, development and production.
 */
namespace DotNetNuke.Professional.LicenseActivation.Licensing
{
    public enum LicenseType
    {
        Trial,
        Development,
        Production
    }
}
