/*
 * A notification's title, body, kind and extra string parameters, as carried by PluginEvent.
 */
using System.Collections.Generic;

namespace ZalsaZa.PluginInterface {
    public class NotificationContent {
        public string Title { get; set; }
        public string Content { get; set; }
        public NotificationTypes Type { get; set; }

        public List<string> Parameters { get; set; }
    }
}
