using GalaSoft.MvvmLight.Command;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using FlightSimulatorManager.Services;
using ZalsaZa.PluginInterface;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Models;
using JalsaNix.Networking;
using JalsaNix.Simulators;
using JalsaNix.Styles.Helpers;

namespace JalsaNix.ViewModels
{
    /// <summary>
    /// View model of the main window: the simulator connector, the menus and the plug-ins.
    /// </summary>
    public class MainViewModel : ApplicationViewModelBase
    {
        #region "Properties"

        /// <summary>
        /// The simulator chosen in the configuration; null when its library is missing.
        /// </summary>
        public IManager Connector { get; private set; }

        public LoggerConfiguration Configuration { get; private set; }

        public DynamicMenuOrganizer MenuOrganizer { get; private set; }

        private bool _missingSimConnect;
        public bool MissingSimConnect
        {
            get { return _missingSimConnect; }
            set
            {
                _missingSimConnect = value;
                RaisePropertyChanged("MissingSimConnect");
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

        private bool _loggerStarted;
        public bool LoggerStarted
        {
            get { return _loggerStarted; }
            set
            {
                _loggerStarted = value;
                RaisePropertyChanged("LoggerStarted");
            }
        }

        private bool _sendingMail;
        public bool SendingMail
        {
            get { return _sendingMail; }
            set
            {
                _sendingMail = value;
                RaisePropertyChanged("SendingMail");
            }
        }

        private bool _uploadingFile;
        public bool UploadingFile
        {
            get { return _uploadingFile; }
            set
            {
                _uploadingFile = value;
                RaisePropertyChanged("UploadingFile");
            }
        }

        #endregion

        #region "Commands"

        public RelayCommand<DynamicMenuItem> InstallPluginCommand { get; set; }
        public RelayCommand<DynamicMenuItem> ConfigureContestCommand { get; set; }
        public RelayCommand<DynamicMenuItem> CheckTimerCommand { get; set; }
        public RelayCommand<DynamicMenuItem> ExitCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenFlightsFolderCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenPluginsFolderCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenRosterCommand { get; set; }
        public RelayCommand<DynamicMenuItem> SettingsCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenWebsiteCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenFacebookPageCommand { get; set; }
        public RelayCommand<DynamicMenuItem> CheckUpdatesCommand { get; set; }
        public RelayCommand<DynamicMenuItem> OpenSimConnectInfoCommand { get; set; }
        public RelayCommand<DynamicMenuItem> AboutCommand { get; set; }
        public RelayCommand<DynamicMenuItem> PluginSettingsCommand { get; set; }

        #endregion

        #region "Constructors"

        public MainViewModel() : base()
        {
            Configuration = LoggerConfiguration.GetConfiguration();

            InstallPluginCommand = new RelayCommand<DynamicMenuItem>(installPluginCommandExecute);
            ConfigureContestCommand = new RelayCommand<DynamicMenuItem>(m => new ConfigureContestWindow().ShowDialog());
            CheckTimerCommand = new RelayCommand<DynamicMenuItem>(checkTimerCommandExecute);
            ExitCommand = new RelayCommand<DynamicMenuItem>(m => Application.Current.Windows.OfType<MainWindow>().FirstOrDefault()?.Close());
            OpenFlightsFolderCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Configuration.Folder));
            OpenPluginsFolderCommand = new RelayCommand<DynamicMenuItem>(openPluginsFolderCommandExecute);
            OpenRosterCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(string.Format(Metadata.Instance.UrlRoster, Configuration.IDCustomer)));
            SettingsCommand = new RelayCommand<DynamicMenuItem>(m => new SettingsWindow().ShowDialog());
            OpenWebsiteCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlWebsite));
            OpenFacebookPageCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlFacebook));
            // Nothing the program holds tells the newest version, so the website, which does, is opened.
            CheckUpdatesCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlWebsite));
            OpenSimConnectInfoCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.SimConnectUrlInfo));
            AboutCommand = new RelayCommand<DynamicMenuItem>(m => new AboutWindow().ShowDialog());
            PluginSettingsCommand = new RelayCommand<DynamicMenuItem>(m => findPlugin(m)?.ShowSettings(), m => m != null && m.SupportsSettings);

            MenuOrganizer = new DynamicMenuOrganizer(this);

            init();
        }

        #endregion

        #region "Command Execute Methods"

        private void installPluginCommandExecute(DynamicMenuItem menu)
        {
            bool? result = PluginsHelper.InstallNewPlugin();
            // No result means the user cancelled the choice of the file.
            if (result == true)
            {
                ShowMessageBox(SmartTranslator.Get("PluginInstallationSuccess"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Information);
            }
            else if (result == false)
            {
                ShowMessageBox(SmartTranslator.Get("PluginInstallationFailed"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async void checkTimerCommandExecute(DynamicMenuItem menu)
        {
            PingFromCustomerResponse response = await ApiClient.PingFromCustomerAsync(new PingFromCustomerRequest
            {
                EMail = Configuration.LicenseMail,
                SoftwareVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            });

            if (response == null)
            {
                ShowMessageBox(SmartTranslator.Get("ErrorDuringContactToServer"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            string message = string.Format(SmartTranslator.Get("CheckTimerMessage"), response.Timestamp, SmartTranslator.Get(response.Success ? "YesTitle" : "NoTitle"), response.AdditionalInfo);
            ShowMessageBox(message, SmartTranslator.Get("ResponseFromServer"), MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void openPluginsFolderCommandExecute(DynamicMenuItem menu)
        {
            Directory.CreateDirectory(PluginsHelper.BaseDirectory);
            Process.Start(PluginsHelper.BaseDirectory);
        }

        #endregion

        #region "Plugins"

        /// <summary>
        /// One menu entry for each plug-in with a UI, under its own parent menu when that is one of
        /// the main window's, else under "Plugins".
        /// </summary>
        public void InitPlugins()
        {
            if (PluginsHelper.PluginEngine == null)
            {
                return;
            }

            foreach (PluginMetadata plugin in PluginsHelper.PluginEngine.PluginsWithUI)
            {
                DynamicMenuItem menu = new DynamicMenuItem(plugin, string.Empty, executePluginCommandExecute)
                {
                    ParentMenu = DynamicMenuOrganizer.IsValidParentMenu(plugin.ParentMenu) ? plugin.ParentMenu : "Plugins"
                };
                menu.CommandParameter = menu;
                MenuOrganizer.Add(menu);
            }

            Title = LicenseManager.GetTitle(TitleStyles.StandardWithPlugins);
            RaisePropertyChanged("MenuOrganizer");
            RaisePropertyChanged("HasPlugins");
        }

        private BasePlugin findPlugin(DynamicMenuItem menu)
        {
            if (menu == null || PluginsHelper.PluginEngine == null)
            {
                return null;
            }
            return PluginsHelper.PluginEngine.PluginInstances.FirstOrDefault(p => p.Metadata == menu.Metadata);
        }

        private async void executePluginCommandExecute(DynamicMenuItem menu)
        {
            BasePlugin plugin = findPlugin(menu);
            if (plugin == null)
            {
                return;
            }

            try
            {
                // Dependencies the plug-in loads while it runs are looked up in its own folder.
                AssemblyDependencyResolver.RunningPlugin = menu.Metadata;
                await plugin.ExecuteAsync(menu);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(ex.Message, SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                AssemblyDependencyResolver.RunningPlugin = null;
            }
        }

        #endregion

        public override void init()
        {
            Title = LicenseManager.GetTitle(TitleStyles.Standard);

            try
            {
                Connector = Factory.Get();
            }
            catch (Exception ex) when ((ex is FileNotFoundException || ex is FileLoadException || ex is BadImageFormatException)
                                       && Configuration.SimulatorEngine.StartsWith("SimConnect"))
            {
                // The SimConnect library is not installed; the main window offers to install it.
                TelemetryHelper.TrackException(ex);
                MissingSimConnect = true;
            }
        }
    }
}
