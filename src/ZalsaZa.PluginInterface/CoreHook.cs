using System.Collections.Generic;

namespace ZalsaZa.PluginInterface {
    /// <summary>
    /// Static registry through which the core exposes UI hosts to plugins.
    /// </summary>
    public static class CoreHook {

        /// <summary>
        /// Collection in which the core is adding Views are Buttons Plugins need to inject in the UI
        /// </summary>
        public static Dictionary<string, IUserInterface> InjectUI { get; set; }

        /// <summary>
        /// Filled before first use, so plugins can query it safely even when the core has
        /// registered nothing yet.
        /// </summary>
        static CoreHook() {
            InjectUI = new Dictionary<string, IUserInterface>();
        }
    }
}
