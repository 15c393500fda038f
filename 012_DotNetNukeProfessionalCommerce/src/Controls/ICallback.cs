namespace DotNetNuke.Professional.Commerce.Controls
{
    /// <summary>
    /// interface for callback clientside event
    /// </summary>
    public interface ICallback
    {

        #region Methods

        /// <summary>
        /// Called with the callback arguments for a client-side callback.
        /// </summary>
        void CallbackHandler(object sender, CallBackEventArgs e);

        #endregion

    }
}
