/*
 * Default plugin base in which every IPlugin member succeeds or does nothing, and InitAsync stores
 * the parameters the core passes in. Helper methods forward UI items to the host registered as
 * "CoreWindow" in CoreHook.InjectUI. ShowSettings looks in the plugin's assembly for a type whose
 * name contains "settingswindow", creates it from Metadata.AssemblyName and shows it modally if it
 * is a Window, so Metadata must already be set.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;


namespace ZalsaZa.PluginInterface {

    public class BasePlugin : IPlugin {

        public PluginMetadata Metadata { get; set; }

        public PluginInitParameters InitParameters { get; private set; }

        public virtual void Dispose() {
        }

        /// <summary>
        /// Completes synchronously with the shared Success instance; plugins override this to do
        /// real work.
        /// </summary>
        public virtual async Task<PluginResult> ExecuteAsync(Object parameter) {
            return PluginResult.Success;
        }

        public virtual async Task<PluginResult> InitAsync(PluginInitParameters parameters) {
            InitParameters = parameters;
            return PluginResult.Success;
        }

        public virtual string SetupCaption() {
            return null;
        }

        public void AddToPluginsToolbar(object item) {
            // Items are dropped silently when the core has not registered a "CoreWindow" host.
            if (CoreHook.InjectUI.ContainsKey("CoreWindow")) {
                CoreHook.InjectUI["CoreWindow"].AddToToolbar(item);
            }
        }

        public void AddToPluginsPanel(object item) {
            if (CoreHook.InjectUI.ContainsKey("CoreWindow")) {
                CoreHook.InjectUI["CoreWindow"].AddToPanel(item);
            }
        }

        /// <summary>
        /// Show the Settings dialog of the plugin (when supported).
        /// </summary>
        public virtual void ShowSettings() {
            // Any failure, such as a null Metadata or a throwing constructor, is swallowed and no
            // dialog appears.
            try {
                // create instance of loadable assembly
                var settingsType = Assembly.GetAssembly(this.GetType()).GetTypes()
                    .FirstOrDefault(t => t.Name.ToLower().Contains("settingswindow"));

                // The name test is case-insensitive and takes the first match, the same test
                // PluginEngine uses to set SupportsSettings.
                if(settingsType != null) { 
                    var obj = AppDomain.CurrentDomain.CreateInstanceFrom(Metadata.AssemblyName, settingsType.FullName).Unwrap();

                    // invoke method 
                    if (obj is Window) {
                        ((Window)obj).ShowDialog();
                    }
                }
            } catch (Exception) {
            }
        }

        /// <summary>
        /// Needs InitAsync to have run first, because InitParameters is null before it. Returns
        /// null when the key is missing or the value is not a T.
        /// </summary>
        public virtual T GetInitParameter<T>(string key) where T : class {
            if (InitParameters.ContainsKey(key)) {
                return InitParameters[key] as T;
            } else {
                return default(T);
            }
        }

        /// <summary>
        /// By default the plugin permits both take-off and landing.
        /// </summary>
        public virtual Task<bool> CheckForTakeOffAsync(object parameter) {
            return Task.FromResult(true);
        }

        public virtual Task<bool> CheckForLandingAsync(object parameter) {
            return Task.FromResult(true);
        }
    }
}
