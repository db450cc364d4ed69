using System;
using System.Globalization;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Converters
{
	/// <summary>
	/// IValueConverter - use to convert a value into a xamarin.forms acessible value
	/// </summary>
    class AutomationIdConverter : IValueConverter
    {
		/// <summary>
		/// Convert
		/// </summary>
		/// <param name="value">Object - value to convert</param>
		/// <param name="targetType">Type - targetType</param>
		/// <param name="parameter">Object - parameter</param>
		/// <param name="culture">CultureInfo - Cultureinfo</param>
		/// <returns>string</returns>
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // For example, parameter "Row_" and value 3 give "Row_3". A missing part gives "".
            if (value == null || parameter == null)
            {
				return "";
            }

            return $"{parameter}{value}";
        }

		/// <summary>
		/// Convert Back(NotUsed)
		/// </summary>
		/// <param name="value">Object - value to convert</param>
		/// <param name="targetType">Type - targetType</param>
		/// <param name="parameter">Object - parameter</param>
		/// <param name="culture">CultureInfo - Cultureinfo</param>
		/// <returns></returns>
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
