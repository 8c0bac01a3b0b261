/*
 * Backs the About view: the constructor wires the commands and then calls init, which reads the
 * license e-mail from the shared configuration, builds the running mode and window title, lists
 * the loaded plugins sorted by display name and flags an unconfirmed e-mail. It also subscribes to
 * the language-change message that the base class sends, so the plugin list is rebuilt whenever
 * the language is toggled. Deactivating the license deletes the license file that LicenseViewModel
 * writes on activation and then closes the application.
 */
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using ZalsaZa.PluginInterface;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Networking;
using JalsaNix.Styles.Helpers;
using JalsaNix.ViewModels.Messages;

namespace JalsaNix.ViewModels
{
    public class AboutViewModel : ApplicationViewModelBase
    {
        #region "Properties"

        private string _licenseMail;
        public string LicenseMail
        {
            get { return _licenseMail; }
            set
            {
                _licenseMail = value;
                RaisePropertyChanged("LicenseMail");
            }
        }

        private string _title;
        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                RaisePropertyChanged("Title");
            }
        }

        private string _runningMode;
        public string RunningMode
        {
            get { return _runningMode; }
            set
            {
                _runningMode = value;
                RaisePropertyChanged("RunningMode");
            }
        }


        /// <summary>
        /// Each refresh assigns a new collection rather than editing this one, so the setter's
        /// change notice is what makes the view rebind.
        /// </summary>
        private ObservableCollection<PluginMetadata> _plugins;
        public ObservableCollection<PluginMetadata> Plugins
        {
            get { return _plugins; }
            set
            {
                _plugins = value;
                RaisePropertyChanged("Plugins");
            }
        }

        /// <summary>
        /// Set in init from the license manager's additional info; true only when it equals the
        /// e-mail-not-confirmed value.
        /// </summary>
        private bool _IsEmailNotConfirmed;
        public bool IsEmailNotConfirmed
        {
            get { return _IsEmailNotConfirmed; }
            set
            {
                _IsEmailNotConfirmed = value;
                RaisePropertyChanged("IsEmailNotConfirmed");
            }
        }

        #endregion

        #region "Commands"

        public RelayCommand<string> OpenWebsiteCommand { get; set; }
        public RelayCommand DeactivateLicenseCommand { get; set; }
        public RelayCommand OpenFacebookPageCommand { get; set; }
        public RelayCommand MailCommand { get; set; }

        #endregion

        #region "Constructors"

        public AboutViewModel()
        {
            OpenWebsiteCommand = new RelayCommand<string>(openWebsiteCommandExecute);
            DeactivateLicenseCommand = new RelayCommand(deactivateLicenseCommandExecute);
            // The page and mail links are passed straight to Process.Start, so the system's
            // registered handler opens them.
            OpenFacebookPageCommand = new RelayCommand(() => { Process.Start(Metadata.Instance.UrlFacebook); });
            MailCommand = new RelayCommand(() => { Process.Start("mailto:support@flightlogger.example"); });

            init();
        }

        #endregion

        #region "Command Execute Methods"

        private void deactivateLicenseCommandExecute()
        {
            // Any answer other than Yes leaves the license file untouched.
            if (ShowMessageBox(SmartTranslator.Get("DeactivateLicenseQuestion"), SmartTranslator.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }

            var config = LoggerConfiguration.GetConfiguration();
            string license_file = config.LicenseFilename;
            // A missing file is not an error: the steps after still run, so the user is still told
            // to restart and the application still shuts down.
            if (File.Exists(license_file))
            {
                File.Delete(license_file);
            }

            // Message the user that license has been removed
            ShowMessageBox(SmartTranslator.Get("RestartFsxLogger"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
            // Runs only after the notice is dismissed, because ShowMessageBox waits on a modal
            // dialog.
            Application.Current.Shutdown();
        }

        private void openWebsiteCommandExecute(string obj)
        {
            // Null or empty parameters are ignored; any other value is passed to Process.Start as
            // given.
            if (string.IsNullOrEmpty(obj))
            {
                return;
            }

            Process.Start(obj);
        }

        public override void init()
        {
            // After this registration, each language toggle sent by ApplicationViewModelBase calls
            // changeLanguageMessage on this instance.
            Messenger.Default.Register<ChangeLanguageMessage>(this, changeLanguageMessage);

            var config = LoggerConfiguration.GetConfiguration();
            LicenseMail = config.LicenseMail;

            RunningMode = GetClientType();
            // Example: a license title T on a packaged install gives "T - Windows 10 UWP";
            // otherwise the suffix is "Old Desktop".
            Title = string.Format("{0} - {1}", LicenseManager.GetTitle(TitleStyles.StandardWithPlugins), RunningMode);

            // Copied into a new collection sorted by DisplayName, using the current culture's
            // string ordering.
            Plugins = new ObservableCollection<PluginMetadata>(PluginsHelper.PluginEngine.Plugins.OrderBy(p => p.DisplayName));

            IsEmailNotConfirmed = LicenseManager.AdditionalInfo.Equals(AdditionalInfos.EmailNotConfirmed);
        }

        private void changeLanguageMessage(ChangeLanguageMessage obj)
        {
            // Rebuilds the same sorted list as init, so the order follows each plugin's
            // DisplayName as read at the moment of the language change.
            Plugins = new ObservableCollection<PluginMetadata>(PluginsHelper.PluginEngine.Plugins.OrderBy(p => p.DisplayName));
        }

        #endregion
    }
}
