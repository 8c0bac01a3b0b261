/*
 * Splash window shown by App during start-up. UpdateText replaces its single status line, and App
 * closes it before the main window opens.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace JalsaNix
{
    /// <summary>
    /// Logica di interazione per StartingWindow.xaml
    /// </summary>
    public partial class StartingWindow : Window
    {
        public StartingWindow()
        {
            InitializeComponent();
        }

        public void UpdateText(String text)
        {
            StartingText.Text = text;
        }
    }
}
