namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Specifies how a subscription is renewed.
    /// </summary>
    public enum RenewTypes
    {
        /// <summary>
        /// Values are fixed explicitly so stored numbers stay valid.
        /// </summary>
        Never = 0,
        Auto = 1,
        Remind = 2,
        UserChoice = 3
    }
}
