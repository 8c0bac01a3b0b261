/*
 * Defines attached Command and CommandParameter properties that make a FrameworkElement run an
 * ICommand on a left mouse press. Setting Command calls setup, which hooks MouseLeftButtonDown;
 * the handler reads both properties at press time, so a changed parameter needs no rehooking.
 */
using System.Windows;
using System.Windows.Input;

namespace JalsaNix.Styles.Helpers
{
    public class FrameworkElementHelper
    {
        /// <summary>
        /// Clearing Command to null still runs setup and keeps the handler attached; the handler's
        /// null check then makes presses do nothing.
        /// </summary>
        public static readonly DependencyProperty CommandProperty =
        DependencyProperty.RegisterAttached("Command", typeof(ICommand), typeof(FrameworkElementHelper), new PropertyMetadata(null, new PropertyChangedCallback(setup)));
        /// <summary>
        /// Has no change callback, so setting only a parameter without Command hooks no event.
        /// </summary>
        public static readonly DependencyProperty CommandParameterProperty =
        DependencyProperty.RegisterAttached("CommandParameter", typeof(object), typeof(FrameworkElementHelper), new PropertyMetadata(null));
        public static ICommand GetCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(CommandProperty);
        }
        public static void SetCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(CommandProperty, value);
        }
        public static object GetCommandParameter(DependencyObject obj)
        {
            return obj.GetValue(CommandParameterProperty);
        }
        public static void SetCommandParameter(DependencyObject obj, object value)
        {
            obj.SetValue(CommandParameterProperty, value);
        }
        /// <summary>
        /// Runs on every change of Command. The handler is removed before it is added, so an
        /// element holds it once however often Command changes. A target that is not a
        /// FrameworkElement is left alone.
        /// </summary>
        private static void setup(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            FrameworkElement frmElem = d as FrameworkElement;
            if (frmElem == null) return;
            frmElem.MouseLeftButtonDown -= new MouseButtonEventHandler(Fe_MouseLeftButtonDown);
            frmElem.MouseLeftButtonDown += new MouseButtonEventHandler(Fe_MouseLeftButtonDown);
        }
        private static void Fe_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            FrameworkElement senderElement = sender as FrameworkElement;
            // Both values are read from the sender, the element the handler was attached to, so
            // one static handler serves every element.
            ICommand command = GetCommand(senderElement);
            object commandArgs = GetCommandParameter(senderElement);
            // CanExecute gets the same parameter as Execute; the event is not marked handled, so
            // it keeps routing after the command runs.
            if (command != null && command.CanExecute(commandArgs))
                command.Execute(commandArgs);
        }
    }
}
