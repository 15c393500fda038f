/*
 * Declares two serializable enumerations with explicit values from zero: one picks which form of a
 * language name or code to display, the other picks where a menu flag is placed.
 */
using System;

using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.FileSystem;

namespace Evmeria.DORVATOR.SkinObjects.MLLanguageSelector.Components
{
    #region "Enumerations"
    /// <summary>
    /// Enumeration of display types for the language
    /// </summary>
    [Serializable()]
    public enum displayTypes
    {
        /// <summary>
        /// Explicit numbers keep stored or cast integers mapped to the same members even if the
        /// declaration order changes.
        /// </summary>
        DisplayName = 0,
        EnglishName = 1,
        Lcid = 2,
        Name = 3,
        NativeName = 4,
        TwoLetterIsoCode = 5,
        ThreeLetterIsoCode = 6,
        NativeLanguageName = 7,
        EnglishLanguageName = 8,
        /// <summary>
        /// Casting an integer outside 0 to 9 gives an unnamed value, not an exception.
        /// </summary>
        ResourceName = 9
    }
    [Serializable()]
    public enum menuFlagPositions
    {
        Left = 0,
        Right = 1,
        None = 2
    }
    #endregion
}
