/*
 * Looks up a localized string by key in the culture currently chosen in LocalizeDictionary.
 */
namespace JalsaNix.Helpers
{
    using Localization;
    using WPFLocalizeExtension.Engine;

    public static class SmartTranslator
    {
        #region Public Static Methods

        public static string Get(string key)
        {
            return Translations.ResourceManager.GetString(key, LocalizeDictionary.Instance.Culture);
        }
        #endregion
    }
}
