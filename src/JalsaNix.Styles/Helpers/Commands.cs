/*
 * Resolves the target window for static close, minimize, maximize and drag actions by scanning
 * Application.Current.Windows from the newest entry backward, and applies each action to the
 * window found at the moment it runs.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Windows;
using System.Windows.Input;

namespace JalsaNix.Styles.Helpers
{
    /// <summary>
    /// Twin of the resource-dictionary Commands. This version looks only for windows whose type
    /// name starts with "ZalsaZa".
    /// </summary>
    internal class Commands
    {
        #region Window management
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

        void DragWindow(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                GetLastWindow().DragMove();
            }
        }

        public static Window GetLastWindow()
        {
            Window lastWindow;
            int i = 0;
            do
            {
                // Incrementing before the index read makes the first candidate Count - 1, the
                // newest window; the loop stops at the first match, unlike the twin, which stops
                // at the first non-match.
                i++;
                lastWindow = Application.Current.Windows[Application.Current.Windows.Count - i];
            } while (!lastWindow.ToString().StartsWith("ZalsaZa"));
            return lastWindow;
        } 
        #endregion
    }
}
