namespace DotNetNuke.Providers.FiftyOneClientCapabilityProvider.Components
{
    using Entities.Modules;

    /// <summary>
    /// A base module which provides all the standard functionality
    /// needed by extensions.
    /// </summary>
    public class ModuleBase : PortalModuleBase
    {
        #region Constructors

        /// <summary>
        /// Takes no arguments and adds nothing, so ASP.NET can create derived controls while
        /// PortalModuleBase does setup.
        /// </summary>
        public ModuleBase()
        {

        }

        #endregion
    }
}
