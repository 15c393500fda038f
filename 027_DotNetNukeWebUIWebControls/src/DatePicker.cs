/*
 * Declares an empty internal DatePicker class with no members.
 */
namespace DotNetNuke.Web.UI.WebControls
{
    #region PersianCalendars

    #region internal class DatePicker

    /// <summary>
    /// Being internal, it is usable only within its own assembly.
    /// </summary>
    internal class DatePicker
    {
    }

    #endregion

    #endregion
}
