namespace JalsaNix.Helpers
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading.Tasks;
    using System.Windows;
    using JalsaNix.DomainModel;
    using JalsaNix.Networking;
    using JalsaNix.Styles.Helpers;
    using JalsaNix.ViewModels;

    public enum TitleStyles
    {
        Standard,
        StandardWithPlugins
    }

    /// <summary>
    /// The licence check at start-up: only the web API's confirmation of the licence lets the
    /// program start.
    /// </summary>
    public static class LicenseManager
    {
        #region Public Properties
        /// <summary>
        /// The customer's state as the last ping answered it.
        /// </summary>
        public static AdditionalInfos AdditionalInfo { get; private set; } = AdditionalInfos.CustomerNotFound;

        /// <summary>
        /// The version the customer ping reports.
        /// </summary>
        public static string SoftwareVersion
        {
            get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(); }
        }
        #endregion

        #region Public Methods
        public static string GetTitle(TitleStyles style)
        {
            string title = string.Format("{0} {1}", LoggerConfiguration.APPLICATION_NAME_LONG, Assembly.GetExecutingAssembly().GetName().Version.ToString(3));
            if (style == TitleStyles.StandardWithPlugins && PluginsHelper.PluginEngine != null && PluginsHelper.PluginEngine.Plugins.Count > 0)
            {
                title += string.Format(" + {0} Plugins", PluginsHelper.PluginEngine.Plugins.Count);
            }
            return title;
        }

        /// <summary>
        /// The machine code the user sees and sends for activation: a hash of this machine's
        /// identity, in groups of five characters.
        /// </summary>
        public static string GetLocalHashString()
        {
            string identity = string.Join("|", Environment.MachineName, Environment.ProcessorCount, Environment.OSVersion.Platform, Environment.Is64BitOperatingSystem);
            byte[] hash;
            using (SHA1 sha = SHA1.Create())
            {
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(identity));
            }
            string code = BitConverter.ToString(hash, 0, 10).Replace("-", string.Empty);
            return string.Join("-", code.Substring(0, 5), code.Substring(5, 5), code.Substring(10, 5), code.Substring(15, 5));
        }

        /// <summary>
        /// Without a licence file the licence window asks for an activation first. The licence is
        /// then confirmed with the web API; a refusal, an unknown customer or no answer gives false.
        /// </summary>
        public static async Task<bool> CheckLicenseAsync(string licenseFilename, StartingWindow starting)
        {
            try
            {
                if (!File.Exists(licenseFilename))
                {
                    starting.UpdateText("...registration required...");
                    LicenseWindow licenseWindow = new LicenseWindow();
                    // Only a successful activation, which writes the licence file, goes on.
                    if (licenseWindow.ShowDialog() != true || !File.Exists(licenseFilename))
                    {
                        return false;
                    }
                }

                string activationCode = File.ReadAllText(licenseFilename);
                string[] license = activationCode.Split('|');
                string mail = license.Length == 4 ? license[1] : string.Empty;

                starting.UpdateText("...verifying license...");
                string information = await ApplicationViewModelBase.ApiClient.GetLicenseInformationAsync(activationCode);
                if (string.IsNullOrEmpty(information))
                {
                    MessageBox.Show(SmartTranslator.Get("ProductLicenseNotFound"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                starting.UpdateText("...contacting server...");
                PingFromCustomerResponse ping = await ApplicationViewModelBase.ApiClient.PingFromCustomerAsync(new PingFromCustomerRequest
                {
                    EMail = mail,
                    SoftwareVersion = LicenseManager.SoftwareVersion
                });
                if (ping == null)
                {
                    MessageBox.Show(SmartTranslator.Get("ErrorDuringContactToServer"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                AdditionalInfo = ping.AdditionalInfo;
                if (!ping.Success || ping.AdditionalInfo == AdditionalInfos.CustomerNotFound)
                {
                    MessageBox.Show(SmartTranslator.Get("ProductLicenseNotFound"), SmartTranslator.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                if (ping.AdditionalInfo == AdditionalInfos.EmailNotConfirmed && Metadata.Instance.EMailNotConfirmedAdvice)
                {
                    MessageBox.Show(SmartTranslator.Get("WarningMailNotConfirmed"), SmartTranslator.Get("Warning"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }

                TelemetryHelper.TrackEvent("License verified.", "License", mail);
                return true;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return false;
            }
        }
        #endregion
    }
}
