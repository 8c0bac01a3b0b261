/*
 * Dialog shown when SimConnect is missing. Besides the usual view-model and Alt+L wiring, clicking
 * its text opens the information address supplied by the loaded metadata.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JalsaNix.DomainModel;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per MissingSimConnectWindow.xaml
    /// </summary>
    public partial class MissingSimConnectWindow : Window
    {
        public MissingSimConnectViewModel ViewModel { get; set; }

        public MissingSimConnectWindow()
        {
            InitializeComponent();

            ViewModel = Resources["viewmodel"] as MissingSimConnectViewModel;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));
        }

        /// <summary>
        /// Nothing happens when the metadata holds no address. Process.Start receives the URL
        /// itself, so opening it depends on shell execution.
        /// </summary>
        private void TextBlock_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (!String.IsNullOrEmpty(Metadata.Instance.SimConnectUrlInfo))
            {
                Process.Start(Metadata.Instance.SimConnectUrlInfo);
            }
        }
    }
}
