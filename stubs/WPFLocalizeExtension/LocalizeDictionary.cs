// Stand-in for WPFLocalizeExtension (not served): LocalizeDictionary.Instance.Culture holds the
// program's UI culture and applies it to the current thread, so resource lookups follow it.
using System.Globalization;
using System.Threading;

namespace WPFLocalizeExtension.Engine
{
    public class LocalizeDictionary
    {
        public static LocalizeDictionary Instance { get; } = new LocalizeDictionary();

        private CultureInfo culture = Thread.CurrentThread.CurrentUICulture;

        public CultureInfo Culture
        {
            get { return culture; }
            set
            {
                culture = value;
                Thread.CurrentThread.CurrentUICulture = value;
                CultureInfo.DefaultThreadCurrentUICulture = value;
            }
        }
    }
}
