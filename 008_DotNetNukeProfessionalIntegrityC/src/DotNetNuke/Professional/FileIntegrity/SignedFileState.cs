namespace DotNetNuke.Professional.FileIntegrity
{
    /// <summary>
    /// What a signed file on disk is, compared with its entry in the integrity database.
    /// </summary>
    public enum SignedFileState
    {
        Unmodified,
        Modified,
        Missing
    }
}
