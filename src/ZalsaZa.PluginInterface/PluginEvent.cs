using System;
using System.Collections.Generic;

namespace ZalsaZa.PluginInterface {

    public class PluginEvent {
        public PluginMetadata Metadata { get; private set; }

        public string EventName { get; private set; }

        public NotificationContent NotificationContent { get; set; }

        public PluginEvent(PluginMetadata pmd, string eventName) {
            Metadata = pmd;
            EventName = eventName;
        }

        /// <summary>
        /// Event will be raised when core will generate a log file to save it in zip file.
        /// 
        /// The content of the IList<string> will be moved into the zip file.
        /// </summary>
        public static event EventHandler<FlightLogFileGeneratingEventArgs> FlightLogFileGenerating;
        /// <summary>
        /// Handlers add their own paths to filesInZip; the list itself is passed on, so the caller
        /// sees those additions.
        /// </summary>
        public static void RaiseFlightLogFileGenerating(object sender, List<string> filesInZip) {
            var e = new FlightLogFileGeneratingEventArgs {
                FilesInZip = filesInZip
            };
            FlightLogFileGenerating?.Invoke(sender, e);
        }

        public static event EventHandler FlightLogRecordStarted;
        public static void RaiseFlightLogRecordStarted(object sender) {
            FlightLogRecordStarted?.Invoke(sender, EventArgs.Empty);
        }


        /// <summary>
        /// Old and New carry the previous and current flight rule as text.
        /// </summary>
        public static event EventHandler<FlightRuleChangedEventArgs> FlightRuleChanged;
        public static void RaiseFlightRuleChanged(object sender, FlightRuleChangedEventArgs args) {
            FlightRuleChanged?.Invoke(sender, args);
        }
    }

    public class FlightLogFileGeneratingEventArgs {
        /// <summary>
        /// The filenames of the files that should be in the zip file.
        /// A plugin can add own files that generates to this list to have them automatically be added to the zip file.
        /// </summary>
        public List<string> FilesInZip { get; set; }
    }

    public class FlightRuleChangedEventArgs {
        public string Old { get; set; }
        public string New { get; set; }
    }
}
