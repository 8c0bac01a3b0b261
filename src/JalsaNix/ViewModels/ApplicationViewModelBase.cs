/*
 * Shared base for the application's view models: it owns the language toggle, a static API client
 * used by derived classes, a plugin-menu check, a modal dialog helper and the client-type label.
 * Toggling the language saves the choice and broadcasts a message that subclasses such as
 * AboutViewModel subscribe to. Each derived class must supply init.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Windows;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Networking;
using JalsaNix.Styles;
using JalsaNix.Styles.Helpers;
using JalsaNix.ViewModels.Messages;
using WPFLocalizeExtension.Engine;

namespace JalsaNix.ViewModels
{
    public abstract class ApplicationViewModelBase : ViewModelBase
    {
        public RelayCommand ChangeLanguageCommand { get; set; }

        /// <summary>
        /// Static, so every view model shares one client; it is settable, so another
        /// IApiFlightSimulatorService can be put in its place.
        /// </summary>
        public static IApiFlightSimulatorService ApiClient { get; set; } = new FlightSimLoggerApiClient();

        public bool HasPlugins
        {
            get
            {
                if (PluginsHelper.PluginEngine == null)
                {
                    return false;
                }

                if (PluginsHelper.PluginEngine.Plugins.Count <= 0)
                {
                    return false;
                }

                // True only when the engine exists and at least one plugin has ParentMenu
                // "Plugins" with UI set; plugins under other menus don't count.
                if (PluginsHelper.PluginEngine.Plugins.Any(p => p.ParentMenu == "Plugins" && p.UI))
                {
                    return true;
                }

                return false;
            }
        }

        public ApplicationViewModelBase() : base()
        {
            ChangeLanguageCommand = new RelayCommand(ChangeLanguageCommandExecute);
        }

        private void ChangeLanguageCommandExecute()
        {
            // Any culture other than en-US, not only it-IT, switches to en-US; only en-US switches
            // to it-IT.
            if (LocalizeDictionary.Instance.Culture.Name == "en-US")
                LocalizeDictionary.Instance.Culture = new CultureInfo("it-IT");
            else
                LocalizeDictionary.Instance.Culture = new CultureInfo("en-US");

            LoggerConfiguration.GetConfiguration().Language = LocalizeDictionary.Instance.Culture.Name;
            // The new culture name is stored in the configuration and saved before subscribers are
            // told about the change.
            LoggerConfiguration.SaveConfiguration();

            Messenger.Default.Send(ChangeLanguageMessage.Empty);
        }

        public abstract void init();

        protected MessageBoxResult ShowMessageBox(string text, string title, MessageBoxButton buttons, MessageBoxImage image)
        {
            // Turns the literal two-character sequences \r and \n in translated text into real
            // control characters, so a resource holding "Line1\nLine2" shows on two lines.
            text = text.Replace(@"\r", "\r").Replace(@"\n", "\n");

            GenericDialogWindow wnd = new GenericDialogWindow(title, text, image, buttons);
            setOwner(wnd);
            wnd.ShowDialog();
            return wnd.Result;
        }

        private void setOwner(Window wnd)
        {
            try
            {
                // Takes the window just before the last one in the application's list as owner;
                // with fewer than two windows the index is negative and the catch below applies.
                wnd.Owner = Application.Current.Windows[Application.Current.Windows.Count - 2];
            }
            catch (Exception ex)
            {
                // When closing the application i can get an error on DependencyProperty.UnsetValue (Index was out of range). Must be non-negative and less than the size of the collection.
                TelemetryHelper.TrackException(ex);
                if (wnd.Owner == null)
                {
                    wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                }
            }
        }

        protected string GetClientType()
        {
            // This label appears in the About title and is sent as ClientType when activating a
            // license.
            return new DesktopBridge.Helpers().IsRunningAsUwp() ? "Windows 10 UWP" : "Old Desktop";
        }
    }
}
