/*
 * Holds the logger's settings and file paths in one cached instance that GetConfiguration loads
 * from disk and SaveConfiguration writes back as XML. Loading first looks for a contest pointer
 * file whose text names a zip archive under StandardFolder. Failing that, it deserializes the
 * plain XML config, clears contest fields when no pointer exists, applies the position timer
 * floor, and builds folder watchers for photo capture. Path properties compute their value on
 * first read and cache it, and several members read the static instance rather than this, so
 * GetConfiguration must run first. Photo watchers feed PhotosRepository and report through
 * PhotoAdded and MaximumPhotosReached on the cached instance.
 */
using Ionic.Zip;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using JalsaNix.DomainModel;

namespace JalsaNix.Styles.Helpers
{
    /// <summary>
    /// Process-wide settings. GetConfiguration caches the single instance in a static field.
    /// Instances are also created by XmlSerializer, so the constructor defaults apply to any
    /// element missing from the file.
    /// </summary>
    public class LoggerConfiguration
    {
        /// <summary>
        /// The cached instance. It is null before the first GetConfiguration and again after
        /// ResetConfiguration, and the static members below read it without a null check.
        /// </summary>
        private static LoggerConfiguration configuration;
        /// <summary>
        /// Each path cache starts null and is filled on the first read of its property. Private
        /// fields are not written by XmlSerializer, so a deserialized instance recomputes every
        /// path.
        /// </summary>
        private string folder;
        private string folderConfig;
        private string kmlFilename;
        private string licenseFilename;
        private string clearLogFilename;
        private string zipLogFilename;
        private string currentContestConfigurationFilename;
        private string clearConfigurationFilename;
        private string zipConfigurationFilename;
        private string licenseMail;
        /// <summary>
        /// Zero doubles as "not read yet" for IDCustomer, so a real customer id of 0 cannot be
        /// cached.
        /// </summary>
        private int idCustomer;
        /// <summary>
        /// Backing list for Fixes. It is serialized through the public read/write property.
        /// </summary>
        private List<Fix> fixes;
        
        private static readonly string LOG_CSV = "Log.csv";
        private static readonly string LOG_KML = "Log.kml";
        private static readonly string LICENSE_LIC = "License.lic";
        /// <summary>
        /// Used both as the default Password and as the fallback password when extracting a contest
        /// archive.
        /// </summary>
        private static readonly string PASSWORD = "ZIP_PASSWORD_PLACEHOLDER";
        public static readonly string APPLICATION_NAME_LONG = "ZalsaZa FlightSim Logger";
        public static readonly string APPLICATION_NAME_SHORT = "FlightSim Logger";
        public static readonly string CURRENT_CONTEST_CONFIG = "CurrentContest.config";
        public static readonly string CONFIGURATION_FILENAME_CONFIG = "FlightSimLogger.config";
        public static readonly string CONFIGURATION_FILENAME_ZIP = "FlightSimLogger.contest";

        #region Paths and Filenames
        /// <summary>
        /// Get-only, so XmlSerializer skips it. The directory is created on first read, for example
        /// "&lt;Documents&gt;\ZalsaZa FlightSim Logger".
        /// </summary>
        public string FolderConfig
        {
            get
            {
                if (string.IsNullOrEmpty(folderConfig))
                {
                    var personalFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    folderConfig = Path.Combine(personalFolder, APPLICATION_NAME_LONG);
                    if (!Directory.Exists(folderConfig))
                    {
                        Directory.CreateDirectory(folderConfig);
                    }
                }
                return folderConfig;
            }
        }

        public string Folder
        {
            get
            {
                // The folder is cached on first access. Changing InContest afterwards does not
                // move the log folder.
                if (string.IsNullOrEmpty(folder))
                {
                    // InContest decides between the temp and the Documents location. Only its
                    // value at the first read counts.
                    if (InContest)
                    {
                        folder = TemporaryFolder;
                    }
                    else
                    {
                        folder = StandardFolder;
                    }
                    if (!Directory.Exists(folder))
                    {
                        Directory.CreateDirectory(folder);
                    }
                }
                return folder;
            }
        }

        /// <summary>
        /// Recomputed on every read and not created here. It is created only when Folder picks it.
        /// </summary>
        public string TemporaryFolder
        {
            get
            {
                return Path.Combine(Path.GetTempPath(), APPLICATION_NAME_LONG);
            }
        }

