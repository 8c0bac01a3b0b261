/*
 * Settings window code-behind: it takes the view model from the "viewmodel" resource and adds the
 * Alt+L language shortcut. The window closes itself once the view model reports the settings
 * saved, and a text link opens a fixed download page.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per SettingsWindow.xaml
    /// </summary>
    public partial class SettingsWindow : Window
    {
        public SettingsViewModel ViewModel { get; private set; }

        public SettingsWindow()
        {
            InitializeComponent();

            ViewModel = Resources["viewmodel"] as SettingsViewModel;
            ViewModel.SettingsSaved += ViewModel_SettingsSaved;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));
        }

        private void ViewModel_SettingsSaved(object sender, EventArgs e)
        {
            // DialogResult is never set, so a caller that opened this window with ShowDialog gets
            // false even after a save.
            Close();
        }

        private void TextBlock_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // The address is fixed in code, not read from metadata as in the SimConnect window.
            Process.Start("http://download.example/download.aspx?ID=20");
        }
    }
}
