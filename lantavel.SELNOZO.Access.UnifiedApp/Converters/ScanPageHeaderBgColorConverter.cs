using System;
using System.Globalization;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Converters
{
	/// <summary>
	/// HeaderBG Color
	/// converter to set the translucent background of the scanpage header
	/// </summary>
	public class ScanPageHeaderBgColorConverter : IValueConverter
	{
		/// <summary>
		/// Convert
		/// </summary>
		/// <param name="value">Object - value to convert</param>
		/// <param name="targetType">Type - targetType</param>
		/// <param name="parameter">Object - parameter</param>
		/// <param name="culture">CultureInfo - Cultureinfo</param>
		/// <returns></returns>
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // True gives the page background opacity colour, and false gives the theme opacity
            // colour. A non-bool gives transparent.
            if (value != null && value is bool)
            {
                var showCameraPage = (bool)value;
                return showCameraPage ? StylesHelper.GetPageBgOpacityColor() : StylesHelper.GetThemeOpacityColor();
            }
            return Color.Transparent;
		}

		/// <summary>
		/// Convert
		/// </summary>
		/// <param name="value">Object - value to convert</param>
		/// <param name="targetType">Type - targetType</param>
		/// <param name="parameter">Object - parameter</param>
		/// <param name="culture">CultureInfo - Cultureinfo</param>
		/// <returns></returns>
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return false;
        }
    }
}