        /// <summary>
        /// Same path as FolderConfig, but neither cached nor created here. GetConfiguration
        /// resolves the contest archive name against it.
        /// </summary>
        public string StandardFolder
        {
            get
            {
                var personalFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                return Path.Combine(personalFolder, APPLICATION_NAME_LONG);
            }
        }

        public string CurrentContestConfigurationFilename
        {
            get
            {
                if (string.IsNullOrEmpty(currentContestConfigurationFilename))
                {
                    currentContestConfigurationFilename = FolderConfig + "\\" + CURRENT_CONTEST_CONFIG;
                }
                return currentContestConfigurationFilename;
            }
        }

        public string ClearLogFilename
        {
            get
            {
                if (string.IsNullOrEmpty(clearLogFilename))
                {
                    // The path is cached once, so it keeps the event and crew prefix from the
                    // first read. Example: EventName "Spring Cup", CrewName "Red 1" gives
                    // "SpringCup_Red1_Log.csv".
                    clearLogFilename = Folder + "\\" + getPrefixForFilename() + LOG_CSV;
                }
                return clearLogFilename;
            }
        }

        /// <summary>
        /// With the prefix "SpringCup_Red1_", the value is "SpringCup_Red1_LogArchive_{0}.zip",
        /// ready for string.Format.
        /// </summary>
        public string ZipLogFilename
        {
            get
            {
                if (string.IsNullOrEmpty(zipLogFilename))
                {
                    // A format string. The caller fills {0}, and no folder is included.
                    zipLogFilename = getPrefixForFilename() + "LogArchive_{0}.zip";
                }
                return zipLogFilename;
            }
        }

        public string ClearConfigurationFilename
        {
            get
            {
                if (string.IsNullOrEmpty(clearConfigurationFilename))
                {
                    clearConfigurationFilename = FolderConfig + "\\" + CONFIGURATION_FILENAME_CONFIG;
                }
                return clearConfigurationFilename;
            }
        }

        public string ZipConfigurationFilename
        {
            get
            {
                if (string.IsNullOrEmpty(zipConfigurationFilename))
                {
                    zipConfigurationFilename = FolderConfig + "\\" + CONFIGURATION_FILENAME_ZIP;
                }
                return zipConfigurationFilename;
            }
        }

        /// <summary>
        /// Shares Folder and prefix with ClearLogFilename, so the two logs differ only in
        /// extension, for example "SpringCup_Red1_Log.kml".
        /// </summary>
        public string KmlFilename
        {
            get
            {
                if (string.IsNullOrEmpty(kmlFilename))
                {
                    kmlFilename = Folder + "\\" + getPrefixForFilename() + LOG_KML;
                }
                return kmlFilename;
            }
        }

        public string LicenseFilename
        {
            get
            {
                if (string.IsNullOrEmpty(licenseFilename))
                {
                    licenseFilename = FolderConfig + "\\" + LICENSE_LIC;
                }
                return licenseFilename;
            }
        }

        /// <summary>
        /// Returns null while no license file exists or it does not split into four fields. An
        /// empty or null result is not cached, so the file is read again on each access until a
        /// mail is found.
        /// </summary>
        public string LicenseMail
        {
            get
            {
                // The license file is pipe-separated and must have exactly 4 fields. Field 1 is
                // the mail.
                if (string.IsNullOrEmpty(licenseMail) && File.Exists(configuration.LicenseFilename))
                {
                    string[] license = File.ReadAllText(configuration.LicenseFilename).Split('|');
                    if (license.Length == 4)
                    {
                        licenseMail = license[1];
                    }
                }
                return licenseMail;
            }
        }
        /// <summary>
        /// A four-field file whose first field is "0", or a file with another field count, leaves
        /// the value at zero, so the file is read again on every access.
        /// </summary>
        public int IDCustomer
        {
            get
            {
                // Zero means "not yet read". Throws if the license file is missing or field 0 is
                // not an integer.
                if (idCustomer == 0)
                {
                    string[] license = File.ReadAllText(configuration.LicenseFilename).Split('|');
                    if (license.Length == 4)
                    {
                        idCustomer = int.Parse(license[0]);
                    }
                }
                return idCustomer;
            }
        }
        /// <summary>
        /// Serialized as an XML element. The constructor gives an empty list, but the setter
        /// accepts null.
        /// </summary>
        public List<Fix> Fixes
        {
            get
            {
                return fixes;
            }
            set
            {
                fixes = value;
            }
        }
        #endregion

