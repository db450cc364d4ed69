using System;
using System.Globalization;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Converters
{
	/// <summary>
	/// The parameter holds "trueValue|falseValue", for example "On|Off".
	/// </summary>
	public class BoolToValueConvertor : IValueConverter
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
            if (parameter == null || value == null)
            {
                return null;
            }
            var parameterString = parameter as string;
            var parameters = parameterString?.Split(new char[] { '|' });
            if (parameters == null || parameters.Length < 2)
            {
                // A parameter that is not a string, or has no '|', is returned unchanged.
                return parameter;
            }
            // The value must be a bool, or the cast throws.
            return (bool)value ? parameters[0] : parameters[1];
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
            return false;
        }
    }
}
