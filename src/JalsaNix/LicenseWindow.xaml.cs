/*
 * License dialog code-behind: it binds the "viewmodel" resource and Alt+L, and closes with a true
 * result when the view model raises LoginCompleted.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per LicenseWindow.xaml
    /// </summary>
    public partial class LicenseWindow : Window
    {
        public LicenseViewModel ViewModel { get; private set; }

        public LicenseWindow()
        {
            InitializeComponent();

            ViewModel = Resources["viewmodel"] as LicenseViewModel;
            ViewModel.LoginCompleted += ViewModel_LoginCompleted;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));
        }

        private void ViewModel_LoginCompleted(object sender, EventArgs e)
        {
            // Setting DialogResult closes a window shown with ShowDialog and makes that call
            // return true. On a window opened with Show, setting it throws
            // InvalidOperationException.
            DialogResult = true;
        }
    }
}
