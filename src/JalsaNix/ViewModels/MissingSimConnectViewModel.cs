/*
 * Offers one command that downloads a SimConnect installer into the temp folder and launches it.
 * It then switches the configured engine to SimConnect62615, saves the configuration, asks the
 * user to restart and shuts the application down. IsBusy disables the command while the download
 * runs.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Styles.Helpers;
using System.Windows;

namespace JalsaNix.ViewModels
{
    public class MissingSimConnectViewModel : ApplicationViewModelBase
    {
        bool isBusy;

        /// <summary>
        /// Ottiene il comando di installazione del SimConnect
        /// </summary>
        public RelayCommand InstallSimConnectCommand { get; set; }

        public bool IsBusy
        {
            get
            {
                return isBusy;
            }
            set
            {
                isBusy = value;
                this.RaisePropertyChanged(nameof(IsBusy));
                // Makes the bound control re-query installSimConnectCommandCanExecute, so it is
                // disabled during a download.
                InstallSimConnectCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// True se è presente l'url di informazione sul SimConnect
        /// </summary>
        public bool SimConnectInfoUrlAvailable
        {
            get
            {
                return !string.IsNullOrEmpty(Metadata.Instance.SimConnectUrlInfo);
            }
        }

        public string DownloadFilename { get; set; }


        /// <summary>
        /// Ottiene la configurazione
        /// </summary>
        public LoggerConfiguration Configuration { get; private set; }

        public MissingSimConnectViewModel()
        {
            Configuration = LoggerConfiguration.GetConfiguration();
            InstallSimConnectCommand = new RelayCommand(installSimConnectCommandExecute, installSimConnectCommandCanExecute, false);
            // The installer always goes to the same temp file, so each download overwrites the
            // previous one.
            DownloadFilename = Path.GetTempPath() + @"\SimConnect.msi";
        }

        private bool installSimConnectCommandCanExecute()
        {
            return !IsBusy;
        }

        private async void installSimConnectCommandExecute()
        {
            HttpClient client = new HttpClient();
            client.Timeout = TimeSpan.FromMinutes(15);

            try
            {
                IsBusy = true;
                byte[] data = await client.GetByteArrayAsync(@"https://download.example/download.aspx?ID=20");
                // IsBusy is cleared as soon as the bytes arrive, before writing and launching; if
                // the download throws, the catch clears it instead.
                IsBusy = false;
                if (data != null && data.Length > 0)
                {
                    File.WriteAllBytes(DownloadFilename, data);
                    if (File.Exists(DownloadFilename))
                    {
                        // Process.Start on an .msi path opens it through the shell's associated
                        // handler.
                        Process.Start(DownloadFilename);
                    }
                    // The engine is saved before shutdown, whether or not the installer has
                    // finished, and Shutdown passes 62615 as the process exit code.
                    Configuration.SimulatorEngine = "SimConnect62615";
                    LoggerConfiguration.SaveConfiguration();
                    ShowMessageBox(SmartTranslator.Get("RestartFsxLogger"), SmartTranslator.Get("Confirm"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    Application.Current.Shutdown(62615);
                }
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                ShowMessageBox(ex.ToString(), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                IsBusy = false;
            }
            finally
            {
                client.Dispose();
            }

        }

        public override void init()
        {

        }
    }
}
