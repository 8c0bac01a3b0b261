/*
 * About window code-behind: takes the view model declared in XAML as the "viewmodel" resource and
 * binds Alt+L to its language-change command.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JalsaNix.ViewModels;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per AboutWindow.xaml
    /// </summary>
    public partial class AboutWindow : Window
    {
        public AboutViewModel ViewModel { get; private set; }
        public AboutWindow()
        {
            InitializeComponent();

            // This must follow InitializeComponent, which loads the window's XAML resources.
            ViewModel = Resources["viewmodel"] as AboutViewModel;

            InputBindings.Add(new KeyBinding(ViewModel.ChangeLanguageCommand, new KeyGesture(System.Windows.Input.Key.L, ModifierKeys.Alt)));
        }
    }
}
