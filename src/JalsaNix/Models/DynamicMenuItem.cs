/*
 * Menu entry that can carry a plugin's metadata, exposing a caption, a settings flag and a command
 * for binding. The constructors differ only in whether a translation key and a command are
 * supplied. RaisePropertiesChanged lets callers refresh bindings on Caption after the plugin's
 * DisplayName changes.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using ZalsaZa.PluginInterface;

namespace JalsaNix.Models
{
    public class DynamicMenuItem : ObservableObject
    {
        string caption;

        /// <summary>
        /// Ottiene i metadati del plugin associato
        /// </summary>
        public PluginMetadata Metadata { get; private set; }

        /// <summary>
        /// Ottiene la chiave di traduzione
        /// </summary>
        public string TranslationKey { get; private set; }

        /// <summary>
        /// Ottiene o imposta il menu padre
        /// </summary>
        public string ParentMenu { get; set; }

        public string Caption
        {
            get
            {
                // Metadata takes precedence: when it is non-null, a value assigned through the
                // setter is stored but never returned, so setting Caption only shows on items
                // built with a null PluginMetadata.
                if (Metadata != null)
                {
                    return Metadata.DisplayName;
                }
                return caption;
            }
            set
            {
                caption = value;
                this.RaisePropertyChanged(nameof(Caption));
            }
        }

        public bool SupportsSettings
        {
            get
            {
                // False whenever no plugin metadata is attached, so items without a plugin never
                // offer settings.
                return Metadata != null && Metadata.SupportsSettings;
            }
        }

        public RelayCommand<DynamicMenuItem> Command { get; set; }

        public DynamicMenuItem CommandParameter { get; set; }

        public DynamicMenuItem(PluginMetadata pmd)
        {
            Metadata = pmd;
            // This constructor uses an empty string rather than null; the others store whatever
            // key the caller passes.
            TranslationKey = string.Empty;
        }

        public DynamicMenuItem(PluginMetadata pmd, string translationKey)
        {
            Metadata = pmd;
            TranslationKey = translationKey;
        }

        public DynamicMenuItem(PluginMetadata pmd, string translationKey, System.Action<DynamicMenuItem> action)
        {
            Metadata = pmd;
            TranslationKey = translationKey;
            Command = new RelayCommand<DynamicMenuItem>(action, false);
        }

        public DynamicMenuItem(PluginMetadata pmd, string translationKey, RelayCommand<DynamicMenuItem> command)
        {
            Metadata = pmd;
            TranslationKey = translationKey;
            Command = command;
        }

        public override string ToString()
        {
            return Caption;
        }

        public void RaisePropertiesChanged()
        {
            RaisePropertyChanged(nameof(Caption));
        }
    }
}
