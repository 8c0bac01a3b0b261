/*
 * Contest configuration window code-behind: it wires the XAML "viewmodel" resource and the Alt+L
 * language shortcut, and reloads contest information when a tab gets focus.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per ConfigureContestWindow.xaml
    /// </summary>
    public partial class ConfigureContestWindow : Window
    {
        public ConfigureContestViewModel ViewModel { get; private set; }
        public ConfigureContestWindow()
        {
            InitializeComponent();

            ViewModel = Resources["viewmodel"] as ConfigureContestViewModel;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));
        }

        /// <summary>
        /// GotFocus is a bubbling routed event, so this runs whenever the tab or any control inside
        /// it gains focus. The information is therefore reloaded repeatedly rather than once.
        /// </summary>
        private void TabItem_GotFocus(object sender, RoutedEventArgs e)
        {
            ViewModel.LoadContestInformation();
        }
    }
}
