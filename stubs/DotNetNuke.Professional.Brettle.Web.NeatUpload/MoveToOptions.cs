// Stand-in for the NeatUpload library: how InputFile.MoveTo treats an existing file.
namespace DotNetNuke.Professional.Brettle.Web.NeatUpload
{
    public enum MoveToOptions
    {
        None = 0,
        Overwrite = 1
    }
}
