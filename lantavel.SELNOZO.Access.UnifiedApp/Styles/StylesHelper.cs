/*
 * Looks up named colors and font names in the running application's resource dictionary. Each
 * color getter passes a fixed key to the generic GetValue, which returns the resource only when it
 * has the requested type. The font getters use the string overload, which resolves an
 * OnPlatform<string> resource for the current runtime platform. Application.Current must be set,
 * with its resources merged, before any getter is called, since every lookup goes through it.
 * Results are read fresh on each call and never cached, so resource changes made at runtime are
 * picked up.
 */
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Styles
{
    internal static class StylesHelper
    {
        internal static Color GetWarningColor()
        {
            return GetValue<Color>("DoubleScanWarningColor");
        }

        internal static Color GetInfoColor()
        {
            return GetValue<Color>("ScanResultInfoColor");
        }

        internal static Color GetErrorColor()
        {
            return GetValue<Color>("ScanResultErrorColor");
        }

        internal static Color GetScanResultWarningColor()
        {
            return GetValue<Color>("ScanResultWarningColor");
        }

        internal static Color GetSuccessColor()
        {
            return GetValue<Color>("ScanResultOkColor");
        }

        internal static Color GetResutDisabledColor()
        {
            return GetValue<Color>("ScanResultDisabledColor");
        }

        internal static Color GetTextSuccessColor()
        {
            return GetValue<Color>("TextOkColor");
        }

        internal static Color GetTextErrorColor()
        {
            return GetValue<Color>("TextErrorColor");
        }

        internal static Color GetPageBgColor()
        {
            return GetValue<Color>("PageBgColorColor");
        }

        internal static Color GetPageBgOpacityColor()
        {
            return GetValue<Color>("PageBgOverlayColorOpacity");
        }

        internal static Color GetConfigTitleBackColor()
        {
            return GetValue<Color>("ConfigTitleBackColor");
        }

        internal static Color GetIconWarningColor()
        {
            return GetValue<Color>("WarningIconColor");
        }

        internal static Color GetThemeOpacityColor()
        {
            return GetValue<Color>("ThemeColorOpacity");
        }

        internal static Color GetThemeColor()
        {
            return GetValue<Color>("ThemeColor");
        }

        internal static Color GetTextMediumLightColor()
        {
            return GetValue<Color>("TextMedLightColor");
        }

        internal static Color GetTextLightColor()
        {
            return GetValue<Color>("TextLightColor");
        }

        internal static Color GetTextFullLightColor()
        {
            return GetValue<Color>("TextFullLightColor");
        }

        internal static string GetFontAwesomeDefault()
        {
            return GetValue("FontAwesomeRegular");
        }

        internal static string GetFontAwesomeDuotone()
        {
            return GetValue("FontAwesomeDuotone");
        }

        internal static Color GetSwScannerOverlayBgColor()
        {
            return GetValue<Color>("ScanResultOverlaySWColor");
        }

        internal static Color GetHwScannerOverlayBgColor()
        {
            return GetValue<Color>("ScanResultOverlayHWColor");
        }

        internal static Color GetButtonIncativeColor()
        {
            return GetValue<Color>("ButtonReverseThemeColor");
        }

        internal static Color GetButtonDisabledColor()
        {
            return GetValue<Color>("ButtonReverseThemeDisabledColor");
        }

        internal static Color GetFlickerDefaultColor()
        {
            return GetValue<Color>("FlickerDefaultColor");
        }

        internal static Color GetFlickerSuccessColor()
        {
            return GetValue<Color>("FlickerSuccessColor");
        }

        internal static Color GetFlickerErrorColor()
        {
            return GetValue<Color>("FlickerErrorColor");
        }

        /// <summary>
        /// The bool result of TryGetValue is ignored: a missing key leaves v null, the type test
        /// fails, and default(T) is returned. For Color that is the zero-initialized struct, so a
        /// mistyped key silently yields that value instead of failing.
        /// </summary>
        private static T GetValue<T>(string key)
        {
            Application.Current.Resources.TryGetValue(key, out var v);
            if (v is T variable)
                return variable;

            return default;
        }

        /// <summary>
        /// Unlike the generic overload, a missing key or a resource that is not
        /// OnPlatform&lt;string&gt; returns the literal "default", while a matching resource with
        /// no entry for this platform returns an empty string.
        /// </summary>
        private static string GetValue(string key)
        {
            Application.Current.Resources.TryGetValue(key, out var v);
            if (!(v is OnPlatform<string> onPlatform)) return "default";
            var retVal = string.Empty;
            // The loop never breaks, so when several entries match the current platform, the last
            // one wins.
            foreach (var platformEntry in onPlatform.Platforms)
            {
                // Only the first platform name of each entry is compared. For example, an entry
                // listing iOS then Android is skipped when running on Android.
                if (platformEntry.Platform[0] == Device.RuntimePlatform)
                {
                    // The as cast yields null if the entry's value is not a string, so callers may
                    // receive null here.
                    retVal = platformEntry.Value as string;
                }
            }

            return retVal;
        }
    }
}
