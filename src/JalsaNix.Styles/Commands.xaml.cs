/*
 * Provides static window commands and a custom message box for the styled windows, each acting on
 * a window that GetLastWindow picks from the end of Application.Current.Windows. The commands and
 * DragWindow resolve their target when they run, so they act on whichever non-skipped window is
 * newest at that moment.
 */
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System.Windows.Input;
using JalsaNix.Styles.Helpers;

namespace JalsaNix.Styles
{
    public partial class Commands : ResourceDictionary
    {
        #region Commands
        public static readonly RelayCommand CloseCommand = new RelayCommand(() =>
        {
            GetLastWindow().Close();
        });

        public static readonly RelayCommand MinimizeCommand = new RelayCommand(() =>
        {
            GetLastWindow().WindowState = WindowState.Minimized;
        });

        public static readonly RelayCommand MaximizeCommand = new RelayCommand(() =>
        {
            GetLastWindow().WindowState = WindowState.Maximized;
        });
        #endregion

        #region Custom dialogs
        public static MessageBoxResult ShowMessageBox(string text, string title, MessageBoxButton buttons, MessageBoxImage image)
        {
            // Turns literal backslash-r and backslash-n pairs into real line breaks, so a stored
            // "Line1\\nLine2" shows on two lines.
            text = text.Replace("\\r", "\r").Replace("\\n", "\n");
            var dialog = new GenericDialogWindow(title, text, image, buttons);
            // The new dialog is already the last entry in Windows, so Count - 2 is the window
            // opened before it.
            dialog.Owner = Application.Current.Windows[Application.Current.Windows.Count - 2];
            dialog.ShowDialog();
            return dialog.Result;
        }
        #endregion

        #region Window dragging
        void DragWindow(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                GetLastWindow().DragMove();
            }
        }

        public static Window GetLastWindow()
        {
            Window lastWindow = null;
            int index = 1;
            do
            {
                // Walks back from the newest window, skipping any whose string form starts with
                // "Microsoft".
                lastWindow = Application.Current.Windows[Application.Current.Windows.Count - index];
                index++;
            } while (lastWindow.ToString().StartsWith("Microsoft"));
            return lastWindow;
        } 
        #endregion
    }
}
