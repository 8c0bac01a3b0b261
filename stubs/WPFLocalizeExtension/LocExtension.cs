// Stand-in for WPFLocalizeExtension's XAML markup extension (not served): {lex:Loc Assembly:Dictionary:Key}
// shows the text of that key in LocalizeDictionary.Instance.Culture and follows the culture as it changes,
// through a one-way binding to the dictionary's indexer.
using System;
using System.Windows.Data;
using System.Windows.Markup;
using WPFLocalizeExtension.Engine;

namespace WPFLocalizeExtension.Extensions
{
    public class LocExtension : MarkupExtension
    {
        public LocExtension()
        {
        }

        public LocExtension(string key)
        {
            Key = key;
        }

        [ConstructorArgument("key")]
        public string Key { get; set; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return new Binding("[" + Key + "]") { Source = LocalizeDictionary.Instance, Mode = BindingMode.OneWay }.ProvideValue(serviceProvider);
        }
    }
}
