/*
 * WPF converter that shows a bound boolean as the localized yes or no title. Converting back
 * always yields null.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using JalsaNix.Localization;

/// <summary>
/// Usage: <TextBlock Text="{Binding flowDocAttribute, Converter={StaticResource booleanToYesNoConverter}}" />
/// </summary>
namespace JalsaNix.Helpers
{
    public class BooleanToYesNoConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The cast throws on null or non-bool input, so the bound value must be a bool.
            if ((bool)value == true)
            {
                return Translations.YesTitle;
            }
            else
            {
                return Translations.NoTitle;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
