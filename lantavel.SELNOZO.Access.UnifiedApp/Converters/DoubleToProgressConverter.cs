using System;
using System.Globalization;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Converters
{
	/// <summary>
	/// DoubleToProgressConverter
	/// </summary>
	class DoubleToProgressConverter : IValueConverter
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
            double result = 0;
            // Parses through ToString under the current culture, so "50" gives 0.5. Unparsable
            // input gives 0 as a float.
            if (value == null || !double.TryParse(value.ToString(), out result))
            {
                return 0f;
            }
            // Maps a 0–100 percentage onto the 0–1 range of a progress value. Values outside 0–100
            // are not clamped.
            return result / 100;
        }

		/// <summary>
		/// Convert Back (NotImplemented)
		/// </summary>
		/// <param name="value">Object - value to convert</param>
		/// <param name="targetType">Type - targetType</param>
		/// <param name="parameter">Object - parameter</param>
		/// <param name="culture">CultureInfo - Cultureinfo</param>
		/// <returns></returns>
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // BETTER not put a BindingMode.TwoWay
            throw new NotImplementedException();
        }
    }
}
