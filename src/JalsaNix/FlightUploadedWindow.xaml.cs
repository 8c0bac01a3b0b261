/*
 * Shows the result of a flight-log upload. The constructor hands the request and response to the
 * view model and calls its init, while a messenger subscription lets plugin events fill in an ID
 * and link afterwards. The subscription is made before InitializeComponent and removed in
 * OnClosed, so a closed window stops receiving events.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;
using ZalsaZa.PluginInterface;
using JalsaNix.Networking;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per FlightUploadedWindow.xaml
    /// </summary>
    public partial class FlightUploadedWindow : Window
    {
        public FlightUploadedViewModel ViewModel { get; set; }

        public FlightUploadedWindow(SaveFlightLogRequest request, SaveFlightLogResponse response)
        {
            Messenger.Default.Register<PluginEvent>(this, managePluginEvent);

            InitializeComponent();

            ViewModel = Resources["viewmodel"] as FlightUploadedViewModel;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));

            ViewModel.Request = request;
            ViewModel.Response = response;
            ViewModel.init();
        }

        private void managePluginEvent(PluginEvent obj)
        {
            // The messenger calls handlers on the sender's thread, so Invoke moves the view-model
            // update onto this window's UI thread.
            Dispatcher.Invoke(() =>
            {
                if (obj != null && obj.NotificationContent != null)
                {
                    NotificationContent content = obj.NotificationContent;

                    // Only notifications with exactly two parameters are used: the first becomes
                    // the ID and the second the link. Any other shape is ignored.
                    if (content.Parameters != null && content.Parameters.Count == 2)
                    {
                        ViewModel.ID = content.Parameters[0].ToString();
                        ViewModel.Link = content.Parameters[1].ToString();
                    }
                }
            });
        }

        protected override void OnClosed(EventArgs e)
        {
            Messenger.Default.Unregister<PluginEvent>(this, managePluginEvent);

            base.OnClosed(e);
        }
    }
}
