/*
 * Provides one process-wide event that any code can raise with an optional source, info text and
 * parameter. The sender is always null, so handlers can tell origins apart only through Source.
 */
using System;

namespace ZalsaZa.PluginInterface {
    public class PluginEventArgs {
        public string Source { get; set; }
        public string Info { get; set; }
        public object Parameter { get; set; }
    }

    public static class EventBroker {
        public static event EventHandler<PluginEventArgs> PluginEventOccurred;

        public static void Fire() {
            // Handlers receive args with every field null.
            PluginEventOccurred?.Invoke(null, new PluginEventArgs());
        }

        public static void Fire(PluginEventArgs eventArgs) {
            PluginEventOccurred?.Invoke(null, eventArgs);
        }

        public static void Fire(string source) {
            // Args are built only when at least one handler is subscribed.
            if(PluginEventOccurred != null) {
                PluginEventArgs args = new PluginEventArgs();
                args.Source = source;
                PluginEventOccurred.Invoke(null, args);
            }
        }

        public static void Fire(string source, string info) {
            if (PluginEventOccurred != null) {
                PluginEventArgs args = new PluginEventArgs();
                args.Source = source;
                args.Info = info;
                PluginEventOccurred.Invoke(null, args);
            }
        }

        public static void Fire(string source, string info, object parameter) {
            if (PluginEventOccurred != null) {
                PluginEventArgs args = new PluginEventArgs();
                args.Source = source;
                args.Info = info;
                args.Parameter = parameter;
                PluginEventOccurred.Invoke(null, args);
            }
        }


    }
}
