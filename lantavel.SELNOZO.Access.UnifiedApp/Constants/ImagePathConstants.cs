/*
 * Image resource names used by the UI. Several constants pack an ordered set of file names into
 * one string joined with FILE_SEPARATOR, so a single value can describe an image sequence or a
 * pair of states. FILE_SEPARATOR_CHAR is the same separator as a char. The soft-scan button images
 * are also preloaded into a lookup keyed by SoftButtonState.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using System.Collections.Generic;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Constants
{
  internal static class ImagePathConstants
  {
    #region Constants

    /// <summary>
    /// This character must not occur inside any file name below, since it delimits the entries in
    /// the multi-file constants.
    /// </summary>
    internal const string FILE_SEPARATOR = "|";
    internal const string SCAN_OK_IMAGE = "Scan_OK.png";
    internal const string SCAN_NOK_IMAGE = "Scan_NOK.png";

    #region Splash screen

    internal const string LOADING_PAGE_ICON = "logo_icon";

    internal const string LOADING_PAGE_LOGO = "logo_selnozo_access";

    #endregion Splash screen

    #region Main screen

    internal const string TUTORIAL_PAGE_LOGO = "logo_selnozo_star";

    #endregion Main screen

    #region Buttons

    internal const string SOFTSCANBUTTON = "softscan_blue.png";

    internal const string SOFTSCANBUTTON_PRESSED = "softscan_blue_pressed.png";

    internal const string SOFTSCANBUTTON_MOVE = "softscan_blue_move.png";

    /// <summary>
    /// Two entries: splitting on FILE_SEPARATOR_CHAR gives "Light_128_Blue.png" and
    /// "Light_128_Grey.png", in that order.
    /// </summary>
    internal const string TORCH_IMAGES = "Light_128_Blue.png" + FILE_SEPARATOR +
                                           "Light_128_Grey.png";

    #endregion Buttons

    #region Error Dialog

    internal const string LOADING_PAGE_ERROR_ICON = "wow_smiley.png";

    #endregion Error Dialog

    #region Scan Result Page

    /// <summary>
    /// Built from SCAN_OK_IMAGE and SCAN_NOK_IMAGE, so renaming either one updates this pair too;
    /// the result is "Scan_OK.png|Scan_NOK.png".
    /// </summary>
    internal const string OK_NOK_IMAGES = SCAN_OK_IMAGE + FILE_SEPARATOR +
                                         SCAN_NOK_IMAGE;

    #endregion Scan Result Page

    #region Connectioncheck Page

    /// <summary>
    /// Five frames, wifirun_0 to wifirun_4; WIFI_DEFAULT repeats the first frame.
    /// </summary>
    internal const string WIFI_RUN = "wifirun_0.png" + FILE_SEPARATOR +
                                           "wifirun_1.png" + FILE_SEPARATOR +
                                           "wifirun_2.png" + FILE_SEPARATOR +
                                           "wifirun_3.png" + FILE_SEPARATOR +
                                           "wifirun_4.png";
    internal const string WIFI_DEFAULT = "wifirun_0.png";
    internal const string WIFI_ON = "wifion.png";
    internal const string WIFI_OFF = "wifioff.png";
    internal const string WIFI_NETWORK = "wifi_white.png";
    internal const string WIFI_TIMEREMAIN = "timeremain_white.png";
    internal const string WIFI_CONNECTION_STATUS = "connection_white.png";

    internal const string TUTORIAL_HW = "tutorial_hw_1.png";
    internal const string TUTORIAL_SW = "tutorial_1.png" + FILE_SEPARATOR +
                                       "tutorial_2.png";
    /// <summary>
    /// Ten entries kept in the listed order, not numeric order; tutorial_sp_1.png appears both
    /// first and last.
    /// </summary>
    internal const string TUTORIAL_SP = "tutorial_sp_1.png" + FILE_SEPARATOR +
                                       "tutorial_sp_7.png" + FILE_SEPARATOR +
                                       "tutorial_sp_8.png" + FILE_SEPARATOR +
                                       "tutorial_sp_9.png" + FILE_SEPARATOR +
                                       "tutorial_sp_6.png" + FILE_SEPARATOR +
                                       "tutorial_sp_5.png" + FILE_SEPARATOR +
                                       "tutorial_sp_4.png" + FILE_SEPARATOR +
                                       "tutorial_sp_3.png" + FILE_SEPARATOR +
                                       "tutorial_sp_2.png" + FILE_SEPARATOR +
                                       "tutorial_sp_1.png";

    #endregion Connection Check Page

    #endregion Constants

    /// <summary>
    /// Index 0 of the one-character FILE_SEPARATOR, giving '|'.
    /// </summary>
    internal static char FILE_SEPARATOR_CHAR = FILE_SEPARATOR[0];

    /// <summary>
    /// Each ImageSource is created once at type initialization, and the same instance is returned
    /// on every lookup. A SoftButtonState without an entry makes the indexer throw
    /// KeyNotFoundException.
    /// </summary>
    public static readonly Dictionary<SoftButtonState, ImageSource> SoftButtonStateImages =
    new Dictionary<SoftButtonState, ImageSource>()
    {
      {SoftButtonState.Default, ImageSource.FromFile(SOFTSCANBUTTON) },
      {SoftButtonState.Pressed, ImageSource.FromFile(SOFTSCANBUTTON_PRESSED) },
      {SoftButtonState.Move, ImageSource.FromFile(SOFTSCANBUTTON_MOVE) }
    };
  }
}
