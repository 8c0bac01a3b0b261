using System;
using System.Linq;

namespace JalsaNix.Helpers
{
    public static class ExtensionMethods
    {
        public static DateTime ToItaly(this DateTime dateTime)
        {
            // Set a default value first
            TimeSpan offset = TimeSpan.FromHours(1);
            // Matched by display name; if no zone matches, the fixed one-hour offset stays.
            var italyTimeInfo = TimeZoneInfo.GetSystemTimeZones().Where(t => t.DisplayName.Contains("Amsterdam, Berlin")).FirstOrDefault();
            if (italyTimeInfo != null)
            {
                // The offset is taken for the current moment, not for dateTime, so a date across a
                // daylight-saving change is shifted by today's offset.
                offset = italyTimeInfo.GetUtcOffset(DateTime.Now);
            }
            return dateTime.ToUniversalTime().Add(offset);
        }

        public static string FileNameWithoutExtension(this System.IO.FileInfo file)
        {
            return System.IO.Path.GetFileNameWithoutExtension(file.Name);
        }

        /// <summary>
        /// Reads a number written with '.' as the decimal separator, whatever the current culture.
        /// </summary>
        public static double FromInternationalStringToDouble(this string value)
        {
            return double.Parse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Writes a number with '.' as the decimal separator, whatever the current culture.
        /// </summary>
        public static string FromDoubleToInternationalString(this double value)
        {
            return value.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
