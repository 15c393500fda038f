namespace DotNetNuke.Providers.FiftyOneClientCapabilityProvider.Components
{
    using Entities.Modules;

    /// <summary>
    /// A base module settings class which provides all the standard functionality
    /// needed by extensions.
    /// </summary>
    public class SettingsBase : ModuleSettingsBase
    {
        #region Constructors

        /// <summary>
        /// Takes no arguments and adds nothing, so ASP.NET can create derived settings controls
        /// while ModuleSettingsBase does setup.
        /// </summary>
        public SettingsBase()
        {

        }

        #endregion
    }
}
