/*
 * Drives the main window: at construction it loads the configuration, builds the commands,
 * resolves the simulator connector and wires its events before loading the flight lists. While a
 * log runs, each position event from the connector appends one semicolon-separated row to the
 * clear log file, and can also send a live trace to the web API. Stopping the log packs that file
 * with the KML and photos into a zip archive, which may then be uploaded and mailed. Events raised
 * on the connector's timer threads reach the window's properties only through onUI. The
 * LoggerStarted flag gates every step of this cycle.
 */
using GalaSoft.MvvmLight.Command;
using Ionic.Zip;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Threading.Tasks;
using System.Timers;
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

        /// <summary>
        /// Read once in the constructor and used by nearly every path below, so it must be set
        /// before the command predicates and init run.
        /// </summary>
        public LoggerConfiguration Configuration { get; private set; }

        /// <summary>
        /// Filled with the plug-in entries by InitPlugins; the view reads its menus through it.
        /// </summary>
        public DynamicMenuOrganizer MenuOrganizer { get; private set; }

        /// <summary>
        /// Set by init when the SimConnect library cannot be loaded; Connector then stays null.
        /// </summary>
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
        /// <summary>
        /// The central state of the logging cycle: startLogger sets it true, stopLogger sets it
        /// false, and the event handlers check it before they write anything.
        /// </summary>
        public bool LoggerStarted
        {
            get { return _loggerStarted; }
            set
            {
                _loggerStarted = value;
                RaisePropertyChanged("LoggerStarted");
                // Both commands' CanExecute predicates read this flag, so the buttons are
                // re-evaluated together whenever it changes.
                StartLoggerCommand.RaiseCanExecuteChanged();
                StopLoggerCommand.RaiseCanExecuteChanged();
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

        private int _rowsLogged;
        /// <summary>
        /// Reset to 0 when a log starts and incremented on the UI thread once for each row written
        /// to the log file.
        /// </summary>
        public int RowsLogged
        {
            get { return _rowsLogged; }
            set
            {
                _rowsLogged = value;
                RaisePropertyChanged("RowsLogged");
            }
        }

        private bool _isConnected;
        public bool IsConnected
        {
            get { return _isConnected; }
            set
            {
                _isConnected = value;
                RaisePropertyChanged("IsConnected");
            }
        }

        private int _photosCount;
        /// <summary>
        /// Follows PhotosRepository.PhotosCount through the PhotoAdded event and returns to 0 when
        /// a log starts.
        /// </summary>
        public int PhotosCount
        {
            get { return _photosCount; }
            set
            {
                _photosCount = value;
                RaisePropertyChanged("PhotosCount");
            }
        }

        private string _statusText;
        public string StatusText
        {
            get { return _statusText; }
            set
            {
                _statusText = value;
                RaisePropertyChanged("StatusText");
            }
        }

        private ObservableCollection<FlightIdenDto> _flightIdens = new ObservableCollection<FlightIdenDto>();
        /// <summary>
        /// Replaced as a whole by loadFlightIdens rather than edited item by item.
        /// </summary>
        public ObservableCollection<FlightIdenDto> FlightIdens
        {
            get { return _flightIdens; }
            set
            {
                _flightIdens = value;
                RaisePropertyChanged("FlightIdens");
            }
        }

        /// <summary>
        /// Its name is the uploaded flight's number, and its ping the position timer.
        /// </summary>
        private FlightIdenDto _selectedFlightIden;
        public FlightIdenDto SelectedFlightIden
        {
            get { return _selectedFlightIden; }
            set
            {
                _selectedFlightIden = value;
                RaisePropertyChanged("SelectedFlightIden");
            }
        }

        private ObservableCollection<LocalFlight> _localFlights = new ObservableCollection<LocalFlight>();
        public ObservableCollection<LocalFlight> LocalFlights
        {
            get { return _localFlights; }
            set
            {
                _localFlights = value;
                RaisePropertyChanged("LocalFlights");
            }
        }

        private LocalFlight _selectedLocalFlight;
        public LocalFlight SelectedLocalFlight
        {
            get { return _selectedLocalFlight; }
            set
            {
                _selectedLocalFlight = value;
                RaisePropertyChanged("SelectedLocalFlight");
                // Each change of selection opens the archive and extracts its images into memory
                // on the calling thread; a null selection gives an empty list.
                LocalImages = new ObservableCollection<LocalImage>(readImages(value));
                // Deletion needs a selected flight, so the button must be re-evaluated on every
                // change of selection.
                DeleteFlightCommand.RaiseCanExecuteChanged();
            }
        }

        private ObservableCollection<LocalImage> _localImages = new ObservableCollection<LocalImage>();
        public ObservableCollection<LocalImage> LocalImages
        {
            get { return _localImages; }
            set
            {
                _localImages = value;
                RaisePropertyChanged("LocalImages");
            }
        }

        /// <summary>
        /// The values offered for FlightRule.
        /// </summary>
        public string[] FlightRules { get; } = new[] { "VFR", "IFR" };

        /// <summary>
        /// Saved in the configuration; the plug-ins are told the old and the new rule.
        /// </summary>
        public string FlightRule
        {
            get { return Configuration.FlightRule; }
            set
            {
                string old = Configuration.FlightRule;
                // Leaving here when the value is unchanged skips the save and keeps plug-ins from
                // receiving an event where the old and new rule are the same.
                if (old == value)
                {
                    return;
                }
                Configuration.FlightRule = value;
                // The rule is saved before the plug-ins are told, so a plug-in that reads the
                // configuration sees the new value.
                LoggerConfiguration.SaveConfiguration();
                RaisePropertyChanged("FlightRule");
                PluginEvent.RaiseFlightRuleChanged(this, new FlightRuleChangedEventArgs { Old = old, New = value });
            }
        }

        #endregion

        #region "Commands"

        /// <summary>
        /// Created in the constructor; the setters are public, but the view binds to these
        /// instances.
        /// </summary>
        public RelayCommand StartLoggerCommand { get; set; }
        public RelayCommand StopLoggerCommand { get; set; }
        public RelayCommand DeleteFlightCommand { get; set; }
        public RelayCommand OpenPicturesFolderCommand { get; set; }

        /// <summary>
        /// These take the DynamicMenuItem that raised them as their parameter, and most of them
        /// ignore it.
        /// </summary>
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

        /// <summary>
        /// Configuration is loaded first because the command predicates and init read it, and init
        /// runs last, once every command exists.
        /// </summary>
        public MainViewModel() : base()
        {
            Configuration = LoggerConfiguration.GetConfiguration();

            // Disabled while a log runs and while there is no connector, for example when the
            // SimConnect library failed to load.
            StartLoggerCommand = new RelayCommand(() => startLogger(), () => !LoggerStarted && Connector != null);
            // CanStopLog can keep a running log from being stopped by hand.
            StopLoggerCommand = new RelayCommand(stopLogger, () => LoggerStarted && Configuration.CanStopLog);
            DeleteFlightCommand = new RelayCommand(deleteFlightCommandExecute, () => SelectedLocalFlight != null);
            OpenPicturesFolderCommand = new RelayCommand(openPicturesFolderCommandExecute);
            InstallPluginCommand = new RelayCommand<DynamicMenuItem>(installPluginCommandExecute);
            ConfigureContestCommand = new RelayCommand<DynamicMenuItem>(m => new ConfigureContestWindow().ShowDialog());
            CheckTimerCommand = new RelayCommand<DynamicMenuItem>(checkTimerCommandExecute);
            // Closes the first open MainWindow; if none is open, nothing happens.
            ExitCommand = new RelayCommand<DynamicMenuItem>(m => Application.Current.Windows.OfType<MainWindow>().FirstOrDefault()?.Close());
            OpenFlightsFolderCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Configuration.Folder));
            OpenPluginsFolderCommand = new RelayCommand<DynamicMenuItem>(openPluginsFolderCommandExecute);
            // UrlRoster is a format string that receives the customer's ID as its first argument.
            OpenRosterCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(string.Format(Metadata.Instance.UrlRoster, Configuration.IDCustomer)));
            SettingsCommand = new RelayCommand<DynamicMenuItem>(m => new SettingsWindow().ShowDialog());
            OpenWebsiteCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlWebsite));
            OpenFacebookPageCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlFacebook));
            // Nothing the program holds tells the newest version, so the website, which does, is opened.
            CheckUpdatesCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.UrlWebsite));
            OpenSimConnectInfoCommand = new RelayCommand<DynamicMenuItem>(m => Process.Start(Metadata.Instance.SimConnectUrlInfo));
            AboutCommand = new RelayCommand<DynamicMenuItem>(m => new AboutWindow().ShowDialog());
            // Enabled only for a menu item that says it supports settings; if no plug-in instance
            // matches the item, nothing happens.
            PluginSettingsCommand = new RelayCommand<DynamicMenuItem>(m => findPlugin(m)?.ShowSettings(), m => m != null && m.SupportsSettings);

            // Receives this view model so its menu items can be bound to the commands above.
            MenuOrganizer = new DynamicMenuOrganizer(this);

            init();
        }

        #endregion

        #region "Command Execute Methods"

        private void installPluginCommandExecute(DynamicMenuItem menu)
        {
            // The three-state result lets a cancelled choice end with no message at all.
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
            // Asks the server for the customer's state with the configured licence mail, apart
            // from the start-up check in LicenseManager.
            PingFromCustomerResponse response = await ApiClient.PingFromCustomerAsync(new PingFromCustomerRequest
            {
                EMail = Configuration.LicenseMail,
                SoftwareVersion = LicenseManager.SoftwareVersion
            });

            if (response == null)
            {
                ShowMessageBox(SmartTranslator.Get("ErrorDuringContactToServer"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The translated text receives the server's timestamp, a translated yes or no for
            // Success, and the additional info, in that order.
            string message = string.Format(SmartTranslator.Get("CheckTimerMessage"), response.Timestamp, SmartTranslator.Get(response.Success ? "YesTitle" : "NoTitle"), response.AdditionalInfo);
            ShowMessageBox(message, SmartTranslator.Get("ResponseFromServer"), MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void openPluginsFolderCommandExecute(DynamicMenuItem menu)
        {
            // Creates the folder if it does not exist yet, so Explorer has a folder to open.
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
            // Without a plug-in engine no entries are added and the title stays in its plain form.
            if (PluginsHelper.PluginEngine == null)
            {
                return;
            }

            foreach (PluginMetadata plugin in PluginsHelper.PluginEngine.PluginsWithUI)
            {
                // Set on the metadata too, so HasPlugins counts the plug-in under "Plugins".
                plugin.ParentMenu = DynamicMenuOrganizer.IsValidParentMenu(plugin.ParentMenu) ? plugin.ParentMenu : "Plugins";
                // Each entry runs executePluginCommandExecute; the empty string is passed as the
                // item's second constructor argument.
                DynamicMenuItem menu = new DynamicMenuItem(plugin, string.Empty, executePluginCommandExecute)
                {
                    ParentMenu = plugin.ParentMenu
                };
                // The item is its own command parameter, so the handler receives it and can find
                // the plug-in through its Metadata.
                menu.CommandParameter = menu;
                MenuOrganizer.Add(menu);
            }

            // The title is rebuilt so it shows the number of loaded plug-ins.
            Title = LicenseManager.GetTitle(TitleStyles.StandardWithPlugins);
            RaisePropertyChanged("MenuOrganizer");
            // The view re-reads the organizer and HasPlugins because the entries were added after
            // binding.
            RaisePropertyChanged("HasPlugins");
        }

        private BasePlugin findPlugin(DynamicMenuItem menu)
        {
            if (menu == null || PluginsHelper.PluginEngine == null)
            {
                return null;
            }
            // Returns the first instance whose metadata equals the item's metadata, or null if
            // none does.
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
                // The plug-in runs on the UI context; any exception it throws is tracked and
                // shown, not passed on.
                await plugin.ExecuteAsync(menu);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(ex.Message, SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                // Cleared even after a failure, so later assembly loads are not looked up in this
                // plug-in's folder.
                AssemblyDependencyResolver.RunningPlugin = null;
            }
        }

        #endregion


        #region "Logging"

        /// <summary>
        /// Static, so every instance shares it: appends coming from overlapping timer callbacks are
        /// serialized on the one log file.
        /// </summary>
        private static readonly object logLock = new object();
        /// <summary>
        /// While a log runs, repeats a notice to the simulator at the configured interval; it is
        /// started in startLogger and stopped in stopLogger.
        /// </summary>
        private Timer runningNotificationTimer;
        /// <summary>
        /// Runs after a disconnect until the connector reports that it is connected again.
        /// </summary>
        private Timer retryConnectionTimer;
        /// <summary>
        /// The aircraft's position when the log started; uploadFlightLog sends it with the end
        /// position.
        /// </summary>
        private FlightWaypoint startWaypoint;

        /// <summary>
        /// Joins the connector's events and the photo watchers to the logging; the connector's
        /// timers run from the start so an automatic start can see the aircraft move.
        /// </summary>
        private void initLogger()
        {
            // The photo events can arrive from a file watcher's thread, so the count and the
            // status are changed through onUI.
            Configuration.PhotoAdded += (s, e) => onUI(() => PhotosCount = PhotosRepository.PhotosCount);
            Configuration.MaximumPhotosReached += (s, e) => onUI(() => StatusText = string.Format("{0}: {1}", SmartTranslator.Get("PhotosFolder"), Metadata.Instance.PhotosLimit));

            // AutoReset makes each timer fire again after every interval until Stop is called.
            runningNotificationTimer = new Timer { AutoReset = true };
            runningNotificationTimer.Elapsed += (s, e) => Connector.SendMessage(SmartTranslator.Get("LoggingNotification"), 10);

            retryConnectionTimer = new Timer { AutoReset = true };
            retryConnectionTimer.Elapsed += retryConnectionTimer_Elapsed;

            // Both timers are created before this check, so they exist even when no simulator
            // library was loaded.
            if (Connector == null)
            {
                return;
            }

            Connector.NewAircraftPositionAvailable += Connector_NewAircraftPositionAvailable;
            Connector.NewDataAvailable += Connector_NewDataAvailable;
            Connector.TakeOffStart += Connector_TakeOffStart;
            Connector.LandingStart += Connector_LandingStart;
            Connector.LandingFinish += Connector_LandingFinish;
            Connector.Disconnected += Connector_Disconnected;

            // Seeds the connection state and the status text, which distinguishes automatic start,
            // manual start and no simulator.
            IsConnected = Connector.IsConnected;
            StatusText = SmartTranslator.Get(IsConnected ? (Configuration.AutomaticStart ? "WaitingAutomaticStart" : "WaitingManualStart") : "NoSimulatorFound");
            // Started here so the position and data events can drive an automatic start before any
            // log exists.
            Connector.StartTimer();
        }

        /// <summary>
        /// Starts a new log; false when no simulator is connected.
        /// </summary>
        private bool startLogger()
        {
            // A second start is treated as a success, so an automatic start that races a manual
            // one does no harm.
            if (LoggerStarted)
            {
                return true;
            }
            if (Connector == null || !Connector.IsConnected)
            {
                ShowMessageBox(SmartTranslator.Get("NoSimulatorFound"), SmartTranslator.Get("Warning"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return false;
            }

            try
            {
                // Overwrites any previous log with the header; its 18 column names must stay in
                // the order of the row built in Connector_NewAircraftPositionAvailable.
                File.WriteAllText(Configuration.ClearLogFilename, "Time;AircraftName;Simulator;FlightRule;Latitude;Longitude;Altitude;AltitudeAboveGround;Heading;AirspeedIndicated;AirspeedTrue;GroundVelocity;VerticalSpeed;Banking;FlapsPercent;GearExtendedPercent;OnGround;FuelTotalQuantityWeight" + Environment.NewLine);
                RowsLogged = 0;
                // The photo repository is emptied so the new archive only gets photos taken during
                // this flight.
                PhotosRepository.ClearPhotos();
                PhotosCount = 0;
                startWaypoint = new FlightWaypoint { Time = DateTime.Now, Latitude = Connector.Latitude, Longitude = Connector.Longitude, Description = Connector.AircraftName };

                // Measured in milliseconds, as uploadFlightLog divides it by 1000: a flight iden
                // with SecondsPingTrace 5 gives 5000, and 0 or no iden keeps the configured value.
                Connector.TimerAircraftPosition = SelectedFlightIden != null && SelectedFlightIden.SecondsPingTrace > 0
                    ? SelectedFlightIden.SecondsPingTrace * 1000d : Configuration.TimerAircraftPosition;
                // Restarted so the new position interval takes effect.
                Connector.StartTimer();
                // The photo folder watchers only raise events while a log runs.
                Configuration.Watchers.ForEach(w => w.EnableRaisingEvents = true);
                if (Configuration.LoggerRunningNotification && Configuration.LoggerRunningInterval > 0)
                {
                    // Configured in seconds: an interval of 60 becomes 60000 ms.
                    runningNotificationTimer.Interval = Configuration.LoggerRunningInterval * 1000d;
                    runningNotificationTimer.Start();
                }

                LoggerStarted = true;
                StatusText = SmartTranslator.Get("StartRecordingFlight");
                // Warned once the log runs, so a read tick during the dialog starts no second log.
                if (SelectedFlightIden == null)
                {
                    ShowMessageBox(SmartTranslator.Get("MissingFlightIden"), SmartTranslator.Get("Warning"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
                // Plug-ins learn about the start only once the log is running, after the warning
                // about a missing flight iden.
                PluginEvent.RaiseFlightLogRecordStarted(this);
                if (Configuration.VoiceNotification)
                {
                    // Not awaited, so the speech does not delay the start.
                    SpeechHelper.TellAsync(SmartTranslator.Get("SpeechStartRecordingFlight"));
                }
                TelemetryHelper.TrackEvent("Flight log started.", "Simulator", Configuration.SimulatorEngine);
                return true;
            }
            catch (Exception ex)
            {
                // Any failure is tracked and shown, and the method returns false.
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(ex.Message, SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
        }

        /// <summary>
        /// Ends the log and makes the flight package: KML, archive, upload, mail.
        /// </summary>
        private async void stopLogger()
        {
            // Lets the automatic stop and the command call this without checking first.
            if (!LoggerStarted)
            {
                return;
            }

            // Stopping the timer and clearing LoggerStarted first keeps further rows out of the
            // log file while it is being archived.
            Connector.StopTimer();
            runningNotificationTimer.Stop();
            Configuration.Watchers.ForEach(w => w.EnableRaisingEvents = false);
            LoggerStarted = false;
            StatusText = SmartTranslator.Get("StopRecordingFlight");
            if (Configuration.VoiceNotification)
            {
                SpeechHelper.TellAsync(SmartTranslator.Get("SpeechStopRecordingFlight"));
            }

            // The end position is taken before any file work, when the connector still holds the
            // aircraft's last values.
            var endWaypoint = new FlightWaypoint { Time = DateTime.Now, Latitude = Connector.Latitude, Longitude = Connector.Longitude, Description = Connector.AircraftName };
            // ZipLogFilename receives the stop time, formatted to the second, as its first
            // argument.
            string zipName = string.Format(Configuration.ZipLogFilename, DateTime.Now.ToString("yyyyMMdd_HHmmss"));
            string zipFilename = Path.Combine(Configuration.Folder, zipName);

            try
            {
                List<string> files = new List<string> { Configuration.ClearLogFilename };
                // Because of the short circuit, the KML is only generated when it is wanted, and
                // it is added only if generation reports success.
                if (Configuration.IncludeKml && KmlGenerator.CreateFromFile(Configuration.LicenseMail, zipName, Configuration.ClearLogFilename))
                {
                    files.Add(Configuration.KmlFilename);
                }
                if (PhotosRepository.PhotosCount > 0)
                {
                    files.AddRange(PhotosRepository.Photos);
                }
                // Plug-ins can change the list before it is packed.
                PluginEvent.RaiseFlightLogFileGenerating(this, files);

                using (ZipFile zip = new ZipFile())
                {
                    if (Configuration.InContest)
                    {
                        // Only contest archives are encrypted; readImages uses the same password
                        // to open them again.
                        zip.Password = Configuration.Password;
                    }
                    // Files that do not exist are dropped, paths that repeat are added once, and
                    // every file goes to the archive's root under its own name.
                    foreach (string file in files.Where(File.Exists).Distinct())
                    {
                        zip.AddFile(file, string.Empty);
                    }
                    zip.Save(zipFilename);
                }
                // Reloaded so the new archive appears in the list of local flights.
                loadLocalFlights();
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(ex.Message, SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The archive stays on disk, but it is neither uploaded nor mailed when it exceeds the
            // limit.
            if (new FileInfo(zipFilename).Length > Metadata.Instance.MaxPackageSize)
            {
                // Integer division turns bytes into whole megabytes: a limit of 5242880 bytes
                // reads "5Mb".
                string size = string.Format("{0}Mb", Metadata.Instance.MaxPackageSize / 1024 / 1024);
                ShowMessageBox(string.Format(SmartTranslator.Get("MaxPackageSizeExceeded"), size), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The upload finishes before the mail starts; the mail is only sent for a contest with
            // both a recipient and a mail server set.
            if (Configuration.VirtualAirlineLogRecord)
            {
                await uploadFlightLog(zipName, zipFilename, endWaypoint);
            }

            if (Configuration.InContest && !string.IsNullOrEmpty(Configuration.SendTo) && !string.IsNullOrEmpty(Configuration.MailServer))
            {
                await mailFlightLog(zipFilename);
            }
        }

        private async Task uploadFlightLog(string zipName, string zipFilename, FlightWaypoint endWaypoint)
        {
            int simulatorCode;
            // A numeric simulator string is looked up in the resources under "_" followed by the
            // number, for example "7" becomes "_7"; otherwise the code stays 0, the raw string is
            // the key, and the raw string is also the fallback name.
            bool isCode = int.TryParse(Connector.Simulator, out simulatorCode);
            SaveFlightLogRequest request = new SaveFlightLogRequest
            {
                LicenseMail = Configuration.LicenseMail,
                ContestID = Configuration.ContestID,
                IDFlightSimulator = simulatorCode,
                FlightSimulatorName = SimulatorsCodes.ResourceManager.GetString(isCode ? "_" + simulatorCode : Connector.Simulator) ?? Connector.Simulator,
                FlightRule = Configuration.FlightRule,
                StartWaypoint = startWaypoint,
                EndWaypoint = endWaypoint,
                FlightNumber = SelectedFlightIden != null ? SelectedFlightIden.Name : null,
                Filename = zipName,
                SimEngine = Configuration.SimulatorEngine,
                BinaryData = File.ReadAllBytes(zipFilename),
                TimerAircraftPosition = Connector.TimerAircraftPosition / 1000
            };

            // The flags and the status text frame the call so the view can show the upload in
            // progress.
            UploadingFile = true;
            StatusText = SmartTranslator.Get("UploadingFly");
            SaveFlightLogResponse response = await ApiClient.ScalableSaveFlightLogAsync(request);
            UploadingFile = false;
            StatusText = string.Empty;

            // A null response means the server did not answer; otherwise the server's own error
            // text is shown.
            if (response != null && response.Result)
            {
                new FlightUploadedWindow(request, response).ShowDialog();
            }
            else
            {
                string error = response != null ? response.Error : SmartTranslator.Get("ErrorDuringContactToServer");
                ShowMessageBox(string.Format(SmartTranslator.Get("ErrorUploadingFlightLog"), error), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async Task mailFlightLog(string zipFilename)
        {
            // Checked first so a missing connection gets its own message instead of an SMTP error.
            if (!InternetConnectionManager.Check())
            {
                ShowMessageBox(SmartTranslator.Get("MissingInternetDuringContest"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            SendingMail = true;
            StatusText = SmartTranslator.Get("SendingMail");
            try
            {
                // Disposing the message also releases the attachment's handle on the archive.
                using (MailMessage mail = new MailMessage(Configuration.MailFrom, Configuration.SendTo))
                using (SmtpClient smtp = new SmtpClient(Configuration.MailServer))
                {
                    mail.Subject = string.Format("{0} - {1}", Configuration.EventName, Configuration.CrewName);
                    mail.Body = string.Format("{0} - {1}", SmartTranslator.Get("FlightLogReceveid"), Path.GetFileName(zipFilename));
                    mail.Attachments.Add(new Attachment(zipFilename));
                    await smtp.SendMailAsync(mail);
                }
                ShowMessageBox(SmartTranslator.Get("MailSuccessfullySent"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(string.Format(SmartTranslator.Get("ErrorSendingMail"), ex.Message), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                // Reset whether the mail was sent or failed.
                SendingMail = false;
                StatusText = string.Empty;
            }
        }

        /// <summary>
        /// One row of the log for each position, and the live trace unless the flight is hidden.
        /// </summary>
        private async void Connector_NewAircraftPositionAvailable(object sender, AircraftPositionEventArgs e)
        {
            // The connector's timers keep firing between logs, so positions that arrive while no
            // log runs are ignored.
            if (!LoggerStarted)
            {
                return;
            }

            try
            {
                IManager c = Connector;
                // The fields follow the header's order; the invariant culture writes '.' as the
                // decimal separator, so a comma-decimal culture cannot clash with the ';'
                // separators, and the on-ground flag is written as True or False.
                string row = string.Join(";", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), c.AircraftName, c.Simulator, Configuration.FlightRule,
                    e.Latitude.FromDoubleToInternationalString(), e.Longitude.FromDoubleToInternationalString(), c.Altitude.FromDoubleToInternationalString(),
                    c.AltitudeAboveGround.FromDoubleToInternationalString(), c.Heading.FromDoubleToInternationalString(), c.AirspeedIndicated.FromDoubleToInternationalString(),
                    c.AirspeedTrue.FromDoubleToInternationalString(), c.GroundVelocity.FromDoubleToInternationalString(), c.VerticalSpeed.FromDoubleToInternationalString(),
                    c.Banking.FromDoubleToInternationalString(), c.FlapsPercent.FromDoubleToInternationalString(), c.GearExtendedPercent.FromDoubleToInternationalString(),
                    c.IsAircraftOnGround, c.FuelTotalQuantityWeight.FromDoubleToInternationalString());
                // Callbacks from the timer can overlap, and the lock keeps their rows from
                // interleaving in the file.
                lock (logLock)
                {
                    File.AppendAllText(Configuration.ClearLogFilename, row + Environment.NewLine);
                }
                // The counter is bound to the view, so it is incremented on the UI thread.
                onUI(() => RowsLogged++);

                if (!Configuration.HiddenFly)
                {
                    // The trace is sent after the row is written, so a failed trace is only
                    // tracked and does not lose the row.
                    await ApiClient.TraceFlightLogAdvancedAsync(new FlightLogTraceRequest(c, Configuration.IDCustomer));
                }
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
            }
        }

        private void Connector_NewDataAvailable(object sender, DataAvailableEventArgs e)
        {
            // The whole check runs on the UI thread because startLogger changes bound properties
            // and can show message boxes.
            onUI(() =>
            {
                IsConnected = true;
                // An automatic start needs a ground speed strictly above the minimum: with a
                // minimum of 30, a speed of 35 starts the log and a speed of 30 does not.
                if (!LoggerStarted && Configuration.AutomaticStart && Connector.GroundVelocity > Configuration.AutomaticStartMinimumSpeed)
                {
                    startLogger();
                }
            });
        }

        private async void Connector_TakeOffStart(object sender, TakeOffEventArgs e)
        {
            // Plug-ins are only asked while a log runs; a refusal is reported, and the log
            // continues.
            if (LoggerStarted && !await askPlugins(p => p.CheckForTakeOffAsync(e)))
            {
                reportRefusal("TakeOffStart");
            }
        }

        private async void Connector_LandingStart(object sender, LandingEventArgs e)
        {
            if (LoggerStarted && !await askPlugins(p => p.CheckForLandingAsync(e)))
            {
                reportRefusal("LandingStart");
            }
        }

        private void Connector_LandingFinish(object sender, LandingEventArgs e)
        {
            // Marshalled because stopLogger changes bound properties and shows dialogs.
            if (Configuration.AutomaticStop)
            {
                onUI(stopLogger);
            }
        }

        private void Connector_Disconnected(object sender, EventArgs e)
        {
            onUI(() =>
            {
                IsConnected = false;
                StatusText = SmartTranslator.Get("VerifySimulatorStarted");
                // The Enabled check keeps repeated disconnect events from restarting a timer that
                // is already running; the configured value is used as the interval in
                // milliseconds.
                if (Configuration.TimerRetryConnection > 0 && !retryConnectionTimer.Enabled)
                {
                    retryConnectionTimer.Interval = Configuration.TimerRetryConnection;
                    retryConnectionTimer.Start();
                }
            });
        }

        private void retryConnectionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Once connected the timer stops; until then each tick tries to connect again.
            if (Connector.IsConnected)
            {
                retryConnectionTimer.Stop();
                onUI(() => { IsConnected = true; StatusText = string.Empty; });
                return;
            }
            Connector.Connect();
        }

        /// <summary>
        /// True unless a plug-in refuses.
        /// </summary>
        private static async Task<bool> askPlugins(Func<BasePlugin, Task<bool>> check)
        {
            if (PluginsHelper.PluginEngine == null)
            {
                return true;
            }
            // A snapshot of the instances is taken; the plug-ins are asked one at a time, and the
            // first refusal ends the loop without asking the rest.
            foreach (BasePlugin plugin in PluginsHelper.PluginEngine.PluginInstances.ToList())
            {
                if (!await check(plugin))
                {
                    return false;
                }
            }
            return true;
        }

        private void reportRefusal(string phase)
        {
            // For example "LandingStart: " followed by the translated word for Warning; the same
            // text goes to the simulator and to the status bar.
            string text = string.Format("{0}: {1}", phase, SmartTranslator.Get("Warning"));
            Connector.SendMessage(text, 10);
            onUI(() => StatusText = text);
        }

        /// <summary>
        /// The connector's events come from its timers' threads; the window is changed on its own.
        /// </summary>
        private static void onUI(Action action)
        {
            // BeginInvoke queues the action and returns at once, so the caller does not wait for
            // it; queued actions run in the order they were queued.
            Application.Current.Dispatcher.BeginInvoke(action);
        }

        #endregion

        #region "Flights"

        /// <summary>
        /// Compared against lower-cased extensions, so ".JPG" counts as an image.
        /// </summary>
        private static readonly string[] imageExtensions = new[] { ".jpg", ".jpeg", ".png", ".bmp", ".gif" };

        /// <summary>
        /// The customer's flight identifications, from the web API.
        /// </summary>
        private async void loadFlightIdens()
        {
            // The earlier status text is restored after the download, whatever the result.
            string status = StatusText;
            StatusText = SmartTranslator.Get("FillingFlightIdens");
            List<FlightIdenDto> idens = await ApiClient.GetFlightIdensForCustomerAsync(Configuration.LicenseMail);
            StatusText = status;
            // A null list means the download failed; the current identifications are kept.
            if (idens == null)
            {
                ShowMessageBox(SmartTranslator.Get("DownloadFailedFlightIdens"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            FlightIdens = new ObservableCollection<FlightIdenDto>(idens);
        }

        /// <summary>
        /// The flight archives of the flights folder, newest first, with the images they hold.
        /// </summary>
        private void loadLocalFlights()
        {
            try
            {
                // Newest first by last write time; a missing folder or an unreadable archive
                // leaves the previous list in place, because the assignment below is skipped.
                var flights = new DirectoryInfo(Configuration.Folder).GetFiles("*.zip")
                    .OrderByDescending(f => f.LastWriteTime)
                    .Select(f => new LocalFlight(f))
                    .ToList();
                foreach (LocalFlight flight in flights)
                {
                    using (ZipFile zip = ZipFile.Read(flight.FileInfo.FullName))
                    {
                        // Images are counted by file extension; HasPhotos decides later whether
                        // readImages opens the archive at all.
                        flight.PhotosCount = zip.Entries.Count(isImage);
                        flight.HasPhotos = flight.PhotosCount > 0;
                    }
                }
                LocalFlights = new ObservableCollection<LocalFlight>(flights);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
            }
        }

        private static bool isImage(ZipEntry entry)
        {
            return imageExtensions.Contains(Path.GetExtension(entry.FileName).ToLowerInvariant());
        }

        private IEnumerable<LocalImage> readImages(LocalFlight flight)
        {
            List<LocalImage> images = new List<LocalImage>();
            // A null flight or one without photos gives an empty list without touching the file.
            if (flight == null || !flight.HasPhotos)
            {
                return images;
            }
            try
            {
                using (ZipFile zip = ZipFile.Read(flight.FileInfo.FullName))
                {
                    foreach (ZipEntry entry in zip.Entries.Where(isImage))
                    {
                        using (MemoryStream content = new MemoryStream())
                        {
                            // Contest archives are protected with the configured password.
                            if (entry.UsesEncryption)
                            {
                                entry.ExtractWithPassword(content, Configuration.Password);
                            }
                            else
                            {
                                entry.Extract(content);
                            }
                            // The entry's file name inside the archive becomes the image's name.
                            images.Add(new LocalImage(content.ToArray()) { Name = entry.FileName });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // After a failure, the images extracted before it are still returned.
                TelemetryHelper.TrackException(ex);
            }
            return images;
        }

        private void deleteFlightCommandExecute()
        {
            // Only an explicit Yes deletes the flight.
            if (ShowMessageBox(SmartTranslator.Get("DeleteFlight") + ": " + SelectedLocalFlight.Name + "?", SmartTranslator.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                return;
            }
            FileHelper.DeleteFile(SelectedLocalFlight.FileInfo);
            // Reloaded so the deleted archive leaves the list.
            loadLocalFlights();
        }

        private void openPicturesFolderCommandExecute()
        {
            // PhotosFolder can hold several folders separated by '|'; empty parts are skipped and
            // the first existing folder opens, so with "A|B" where only B exists, B opens. A null
            // setting behaves like an empty one.
            string folder = (Configuration.PhotosFolder ?? string.Empty).Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Directory.Exists);
            if (folder == null)
            {
                ShowMessageBox(SmartTranslator.Get("MissingPhotoFolder"), SmartTranslator.Get("Warning"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            Process.Start(folder);
        }

        #endregion

        /// <summary>
        /// Also the base class's initialization hook; the title starts without the plug-in count,
        /// which InitPlugins adds later.
        /// </summary>
        public override void init()
        {
            Title = LicenseManager.GetTitle(TitleStyles.Standard);

            try
            {
                // A load error is caught only for SimConnect engines; for any other engine the
                // exception leaves init.
                Connector = Factory.Get();
            }
            catch (Exception ex) when ((ex is FileNotFoundException || ex is FileLoadException || ex is BadImageFormatException)
                                       && Configuration.SimulatorEngine.StartsWith("SimConnect"))
            {
                // The SimConnect library is not installed; the main window offers to install it.
                TelemetryHelper.TrackException(ex);
                // With the flag set, Connector stays null and the start command stays disabled.
                MissingSimConnect = true;
            }

            // Runs after the connector has been decided, and also when it is null, so the timers
            // always exist.
            initLogger();
            // Not awaited, so the download runs while the local flights are loaded.
            loadFlightIdens();
            loadLocalFlights();
        }
    }
}
