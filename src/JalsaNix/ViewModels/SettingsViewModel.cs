/*
 * View model of the settings window: init copies values from LoggerConfiguration into bindable
 * properties, and SaveCommandExecute writes them back and raises SettingsSaved. The four
 * simulator-engine flags act like radio buttons, with each setter clearing the other three when
 * given true. Time settings are shown in minutes and seconds but stored in seconds and
 * milliseconds, and photo folders are stored as one pipe-separated string. Language changes bypass
 * Save and are persisted immediately.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Models;
using JalsaNix.Styles.Helpers;
using WPFLocalizeExtension.Engine;

namespace JalsaNix.ViewModels
{
    public class SettingsViewModel : ApplicationViewModelBase
    {
        bool automaticStart;
        double automaticStartMinimumSpeed;
        bool automaticStop;
        ObservableCollection<PhotoFolderItem> photoFolders;
        bool simConnect;
        bool simConnect62615;
        bool fsuipc;
        bool xPlane;
        bool loggerRunningNotification;
        int loggerRunningInterval;
        int timerRetryConnection;
        bool hiddenFly;
        bool telemetry;
        string maxPackageSize;
        bool voiceNotification;

        /// <summary>
        /// Fetched once at construction and used by both init and SaveCommandExecute;
        /// SetLanguageCommandExecute fetches the configuration again on its own.
        /// </summary>
        LoggerConfiguration configuration = LoggerConfiguration.GetConfiguration();

        /// <summary>
        /// Ottiene o imposta True per avviare in automatico il logger
        /// </summary>
        public bool AutomaticStart
        {
            get
            {
                return automaticStart;
            }
            set
            {
                automaticStart = value;
                this.RaisePropertyChanged(nameof(AutomaticStart));
                // Turning automatic start on or off forces automatic stop to the same value. init
                // sets AutomaticStop after AutomaticStart, so a stored stop value that differs
                // still survives loading.
                AutomaticStop = value;
                this.RaisePropertyChanged(nameof(AutomaticStop));
            }
        }

        /// <summary>
        /// Ottiene o imposta la velocità minima per l'avvio automatico
        /// </summary>
        public double AutomaticStartMinimumSpeed
        {
            get
            {
                return automaticStartMinimumSpeed;
            }
            set
            {
                automaticStartMinimumSpeed = value;
                this.RaisePropertyChanged(nameof(AutomaticStartMinimumSpeed));
            }
        }

        /// <summary>
        /// Ottiene o imposta True per arrestare in automatico il logger
        /// </summary>
        public bool AutomaticStop
        {
            get
            {
                return automaticStop;
            }
            set
            {
                automaticStop = value;
                this.RaisePropertyChanged(nameof(AutomaticStop));
            }
        }


        /// <summary>
        /// Ottiene o imposta le cartelle delle foto
        /// </summary>
        public ObservableCollection<PhotoFolderItem> PhotoFolders
        {
            get
            {
                return photoFolders;
            }
            set
            {
                photoFolders = value;
                this.RaisePropertyChanged(nameof(PhotoFolders));
            }
        }

        /// <summary>
        /// Ottiene SimConnect
        /// </summary>
        public bool SimConnect
        {
            get
            {
                return simConnect;
            }
            set
            {
                simConnect = value;
                // Only a true value clears the other engines; setting false leaves them untouched,
                // so all four can end up false. All four change events are raised because the
                // other fields were written directly, bypassing their setters.
                if (value)
                {
                    simConnect62615 = false;
                    xPlane = false;
                    fsuipc = false;
                }
                this.RaisePropertyChanged(nameof(SimConnect));
                this.RaisePropertyChanged(nameof(SimConnect62615));
                this.RaisePropertyChanged(nameof(XPlane));
                this.RaisePropertyChanged(nameof(FSUIPC));
            }
        }

        /// <summary>
        /// Ottiene SimConnect
        /// </summary>
        public bool SimConnect62615
        {
            get
            {
                return simConnect62615;
            }
            set
            {
                simConnect62615 = value;
                if (value)
                {
                    simConnect = false;
                    xPlane = false;
                    fsuipc = false;
                }
                this.RaisePropertyChanged(nameof(SimConnect));
                this.RaisePropertyChanged(nameof(SimConnect62615));
                this.RaisePropertyChanged(nameof(XPlane));
                this.RaisePropertyChanged(nameof(FSUIPC));
            }
        }

        /// <summary>
        /// Ottiene FSUIPC
        /// </summary>
        public bool FSUIPC
        {
            get
            {
                return fsuipc;
            }
            set
            {
                fsuipc = value;
                if (value)
                {
                    simConnect = false;
                    simConnect62615 = false;
                    xPlane = false;
                }
                this.RaisePropertyChanged(nameof(SimConnect));
                this.RaisePropertyChanged(nameof(SimConnect62615));
                this.RaisePropertyChanged(nameof(XPlane));
                this.RaisePropertyChanged(nameof(FSUIPC));
            }
        }

        /// <summary>
        /// Ottiene X-Plane
        /// </summary>
        public bool XPlane
        {
            get
            {
                return xPlane;
            }
            set
            {
                xPlane = value;
                if (value)
                {
                    simConnect = false;
                    simConnect62615 = false;
                    fsuipc = false;
                }
                this.RaisePropertyChanged(nameof(SimConnect));
                this.RaisePropertyChanged(nameof(SimConnect62615));
                this.RaisePropertyChanged(nameof(XPlane));
                this.RaisePropertyChanged(nameof(FSUIPC));
            }
        }

        /// <summary>
        /// Ottiene o imposta True per visualizzare il messaggio
        /// </summary>
        public bool LoggerRunningNotification
        {
            get
            {
                return loggerRunningNotification;
            }
            set
            {
                loggerRunningNotification = value;
                this.RaisePropertyChanged(nameof(LoggerRunningNotification));
            }
        }

        /// <summary>
        /// Ottiene o imposta la frequenza di visualizzazione della notifica
        /// </summary>
        public int LoggerRunningInterval
        {
            get
            {
                return loggerRunningInterval;
            }
            set
            {
                loggerRunningInterval = value;
                this.RaisePropertyChanged(nameof(LoggerRunningInterval));
            }
        }

        /// <summary>
        /// Ottiene o imposta l'intervallo di ripetizione tentativi aggancio al simulatore
        /// </summary>
        public int TimerRetryConnection
        {
            get
            {
                return timerRetryConnection;
            }
            set
            {
                timerRetryConnection = value;
                this.RaisePropertyChanged(nameof(TimerRetryConnection));
            }
        }

        /// <summary>
        /// Ottiene o imposta True per il volo in incognito
        /// </summary>
        public bool HiddenFly
        {
            get
            {
                return hiddenFly;
            }
            set
            {
                hiddenFly = value;
                this.RaisePropertyChanged(nameof(HiddenFly));
            }
        }

        /// <summary>
        /// Ottiene o imposta True per l'invio dei dati di telemetria
        /// </summary>
        public bool Telemetry
        {
            get
            {
                return telemetry;
            }
            set
            {
                telemetry = value;
                this.RaisePropertyChanged(nameof(Telemetry));
            }
        }

        /// <summary>
        /// Display-only text built in init from Metadata.Instance.MaxPackageSize;
        /// SaveCommandExecute never writes it back.
        /// </summary>
        public string MaxPackageSize
        {
            get
            {
                return maxPackageSize;
            }
            set
            {
                maxPackageSize = value;
                this.RaisePropertyChanged(nameof(MaxPackageSize));
            }
        }

        public bool VoiceNotification
        {
            get
            {
                return voiceNotification;
            }
            set
            {
                voiceNotification = value;
                this.RaisePropertyChanged(nameof(VoiceNotification));
            }
        }

        /// <summary>
        /// Ottiene il comando aggiungi
        /// </summary>
        public RelayCommand AddCommand { get; set; }

        /// <summary>
        /// Ottiene il comando salva
        /// </summary>
        public RelayCommand SaveCommand { get; set; }

        /// <summary>
        /// Ottiene il comanda AutoDetect
        /// </summary>
        public RelayCommand AutoDetectCommand { get; set; }

        /// <summary>
        /// Ottiene il comanda del cambio della lingua
        /// </summary>
        public RelayCommand<string> SetLanguageCommand { get; set; }

        public RelayCommand<PhotoFolderItem> RemoveCommand { get; set; }

        /// <summary>
        /// Ottiene il comando per l'apertura della cartella con i rilievi fotografici
        /// </summary>
        public RelayCommand<PhotoFolderItem> OpenFolderCommand { get; set; }


        /// <summary>
        /// Raised near the end of SaveCommandExecute, after the configuration is saved and before
        /// telemetry is switched on or off.
        /// </summary>
        public event EventHandler SettingsSaved;

        public SettingsViewModel()
        {
            // None of the commands is given a CanExecute predicate, so they are always enabled.
            AddCommand = new RelayCommand(addCommandExecute, false);
            SaveCommand = new RelayCommand(SaveCommandExecute, false);
            AutoDetectCommand = new RelayCommand(autoDetectCommandExecute, false);
            SetLanguageCommand = new RelayCommand<string>(SetLanguageCommandExecute, false);
            RemoveCommand = new RelayCommand<PhotoFolderItem>(removeCommandExecute, false);
            OpenFolderCommand = new RelayCommand<PhotoFolderItem>(openFolderCommandExecute, false);
            // Loads the stored configuration into the properties as soon as the view model exists.
            init();
        }

        private void openFolderCommandExecute(PhotoFolderItem obj)
        {
            // An existing folder is opened in the shell. Otherwise the user picks a replacement,
            // which is assigned to this item only when no entry already has that path, so a
            // duplicate choice is ignored without notice.
            if (Directory.Exists(obj.Path))
            {
                Process.Start(obj.Path);
            }
            else
            {
                FolderBrowserDialog dlg = new FolderBrowserDialog();
                dlg.ShowNewFolderButton = false;
                dlg.Description = SmartTranslator.Get("ChooseFolder");
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    if (PhotoFolders.FirstOrDefault(f => f.Path == dlg.SelectedPath) == null)
                    {
                        obj.Path = dlg.SelectedPath;
                    }
                }
            }
        }


        /// <summary>
        /// Checks three fixed folder names under the user's Pictures folder and adds each one that
        /// exists and is not yet listed, so running it again adds nothing new.
        /// </summary>
        private void autoDetectCommandExecute()
        {
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "File di Flight Simulator X");
            if (Directory.Exists(path))
            {
                // Paths are compared as exact strings, so a difference in case or a trailing
                // separator counts as a new folder.
                if (PhotoFolders.FirstOrDefault(f => f.Path == path) == null)
                {
                    PhotoFolders.Add(new PhotoFolderItem(path));
                }
            }
            path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Flight Simulator X Files");
            if (Directory.Exists(path))
            {
                if (PhotoFolders.FirstOrDefault(f => f.Path == path) == null)
                {
                    PhotoFolders.Add(new PhotoFolderItem(path));
                }
            }
            path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Prepar3D v5 Files");
            if (Directory.Exists(path))
            {
                if (PhotoFolders.FirstOrDefault(f => f.Path == path) == null)
                {
                    PhotoFolders.Add(new PhotoFolderItem(path));
                }
            }
        }

        private void removeCommandExecute(PhotoFolderItem obj)
        {
            // Removing an item that is not in the list does nothing.
            if (PhotoFolders.Contains(obj))
            {
                PhotoFolders.Remove(obj);
            }
        }

        private void SetLanguageCommandExecute(string lang)
        {
            // The parameter must be a valid culture name such as it-IT, or the CultureInfo
            // constructor throws.
            LocalizeDictionary.Instance.Culture = new CultureInfo(lang);
            // Saved immediately rather than waiting for SaveCommandExecute; the normalized
            // Culture.Name is stored instead of the raw parameter.
            LoggerConfiguration.GetConfiguration().Language = LocalizeDictionary.Instance.Culture.Name;
            LoggerConfiguration.SaveConfiguration();
        }

        private void addCommandExecute()
        {
            // New entries start with an empty path. OpenFolderCommand then finds no such directory
            // and shows the folder picker to fill it.
            PhotoFolders.Add(new PhotoFolderItem(String.Empty));
        }

        private void SaveCommandExecute()
        {
            configuration.AutomaticStart = AutomaticStart;
            configuration.AutomaticStop = AutomaticStop;
            configuration.AutomaticStartMinimumSpeed = AutomaticStartMinimumSpeed;
            // init splits on the same '|'. Example: folders A, an empty one and B give "A||B",
            // which loads back as just A and B.
            configuration.PhotosFolder = string.Join("|", PhotoFolders.Select(f => f.Path));
            configuration.LoggerRunningNotification = LoggerRunningNotification;
            // Shown in minutes, stored in seconds: 5 in the window saves 300.
            configuration.LoggerRunningInterval = LoggerRunningInterval * 60;
            // Shown in seconds, stored in milliseconds: 10 saves 10000.
            configuration.TimerRetryConnection = TimerRetryConnection * 1000;
            configuration.HiddenFly = HiddenFly;
            configuration.Telemetry = Telemetry;
            configuration.VoiceNotification = VoiceNotification;
            // The checks run in a fixed order and each one overwrites SimulatorEngine, so if
            // several flags are true the last one wins. With all four false, the stored engine is
            // left as it was.
            if (SimConnect)
            {
                // Plain SimConnect is always saved as SimConnect61637, even when init matched the
                // value "SimConnect".
                configuration.SimulatorEngine = "SimConnect61637";
            }
            if (SimConnect62615)
            {
                configuration.SimulatorEngine = "SimConnect62615";
            }
            if (FSUIPC)
            {
                configuration.SimulatorEngine = "FSUIPC";
            }
            if (XPlane)
            {
                configuration.SimulatorEngine = "XPlane";
            }
            LoggerConfiguration.SaveConfiguration();
            SettingsSaved?.Invoke(this, EventArgs.Empty);
            // Telemetry is toggled only after the SettingsSaved handlers have run.
            TelemetryHelper.SetTelemetry(Telemetry);
        }

        public override void init()
        {
            AutomaticStart = configuration.AutomaticStart;
            AutomaticStartMinimumSpeed = configuration.AutomaticStartMinimumSpeed;
            AutomaticStop = configuration.AutomaticStop;
            // Integer division: a stored 90 seconds shows as 1 minute and saves back as 60, so a
            // load and save rounds values down to whole minutes.
            LoggerRunningInterval = configuration.LoggerRunningInterval / 60;
            LoggerRunningNotification = configuration.LoggerRunningNotification;
            // Likewise 2500 ms shows as 2 s and saves back as 2000.
            TimerRetryConnection = configuration.TimerRetryConnection / 1000;
            // A setter given true clears the others, and a later setter given false does not undo
            // an earlier true. A stored value matching none of the four names leaves all of them
            // false.
            SimConnect = (configuration.SimulatorEngine == "SimConnect" || configuration.SimulatorEngine == "SimConnect61637");
            SimConnect62615 = (configuration.SimulatorEngine == "SimConnect62615");
            FSUIPC = (configuration.SimulatorEngine == "FSUIPC");
            XPlane = (configuration.SimulatorEngine == "XPlane");
            HiddenFly = configuration.HiddenFly;
            Telemetry = configuration.Telemetry;
            // Bytes converted to megabytes by dividing by 1024 twice; 52428800 gives "50Mb".
            MaxPackageSize = $"{(Metadata.Instance.MaxPackageSize / 1024 / 1024)}Mb";
            VoiceNotification = configuration.VoiceNotification;
            // A fresh collection replaces any previous one, so calling init again discards unsaved
            // folder edits.
            PhotoFolders = new ObservableCollection<PhotoFolderItem>();
            if (!string.IsNullOrEmpty(configuration.PhotosFolder))
            {
                // Empty segments are dropped, so "A||B" yields two folders and a string of only
                // pipes yields none.
                List<string> values = configuration.PhotosFolder.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                values.ForEach(p =>
                {
                    PhotoFolders.Add(new PhotoFolderItem(p));
                });
            }
        }
    }
}
