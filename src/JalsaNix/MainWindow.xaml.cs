/*
 * Main window. It registers itself with CoreHook as the "CoreWindow" user interface, initialises
 * plugins from the configured standard folder with the view model's connector and configuration,
 * and offers toolbar and panel slots through IUserInterface. Closing is refused while logging,
 * mailing or uploading is in progress. Otherwise it shuts the application down, which App needs
 * because it runs in explicit shutdown mode.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ZalsaZa.PluginInterface;
using JalsaNix.ViewModels;
using JalsaNix.Helpers;
using JalsaNix.Styles.Helpers;
using JalsaNix.DomainModel;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, IUserInterface
    {
        public MainViewModel ViewModel { get; private set; }

        public MainWindow()
        {
            InitializeComponent();

            ViewModel = Resources[ "viewmodel" ] as MainViewModel;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));

            Closing += Window_Closing;

            CoreHook.InjectUI.Add("CoreWindow", this);

            //-- init plugins
            PluginInitParameters parameters = new PluginInitParameters
            {
                { "Connector", ViewModel.Connector },
                { "Configuration", ViewModel.Configuration }
            };

            // PluginsHelper.Init must run before ViewModel.InitPlugins, and both must come after
            // the view model is read from resources, since the parameters use its connector and
            // configuration.
            PluginsHelper.Init(LoggerConfiguration.GetConfiguration().StandardFolder, parameters);
            ViewModel.InitPlugins();

            // The SimConnect prompt waits for Loaded, so its owner window is already shown when
            // the dialog opens.
            this.Loaded += delegate
            {
                if (ViewModel.MissingSimConnect)
                {
                    MissingSimConnectWindow wnd = new MissingSimConnectWindow { Owner = this };
                    wnd.ShowDialog();
                }
            };
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (ViewModel != null)
            {
                e.Cancel = ViewModel.LoggerStarted || ViewModel.SendingMail || ViewModel.UploadingFile;
            }

            if (!e.Cancel)
            {
                Application.Current.Shutdown();
            }
        }

        /// <summary>
        /// Items that are not UIElements are silently ignored; accepted ones are docked to the
        /// right of the plugin toolbar.
        /// </summary>
        public void AddToToolbar(object item)
        {
            if (item is UIElement)
            {
                UIElement element = (UIElement)item;
                element.SetValue(DockPanel.DockProperty, Dock.Right);
                PluginsToolbar.Children.Add(element);
            }
        }

        /// <summary>
        /// Items that are not UIElements are silently ignored.
        /// </summary>
        public void AddToPanel(object item)
        {
            if (item is UIElement)
            {
                UIElement element = (UIElement)item;
                PluginsPanel.Children.Add(element);
            }
        }
    }
}
