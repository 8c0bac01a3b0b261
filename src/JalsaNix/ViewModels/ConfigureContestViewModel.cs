/*
 * Lets the user pick a contest configuration file, record it as the current contest, remove that
 * choice, and view contest details fetched online. The constructor builds the commands, scans the
 * standard folder for .contest files and then calls init. Confirming or deleting writes or removes
 * the current-contest file, resets the shared configuration and shuts the application down. The
 * configuration object is read once when the view model is created and kept for its whole life.
 * LoadContestInformation runs separately and fetches the event name and judges' mail through the
 * shared API client.
 */
using Ionic.Zip;
using Microsoft.Win32;
using System.Collections.ObjectModel;
using System.IO;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Styles.Helpers;
using System.Windows;
using System;
using GalaSoft.MvvmLight.Command;
using JalsaNix.Networking;

namespace JalsaNix.ViewModels
{
    public class ConfigureContestViewModel : ApplicationViewModelBase
    {
        #region "Properties"

        private bool _contestInfoLoaded;
        public bool ContestInfoLoaded
        {
            get { return _contestInfoLoaded; }
            set
            {
                _contestInfoLoaded = value;
                RaisePropertyChanged("ContestInfoLoaded");
            }
        }

        private ObservableCollection<string> _availableContest;
        public ObservableCollection<string> AvailableContest
        {
            get { return _availableContest; }
            set
            {
                _availableContest = value;
                RaisePropertyChanged("AvailableContest");
            }
        }

        private string _selectedContest;
        public string SelectedContest
        {
            get { return _selectedContest; }
            set
            {
                _selectedContest = value;
                RaisePropertyChanged("SelectedContest");
                // Keeps the confirm button's enabled state in step with the selection; this is why
                // the commands must exist before anything sets SelectedContest.
                ConfirmContestCommand.RaiseCanExecuteChanged();
            }
        }

        private string _timer;
        public string Timer
        {
            get { return _timer; }
            set
            {
                _timer = value;
                RaisePropertyChanged("Timer");
            }
        }

        private string _eventName;
        public string EventName
        {
            get { return _eventName; }
            set
            {
                _eventName = value;
                RaisePropertyChanged("EventName");
            }
        }

        private string _sendTo;
        public string SendTo
        {
            get { return _sendTo; }
            set
            {
                _sendTo = value;
                RaisePropertyChanged("SendTo");
            }
        }
        /// <summary>
        /// Reads the configuration held by this instance; it raises no change notice of its own.
        /// </summary>
        public bool InContest
        {
            get { return configuration.InContest; }
        }

        #endregion

        #region "Commands"

        public RelayCommand ChooseContestCommand { get; set; }
        public RelayCommand DeleteConfigurationCommand { get; set; }
        public RelayCommand ConfirmContestCommand { get; set; }

        #endregion

        #region "Constructors"

        private readonly string CONTEST_FILE_EXTENSION = "contest";
        /// <summary>
        /// Loaded once at creation; ResetConfiguration later does not replace this reference, and
        /// both commands that call it then shut the application down.
        /// </summary>
        private LoggerConfiguration configuration = LoggerConfiguration.GetConfiguration();

        public ConfigureContestViewModel() : base()
        {
            ChooseContestCommand = new RelayCommand(ChooseContestCommandExecute);
            DeleteConfigurationCommand = new RelayCommand(DeleteConfigurationCommandExecute, DeleteConfigurationCommandCanExecute);
            ConfirmContestCommand = new RelayCommand(ConfirmContestCommandExecute, ConfirmContestCommandCanExecute);
                        
            // Must run after the commands are built, since it can set SelectedContest and always
            // raises ConfirmContestCommand's CanExecuteChanged.
            initializeAvailableContests();
            init();
        }
        private bool ConfirmContestCommandCanExecute()
        {
            // An empty string counts as selected here, e.g. after DeleteConfiguration sets it to
            // String.Empty; the execute method then shows the no-contest message instead.
            bool contestSelected = SelectedContest != null;
            bool contestAvailable = AvailableContest.Count > 0;

            return contestSelected && contestAvailable;
        }

        private bool DeleteConfigurationCommandCanExecute()
        {
            // Evaluated whenever the view asks, from the configuration captured at creation.
            return configuration.InContest;
        }

        #endregion

        #region "Command Execute Methods"

