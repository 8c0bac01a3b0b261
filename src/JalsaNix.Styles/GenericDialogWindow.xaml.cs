/*
 * Shows a modal message dialog with either Yes/No or OK buttons and records in Result which button
 * closed it, which ShowMessageBox reads after ShowDialog returns. Each click handler sets Result
 * before calling Close, and the key handler closes with None.
 */
using System.Windows;
using System.Windows.Input;

namespace JalsaNix.Styles
{
    public partial class GenericDialogWindow : Window
    {
        /// <summary>
        /// Stays None unless Yes, No or OK is clicked or a value is assigned elsewhere.
        /// </summary>
        public MessageBoxResult Result { get; private set; }

        /// <summary>
        /// Leaves the title, text and button panels as defined in the markup.
        /// </summary>
        public GenericDialogWindow()
        {
            InitializeComponent();
        }

        public GenericDialogWindow(string title, string text, MessageBoxImage image, MessageBoxButton buttons)
        {
            InitializeComponent();

            Title = title;
            DialogText.Text = text;

            // Only YesNo and OK switch panels; OKCancel or YesNoCancel leave both panels at their
            // markup visibility, and no Cancel result is ever set.
            switch (buttons)
            {
                case MessageBoxButton.YesNo:
                    YesNoPanel.Visibility = Visibility.Visible;
                    OkPanel.Visibility = Visibility.Collapsed;
                    break;
                case MessageBoxButton.OK:
                    YesNoPanel.Visibility = Visibility.Collapsed;
                    OkPanel.Visibility = Visibility.Visible;
                    break;
            }
        }

        #region Buttons management
        private void YesButton_Click(object sender, RoutedEventArgs e)
        {
            Result = MessageBoxResult.Yes;
            // Result must be set before Close, because ShowDialog returns on close and the caller
            // reads Result right after.
            Close();
        }

        private void NoButton_Click(object sender, RoutedEventArgs e)
        {
            Result = MessageBoxResult.No;
            Close();
        }

        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            Result = MessageBoxResult.OK;
            Close();
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            // Escape, Space and Return close the window with the result None.
            if (e.Key == Key.Escape || e.Key == Key.Space || e.Key == Key.Return)
            {
                Result = MessageBoxResult.None;
                Close();
            }
        } 
        #endregion
    }
}