        /// <summary>
        /// Not serialized, so every load restores the built-in password.
        /// </summary>
        [XmlIgnore]
        public string Password { get; set; }
        public double TimerAircraftPosition { get; set; }
        public string SendTo { get; set; }
        public string EventName { get; set; }
        public bool CanStopLog { get; set; }
        public bool IncludeKml { get; set; }
        /// <summary>
        /// GetConfiguration forces this to false when no contest pointer file exists.
        /// </summary>
        public bool InContest { get; set; }
        public bool RemoteControlEnabled { get; set; }
        public string Service { get; set; }
        public string CrewName { get; set; }
        public int ContestID { get; set; }
        public bool VirtualAirlineLogRecord { get; set; }
        public string FlightRule { get; set; }
        /// <summary>
        /// Not serialized, so only GetConfiguration sets it. It becomes true whenever PhotosFolder
        /// is non-empty, even if none of its folders exists.
        /// </summary>
        [XmlIgnore]
        public bool CanCapturePhotos { get; private set; }
        public string CurrentContest { get; set; }
        public string MailFrom { get; set; }
        public string MailServer { get; set; }
        public double WindowLeft { get; set; }
        public double WindowTop { get; set; }
        /// <summary>
        /// A '|'-separated list of folders to watch for new photos.
        /// </summary>
        public string PhotosFolder { get; set; }
        /// <summary>
        /// Filled by GetConfiguration, one watcher per existing photo folder. watcher_Created turns
        /// all of them off at once.
        /// </summary>
        [XmlIgnore]
        public List<FileSystemWatcher> Watchers { get; private set; } = new List<FileSystemWatcher>();

        public string SimulatorEngine { get; set; }
        public bool AutomaticStart { get; set; }
        public bool AutomaticStop { get; set; }
        public double AutomaticStartMinimumSpeed { get; set; }
        public string Language { get; set; }
        public string LineStyleColor { get; set; }
        public string PolyStyleColor { get; set; }
        public int LineWidth { get; set; }
        public bool LoggerRunningNotification { get; set; }
        public int LoggerRunningInterval { get; set; }

        public int TimerRetryConnection { get; set; }

        public bool HiddenFly { get; set; }

        public bool Telemetry { get; set; }
        public bool VoiceNotification { get; set; }

        /// <summary>
        /// Raised from watcher_Created with the cached instance as sender. FileSystemWatcher raises
        /// its events on thread pool threads here, so handlers do not run on the UI thread.
        /// </summary>
        public event EventHandler PhotoAdded;
        public event EventHandler MaximumPhotosReached;

        #region Constructor
        /// <summary>
        /// Defaults for a new install. TimerAircraftPosition is in the unit the logger timer uses.
        /// Colours are aabbggrr hex strings as used by KML.
        /// </summary>
        public LoggerConfiguration()
        {
            // ResetConfiguration restores this same value.
            TimerAircraftPosition = 1000;
            Password = PASSWORD;
            CanStopLog = true;
            IncludeKml = true;
            InContest = false;
            CrewName = string.Empty;
            Service = string.Empty;
            SendTo = string.Empty;
            EventName = string.Empty;
            RemoteControlEnabled = false;
            ContestID = 0;
            VirtualAirlineLogRecord = true;
            FlightRule = "VFR";
            CurrentContest = string.Empty;
            // Starts as an empty list so a fresh instance never has null Fixes.
            Fixes = new List<Fix>();
            CanCapturePhotos = false;
            MailFrom = "pilot@logger.example";
            MailServer = "mail.logger.example";
            SimulatorEngine = "SimConnect";
            AutomaticStart = false;
            AutomaticStop = false;
            AutomaticStartMinimumSpeed = 5;
            Language = "en-US";
            VoiceNotification = false;
            // Read as aabbggrr, "7dff0000" is alpha 0x7d (125 of 255, about half opaque), blue ff,
            // green and red 00.
            LineStyleColor = "7dff0000";
            PolyStyleColor = "7dff0000";
            LineWidth = 3;
            LoggerRunningNotification = true;
            LoggerRunningInterval = 300;
            TimerRetryConnection = 0;
            HiddenFly = false;
            Telemetry = true;
        }
        #endregion

