/*
 * Drives start-up while a splash window shows progress. With command-line arguments, it exports
 * plugin information and exits; otherwise it loads configuration, telemetry, language, metadata
 * and the license before opening the main window. OnStartup is async void, so the splash stays
 * responsive during the awaited metadata and license checks. On exit the plugins are disposed, and
 * for one exit code a SimConnect installer in the temp folder is removed. Unhandled dispatcher
 * exceptions are shown in a message box and marked handled, so the program keeps running.
 */
using FlightSimulatorManager.Services;
using GalaSoft.MvvmLight.Threading;
using System;
using System.Configuration;
using System.Linq;
using System.Windows;
using ZalsaZa.PluginInterface;
using JalsaNix.DomainModel;
using JalsaNix.Helpers;
using JalsaNix.Styles.Helpers;
using JalsaNix.ViewModels;
using WPFLocalizeExtension.Engine;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per App.xaml
    /// </summary>
    public partial class App : Application
    {
        protected override async void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            StartingWindow starting = new StartingWindow();
            starting.Show();

            starting.UpdateText("...starting...");

            // Any command-line argument switches to the plugin-info export path. That path shows
            // no main window and ends the program once the export has run.
            if (e.Args.Length > 0)
            {
                manageInputArgs(e.Args);
                Shutdown();
            }
            else
            {
                starting.UpdateText("...loading configuration...");
                LoggerConfiguration configuration = LoggerConfiguration.GetConfiguration();
                TelemetryHelper.SetTelemetry(configuration.Telemetry);
                TelemetryHelper.TrackEvent("FlightSim Logger starting.");
                TelemetryHelper.TrackEvent("Configuration loaded.", "License", configuration.LicenseMail);

                starting.UpdateText("...setting language...");
                LocalizeDictionary.Instance.Culture = new System.Globalization.CultureInfo(configuration.Language);

                // With explicit shutdown, closing the splash window does not end the application.
                // Shutdown must then be called explicitly, as the else branch below and
                // MainWindow's closing handler do.
                this.ShutdownMode = ShutdownMode.OnExplicitShutdown;
                this.DispatcherUnhandledException += App_DispatcherUnhandledException;
                starting.UpdateText("...checking metadata...");
                // This is awaited before the license check and the main window, so metadata such
                // as the SimConnect info address is already loaded when later windows read
                // Metadata.Instance.
                await Metadata.GetAsync();

                starting.UpdateText("...checking license...");

                bool ok = await LicenseManager.CheckLicenseAsync(configuration.LicenseFilename, starting);

                starting.UpdateText("...initialization completed...");

                starting.Close();

                if (ok)
                {
                    MainWindow wnd = new MainWindow();
                    // ShowDialog blocks here until the main window closes.
                    wnd.ShowDialog();
                }
                else
                {
                    Shutdown();
                }
            }
        }

        /// <summary>
        /// Handles only arguments shaped like "xxGeneratePluginsInfo:folder". The name is read from
        /// index 2 up to the first colon, so the two leading characters are skipped unchecked.
        /// Example: "--GeneratePluginsInfo:C:\Plugins" gives v = 21, name "GeneratePluginsInfo" and
        /// folder "C:\Plugins". Arguments without a colon give v = -1 and are ignored, and the
        /// return stops after the first match.
        /// </summary>
        private void manageInputArgs(string[] args)
        {
            foreach (string arg in args)
            {
                int v = arg.IndexOf(":");
                if (v >= 2 && arg.Substring(2, v - 2) == "GeneratePluginsInfo")
                {
                    // Plugins get an empty parameter set here, unlike in MainWindow, which passes
                    // the connector and configuration.
                    PluginInitParameters parameters = new PluginInitParameters();
                    PluginsHelper.Init(arg.Substring(v + 1), parameters);
                    Console.WriteLine(String.Format("Plugins detected: {0}", PluginsHelper.PluginEngine.Plugins.Count));

                    if (PluginsHelper.PluginEngine.Plugins.Count > 0)
                    {
                        foreach(var plugin in PluginsHelper.PluginEngine.Plugins)
                        {
                            Console.WriteLine(plugin.DisplayName + " (v." + plugin.Version + ") - " + plugin.Description);
                        }
                    }

                    // The XML is written into the plugin engine's base directory.
                    PluginsHelper.Export(PluginsHelper.PluginEngine.BaseDirectory + "\\PluginsInfo.xml");
                    return;
                }
            }
        }

        protected override void OnExit(ExitEventArgs e)
        {
            PluginsHelper.Dispose();

            if (e.ApplicationExitCode == 62615)
            {
                deleteTempSimConnect();
            }

            base.OnExit(e);
        }

        private void App_DispatcherUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            MessageBox.Show(e.Exception.Message, "Critical Error!", MessageBoxButton.OK, MessageBoxImage.Error);
            // Marking the exception handled keeps the dispatcher running instead of letting the
            // process terminate.
            e.Handled = true;
        }

        private void deleteTempSimConnect()
        {
            // Failures are only reported to telemetry, so the rest of OnExit still runs.
            try
            {
                String filePath = System.IO.Path.GetTempPath() + @"\SimConnect.msi";
                if (System.IO.File.Exists(filePath))
                {
                    System.IO.File.Delete(filePath);
                }
            }
            catch (Exception exc)
            {
                TelemetryHelper.TrackException(exc);
            }
        }
    }
}
