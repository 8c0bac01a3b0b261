// Stand-in for WPFLocalizeExtension (not served): LocalizeDictionary.Instance.Culture holds the
// program's UI culture and applies it to the current thread, so resource lookups follow it. Its
// indexer gives the text of a key "Assembly:Dictionary:Key" in that culture, and tells the bindings
// on it (the views' Loc markup) when the culture changes.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Threading;

namespace WPFLocalizeExtension.Engine
{
    public class LocalizeDictionary : INotifyPropertyChanged
    {
        public static LocalizeDictionary Instance { get; } = new LocalizeDictionary();

        private CultureInfo culture = Thread.CurrentThread.CurrentUICulture;
        private readonly Dictionary<string, ResourceManager> dictionaries = new Dictionary<string, ResourceManager>();

        public event PropertyChangedEventHandler PropertyChanged;

        public CultureInfo Culture
        {
            get { return culture; }
            set
            {
                culture = value;
                Thread.CurrentThread.CurrentUICulture = value;
                CultureInfo.DefaultThreadCurrentUICulture = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Item[]"));
            }
        }

        /// <summary>
        /// The text of "Assembly:Dictionary:Key" in Culture, from the resources named Dictionary in
        /// that assembly; the key itself when they don't hold it.
        /// </summary>
        public string this[string key]
        {
            get
            {
                var parts = key.Split(':');
                var name = parts[0] + ":" + parts[1];
                ResourceManager dictionary;
                if (!dictionaries.TryGetValue(name, out dictionary))
                {
                    var assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == parts[0]) ?? Assembly.Load(parts[0]);
                    var resources = assembly.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith("." + parts[1] + ".resources"));
                    dictionary = resources == null ? null : new ResourceManager(resources.Substring(0, resources.Length - ".resources".Length), assembly);
                    dictionaries[name] = dictionary;
                }
                return dictionary?.GetString(parts[2], culture) ?? key;
            }
        }
    }
}
