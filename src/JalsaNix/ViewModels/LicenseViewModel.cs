/*
 * Drives software activation. init fills in the machine ID from the license manager and loads the
 * country list, and the activate command is enabled only once a matching e-mail, a customer name
 * and a machine ID are all present. Activating requests an activation code from the shared API
 * client, first registering the customer when running as a packaged Windows app. A code that
 * arrives is written to the license file that AboutViewModel's deactivation deletes, and
 * LoginCompleted then tells subscribers that activation succeeded.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Networking;
using JalsaNix.Styles.Helpers;
using WPFLocalizeExtension.Engine;

namespace JalsaNix.ViewModels
{
    public class LicenseViewModel : ApplicationViewModelBase
    {
        #region "Properties"

        private string _machineId;
        public string MachineId
        {
            get { return _machineId; }
            set
            {
                _machineId = value;
                RaisePropertyChanged("MachineId");
            }
        }

        private string _eMail;
        public string EMail
        {
            get { return _eMail; }
            set
            {
                _eMail = value;
                RaisePropertyChanged("EMail");
                // E-mail and name both gate activation, so each change re-evaluates the command;
                // MachineId does not, since it is only set in init.
                ActivateSoftwareCommand.RaiseCanExecuteChanged();
            }
        }

        private string _customerName;
        public string CustomerName
        {
            get { return _customerName; }
            set
            {
                _customerName = value;
                RaisePropertyChanged("CustomerName");
                ActivateSoftwareCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Replaced in init during construction; it raises no change notice, so a later replacement
        /// would not reach a binding.
        /// </summary>
        public List<Country> Countries { get; set; } = new List<Country>();

        private Country _selectedCountry;
        public Country SelectedCountry
        {
            get { return _selectedCountry; }
            set
            {
                _selectedCountry = value;
                RaisePropertyChanged("SelectedCountry");
            }
        }

        #endregion

        #region "Commands"

        /// <summary>
        /// Raised only after an activation code has been saved to the license file.
        /// </summary>
        public event EventHandler LoginCompleted;

        public RelayCommand ActivateSoftwareCommand { get; set; }
        public RelayCommand ReadRegistrationDetailCommand { get; set; }

        #endregion

        #region "Constructors"

        public LicenseViewModel() : base()
        {
            ActivateSoftwareCommand = new RelayCommand(ActivateSoftwareCommandExecute, ActivateSoftwareCommandCanExecute);
            ReadRegistrationDetailCommand = new RelayCommand(ReadRegistrationDetailCommandExecute);

            init();
        }

        #endregion

        #region "Command Execute Methods"

        private void ReadRegistrationDetailCommandExecute()
        {
            string culture = LocalizeDictionary.Instance.Culture.Name;
            // The page path includes the current culture name, e.g. en-US or it-IT.
            Process.Start("http://flightsim.example/" + culture + "/Privacy");
        }

        private bool ActivateSoftwareCommandCanExecute()
        {
            bool isEmailCorrect = !string.IsNullOrEmpty(EMail);
            bool isMachineIDSet = !string.IsNullOrEmpty(MachineId);
            bool isUserNameSet = !string.IsNullOrEmpty(CustomerName);

            if (isEmailCorrect)
            {
                isEmailCorrect = Regex.IsMatch(EMail, @"^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}" +
                                                       @"\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\" +
                                                       @".)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$");
            }

            return isEmailCorrect && isMachineIDSet && isUserNameSet;
        }

        private async void ActivateSoftwareCommandExecute()
        {
            if (string.IsNullOrEmpty(EMail))
            {
                return;
            }

            string activationCode = string.Empty;
            try
            {
                // Show the user that something is happening
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;

                var activateRequest = new ActivationLicenseRequest();
                activateRequest.Backdoor = DateTime.Now.ToItaly().ToString("yyyyMMddHH");
                activateRequest.CustomerName = CustomerName;
                activateRequest.EMail = EMail;
                activateRequest.IDVirtualAirline = 6;
                activateRequest.LicensePurchased = 0;
                activateRequest.ClientType = GetClientType();
                // The country code is sent in lower case, or null when no country is chosen.
                activateRequest.Country = SelectedCountry != null ? SelectedCountry.Code.ToLower() : null;

                // If I'm in Windows 10 version we need to associate this email to my licensing
                if (new DesktopBridge.Helpers().IsRunningAsUwp())
                {
                    // On a packaged install the customer is registered first; a code is requested
                    // only if that succeeds or the reply says the customer already exists.
                    // Otherwise activationCode stays empty and the failure message follows.
                    var response = await ApiClient.ActivateLicenseAdvancedAsync(activateRequest);
                    if (response != null && (response.Result || response.Description == "Customer already exists"))
                    {
                        activationCode = await ApiClient.GetActivationCodeAsync(EMail, MachineId);
                    }
                }
                else
                {
                    activationCode = await ApiClient.GetActivationCodeAsync(EMail, MachineId);
                }
                // Restored here on success and in the catch on failure, because the override
                // applies the wait cursor to the whole application.
                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                Mouse.OverrideCursor = null;

                // After the telemetry call and the cursor reset, the exception is rethrown, so no
                // message box is shown for it.
                throw;
            }


            // Empty means either that the server returned no code or that the packaged
            // registration step did not pass.
            if (string.IsNullOrEmpty(activationCode))
            {
                string message = SmartTranslator.Get("ActivationFailedMessage");
                ShowMessageBox(message, SmartTranslator.Get("ActivationFailedTitle"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            else
            {
                // The code is saved as it is in the license file named in the configuration,
                // replacing any earlier content.
                File.WriteAllText(LoggerConfiguration.GetConfiguration().LicenseFilename, activationCode);
                string message = SmartTranslator.Get("ActivationSuccessMessageWithMail");
                ShowMessageBox(message, SmartTranslator.Get("ActivationSuccessTitle"), MessageBoxButton.OK, MessageBoxImage.Exclamation);

                LoginCompleted?.Invoke(this, EventArgs.Empty);
            }
        }


        #endregion

        public override void init()
        {
            MachineId = LicenseManager.GetLocalHashString();

            Countries = ResourceReaderHelper.GetCountries();
        }
    }
}
