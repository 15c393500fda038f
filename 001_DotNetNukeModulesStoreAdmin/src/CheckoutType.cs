namespace DotNetNuke.Modules.Store.Admin
{
    #region CheckoutType (enum)
    /// <summary>
    /// Checkout Type by registration
    /// </summary>
    public enum CheckoutType
    {
        /// <summary>
        /// Registred
        /// </summary>
        Registred = 1,
        /// <summary>
        /// UserChoice
        /// </summary>
        UserChoice = 2,
        /// <summary>
        /// Anonymous
        /// </summary>
        Anonymous = 3
    }
    #endregion
}
