using System;
using System.Globalization;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Converters
{
	/// <summary>
	/// Converter for inversing a boolean
	/// </summary>
	public class InverseBooleanConverter : IValueConverter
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
            // Throws if the value is null or not a bool.
            return !(bool)value;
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
            return !(bool)value;
        }
    }
}