        #region Folders watcher
        /// <summary>
        /// Once the count reaches Limit, every watcher stops raising events and
        /// MaximumPhotosReached fires. That photo is not added.
        /// </summary>
        private static void watcher_Created(object sender, FileSystemEventArgs e)
        {
            // Example: with Limit 10 and 10 stored photos, the next file created turns the
            // watchers off. Watching therefore continues until one file arrives after the list is
            // already full.
            if (PhotosRepository.PhotosCount >= PhotosRepository.Limit)
            {
                configuration.Watchers.ForEach(w => w.EnableRaisingEvents = false);
                configuration.MaximumPhotosReached?.Invoke(configuration, new EventArgs());
            }
            else
            {
                // PhotoAdded is raised after this call even when AddPhoto skips a path that no
                // longer exists.
                PhotosRepository.AddPhoto(e.FullPath);
                configuration.PhotoAdded?.Invoke(configuration, new EventArgs());
            }
        }
        #endregion

        #region Load & Save configuration
        /// <summary>
        /// Order matters. A contest pointer file wins over the plain config. If neither file
        /// exists, the constructor defaults are returned. Exceptions show a message and return
        /// whatever instance has been built so far.
        /// </summary>
        public static LoggerConfiguration GetConfiguration()
        {
            try
            {
                if (configuration == null)
                {
                    // A fresh instance comes first because the filename properties are instance
                    // members, and getPrefixForFilename reads this static field.
                    configuration = new LoggerConfiguration();

                    if (File.Exists(configuration.CurrentContestConfigurationFilename))
                    {
                        var contest = File.ReadAllText(configuration.CurrentContestConfigurationFilename);
                        // The contest name is read from CurrentContest.config and resolved against
                        // StandardFolder.
                        loadConfigurationFromZip(configuration.StandardFolder + "\\" + contest);
                        // Set after the load so it reflects the pointer file. If the archive could
                        // not be read, the defaults instance gets this value and is returned. The
                        // contest branch applies no timer floor and creates no photo watchers.
                        configuration.CurrentContest = contest;
                        return configuration;
                    }

                    // Reached only when no contest pointer file exists.
                    if (File.Exists(configuration.ClearConfigurationFilename))
                    {
                        // This replaces the static instance, so every later line works on the
                        // deserialized object.
                        loadConfigurationFromConfig();

                        if (File.Exists(configuration.CurrentContestConfigurationFilename))
                        {
                            configuration.CurrentContest = File.ReadAllText(configuration.CurrentContestConfigurationFilename);
                        }
                        else
                        {
                            // Without a contest pointer, contest details left in the saved file
                            // are cleared.
                            configuration.SendTo = string.Empty;
                            configuration.EventName = string.Empty;
                            configuration.MailFrom = string.Empty;
                            configuration.MailServer = string.Empty;
                            configuration.CrewName = string.Empty;
                            configuration.ContestID = 0;
                            configuration.InContest = false;
                            configuration.CurrentContest = string.Empty;
                        }

                        // Modifiche parametro timer
                        if (configuration.TimerAircraftPosition < 250 && !configuration.InContest)
                        {
                            // Outside contests the position timer is never below 250. Contest
                            // settings may go lower.
                            configuration.TimerAircraftPosition = 250;
                        }

                        #region Photos capturing
                        if (!string.IsNullOrEmpty(configuration.PhotosFolder))
                        {
                            // Set before any folder is checked, so it stays true even if every
                            // listed folder is missing.
                            configuration.CanCapturePhotos = true;

                            // PhotosFolder holds several folders separated by '|'. Folders that do
                            // not exist are skipped.
                            foreach (var folder in configuration.PhotosFolder.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
                            {
                                if (Directory.Exists(folder))
                                {
                                    // Watches every file name in that folder only. Subfolders are
                                    // excluded on the next line.
                                    var watcher = new FileSystemWatcher(folder, "*.*");
                                    watcher.IncludeSubdirectories = false;
                                    // The handler is static and reports through the cached
                                    // instance, not through the watcher's owner.
                                    watcher.Created += watcher_Created;

                                    // Watchers are created with EnableRaisingEvents false, so they
                                    // raise nothing until a caller enables them.
                                    configuration.Watchers.Add(watcher);
                                }
                            }
                        } 
                        #endregion

                        return configuration;
                    }
                }
            }
            catch (Exception ex)
            {
                // After this the static field is already non-null. Later calls return the same
                // instance, whether defaults or deserialized, without retrying the load.
                System.Windows.MessageBox.Show("Configuration file not valid!\r\n\r\nDefault configuration loaded!", "Error!", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
            }
            return configuration;
        }

        /// <summary>
        /// Writes the cached instance as XML. Any failure, including a null configuration, is
        /// silently ignored.
        /// </summary>
        public static void SaveConfiguration()
        {
            try
            {
                // XmlSerializer writes only public read/write members. Get-only paths, LicenseMail
                // and IDCustomer, and the XmlIgnore members Password, CanCapturePhotos and
                // Watchers are left out, while Fixes is included.
                StreamWriter keyWriter = new StreamWriter(configuration.ClearConfigurationFilename);
                XmlSerializer keySer = new XmlSerializer(typeof(LoggerConfiguration));
                keySer.Serialize(keyWriter, configuration);
                keyWriter.Flush();
                keyWriter.Close();
                keyWriter.Dispose();

                // Reading LicenseMail here may read the license file.
                TelemetryHelper.TrackEvent("Configuration saved.", "License", configuration.LicenseMail);
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Only TimerAircraftPosition is reset, and every other setting is saved as it stands.
        /// Calling this before GetConfiguration throws a NullReferenceException, because
        /// configuration is null.
        /// </summary>
        public static void ResetConfiguration()
        {
            // The order matters. Nulling the cache before saving would make SaveConfiguration fail
            // silently and write nothing.
            configuration.TimerAircraftPosition = 1000;
            SaveConfiguration();
            // Clearing the cache makes the next GetConfiguration reload from disk.
            configuration = null;
        }

        private static void loadConfigurationFromConfig()
        {
            // The filename comes from the current instance before that instance is replaced.
            // Exceptions are not caught here and reach the catch in GetConfiguration.
            XmlSerializer xmlSer = new XmlSerializer(typeof(LoggerConfiguration));
            using (FileStream fileStr = new FileStream(configuration.ClearConfigurationFilename, FileMode.Open))
            {
                configuration = (LoggerConfiguration)xmlSer.Deserialize(fileStr);
            }
        }

        /// <summary>
        /// Any failure is written to the console and leaves the current configuration in place.
        /// </summary>
        private static void loadConfigurationFromZip(string filename)
        {
            try
            {
                // A file that is not a zip archive returns without changing the configuration.
                if (!ZipFile.IsZipFile(filename))
                {
                    return;
                }

                using (var zipData = new ZipFile(filename))
                {
                    // An archive without this entry leaves the configuration as it is.
                    if (zipData.ContainsEntry(CONFIGURATION_FILENAME_CONFIG))
                    {
                        try
                        {
                            // Per la versione rilasciata erano criptati
                            zipData[CONFIGURATION_FILENAME_CONFIG].Extract(Path.GetTempPath(), ExtractExistingFileAction.OverwriteSilently);
                        }
                        catch (Exception)
                        {
                            // Fallback for an encrypted entry. If the password also fails, the
                            // exception reaches the outer catch and the configuration is
                            // unchanged.
                            zipData[CONFIGURATION_FILENAME_CONFIG].ExtractWithPassword(Path.GetTempPath(), ExtractExistingFileAction.OverwriteSilently, PASSWORD);
                        }

                        // The same copy is read and then removed; the saved configuration stays.
                        string extractedFilename = Path.GetTempPath() + "\\" + CONFIGURATION_FILENAME_CONFIG;
                        XmlSerializer xmlSer = new XmlSerializer(typeof(LoggerConfiguration));
                        using (FileStream fileStr = new FileStream(extractedFilename, FileMode.Open))
                        {
                            // Replaces the static instance, so GetConfiguration goes on with the
                            // archive's settings.
                            configuration = (LoggerConfiguration)xmlSer.Deserialize(fileStr);
                        }

                        File.Delete(extractedFilename);
                    }
                }
            }
            catch (Exception ex)
            {
                // The failure is only printed. GetConfiguration still treats the contest as
                // loaded.
                Console.WriteLine(ex.ToString());
            }
        }
        #endregion

        /// <summary>
        /// Builds the "Event_Crew_" filename prefix with spaces removed. It is empty when both are
        /// blank.
        /// </summary>
        private static string getPrefixForFilename()
        {
            string prefix = string.Empty;
            if (!string.IsNullOrEmpty(configuration.EventName))
            {
                // Only spaces are removed, and other characters stay. For example "Spring Cup"
                // gives "SpringCup_", and a CrewName of only "Red 1" gives "Red1_".
                prefix += configuration.EventName.Replace(" ", string.Empty) + "_";
            }
            if (!string.IsNullOrEmpty(configuration.CrewName))
            {
                prefix += configuration.CrewName.Replace(" ", string.Empty) + "_";
            }
            return prefix;
        }
    }
}
