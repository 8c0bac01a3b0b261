namespace ZalsaZa.PluginInterface {
    public class PluginResult {
        /// <summary>
        /// Use this property to hold contentual data the plugin is returning for its execution.
        /// I.e.: a plugin to load specific Window could pass back the window object (by using Window-Service)
        /// </summary>
        public object Content { get; set; } = new object();

        /// <summary>
        /// One shared instance; a plugin that sets Content on it changes it for every caller.
        /// </summary>
        public static PluginResult Success { get; private set; } = new PluginResult();
    }
}
