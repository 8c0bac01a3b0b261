/*
 * Converts a nullable DateTime bound in WPF into display text. A null date becomes a localized
 * string picked by the converter parameter, "S" or "E", and a set date passes through unchanged.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using JalsaNix.Localization;
using WPFLocalizeExtension.Engine;

namespace JalsaNix.Helpers
{
    /// <summary>
    /// Start (S) or end (E)
    /// </summary>
    public class AvailabilityToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unboxing accepts only a boxed DateTime or null, and any other value throws.
            DateTime? v = (DateTime?)value;
            if (v == null)
            {
                switch (parameter.ToString())
                {
                    case "S":
                        // Text comes from the app-wide localization culture, not from the
                        // binding's culture argument.
                        return Translations.ResourceManager.GetString("Forever", LocalizeDictionary.Instance.Culture);
                    case "E":
                        return Translations.ResourceManager.GetString("NoLimit", LocalizeDictionary.Instance.Culture);
                    default:
                        return string.Empty;
                }
            }
            else
            {
                return v;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