        private void ConfirmContestCommandExecute()
        {
            if (!string.IsNullOrEmpty(SelectedContest))
            {
                // Stores only the chosen file name, such as "race.contest", in the current-contest
                // file, not the contents of that file.
                File.WriteAllText(configuration.CurrentContestConfigurationFilename, SelectedContest);
                // Reset follows the write; the application then closes once the modal notice is
                // dismissed.
                LoggerConfiguration.ResetConfiguration();

                ShowMessageBox(SmartTranslator.Get("ContestSuccessfullyConfigured"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                Application.Current.Shutdown();
            }
            else
            {
                ShowMessageBox(SmartTranslator.Get("NoContestSelected"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        private void DeleteConfigurationCommandExecute()
        {
            var result = ShowMessageBox(SmartTranslator.Get("RemoveContestConfiguration"), SmartTranslator.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question);
            // Any answer other than Yes leaves the current-contest file in place.
            if (!result.Equals(MessageBoxResult.Yes)) return;

            // Delete the old configuration file
            if (File.Exists(configuration.CurrentContestConfigurationFilename))
                File.Delete(configuration.CurrentContestConfigurationFilename);

            // Clearing it raises CanExecuteChanged; an empty string still enables confirm, whose
            // execute method then reports that no contest is selected.
            SelectedContest = String.Empty;

            ShowMessageBox(SmartTranslator.Get("ConfigurationRemoved"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Asterisk);

            LoggerConfiguration.ResetConfiguration();
            Application.Current.Shutdown();
        }

        private void ChooseContestCommandExecute()
        {
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.CheckFileExists = true;
            dlg.CheckPathExists = true;
            dlg.DefaultExt = CONTEST_FILE_EXTENSION;
            // Builds a filter of the form "<translated label> | *.contest", so the dialog lists
            // only files with the contest extension.
            dlg.Filter = SmartTranslator.Get("FsxLoggerConfiguration") + " | *."+ CONTEST_FILE_EXTENSION;
            dlg.Multiselect = false;
            dlg.RestoreDirectory = true;
            dlg.Title = SmartTranslator.Get("SelectConfigurationFile");

            // ShowDialog returns null or false when the user cancels; GetValueOrDefault turns both
            // into false.
            if (dlg.ShowDialog().GetValueOrDefault())
            {
                string sourceFilename = dlg.FileName;

                FileInfo fi = new FileInfo(sourceFilename);

                // The chosen file is copied into the standard folder under its own name,
                // overwriting any file of that name, so the scan below picks it up. A file that
                // already lies there is taken as it is.
                string destinationFilename = configuration.StandardFolder + "\\" + fi.Name;
                if (!string.Equals(fi.FullName, Path.GetFullPath(destinationFilename), StringComparison.OrdinalIgnoreCase))
                    File.Copy(sourceFilename, destinationFilename, true);
                // Rescans the folder so the copied file appears; this also reapplies
                // configuration.CurrentContest before the next line picks the chosen file.
                initializeAvailableContests();

                // The list holds bare file names, so the name, not the full path, is what matches
                // an entry.
                SelectedContest = fi.Name;
            }
        }

        #endregion

        private void initializeAvailableContests()
        {
            // A new collection on each call, holding names only: a file found as
            // <folder>\race.contest is listed as race.contest.
            AvailableContest = new ObservableCollection<string>();
            foreach (string contestFile in Directory.GetFiles(configuration.StandardFolder, "*." + CONTEST_FILE_EXTENSION))
            {
                FileInfo contestFileInfo = new FileInfo(contestFile);
                AvailableContest.Add(contestFileInfo.Name);
            }
            // The stored contest is preselected only when it is set; nothing checks that it
            // appears in the scanned list.
            if (!string.IsNullOrEmpty(configuration.CurrentContest))
            {
                SelectedContest = configuration.CurrentContest;
            }
            // The list may have changed, so the confirm command's enabled state is re-evaluated
            // even when SelectedContest was not set.
            ConfirmContestCommand.RaiseCanExecuteChanged();
        }

        public override void init()
        {
            if (configuration.InContest)
            {
                // Example: a TimerAircraftPosition of 500 gives "500 " followed by the translated
                // short unit for milliseconds. Outside a contest, Timer stays unset.
                Timer = string.Format("{0} ", configuration.TimerAircraftPosition) + SmartTranslator.Get("MillisecondsShort");
            }
        }

        public async void LoadContestInformation()
        {
            // Once a flight plan has loaded, later calls return at once; failures leave the flag
            // false, so a later call tries again.
            if (ContestInfoLoaded)
            {
                return;
            }

            // I need internet connection
            if (InternetConnectionManager.Check())
            {
                // Check if there's any contest id
                if (configuration.ContestID > 0)
                {
                    // Reached only with a working connection and a contest ID above zero; with an
                    // ID of zero or less no request is made and no message is shown.
                    var flightPlan = await ApiClient.GetFlightPlanAsync(configuration.ContestID);
                    if (flightPlan != null)
                    {
                        EventName = flightPlan.Name;
                        SendTo = flightPlan.OfficialJudgesMail;
                        ContestInfoLoaded = true;
                    }
                    else
                    {
                        ContestInfoLoaded = false;
                        // The contest ID fills the translated template, so for ID 42 the error
                        // names contest 42.
                        string message = string.Format(SmartTranslator.Get("InvalidContestNumber"), configuration.ContestID);
                        ShowMessageBox(message, SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
            }
            else
            {
                // Without a connection the flag is cleared and the user is told, leaving a later
                // call free to try again.
                ContestInfoLoaded = false;
                ShowMessageBox(SmartTranslator.Get("MissingInternet"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }
    }
}
