using System;
using System.Threading.Tasks;

namespace ZalsaZa.PluginInterface {

    /// <summary>
    /// Contract the core calls; plugins still have to derive from BasePlugin to be loaded.
    /// </summary>
    public interface IPlugin : IDisposable {
        /// <summary>
        /// PluginMetadata injected by the core. Plugin developer should not set this property !!!
        /// </summary>
        PluginMetadata Metadata { get; set; }

        /// <summary>
        /// Called at the startup of the core. This enables the plugin to initialize all used modules.
        /// I.e.: show or hide sidebar, button, ...
        /// </summary>
        /// <param name="parameters">Collection of paramaters injected on core side.</param>
        /// <returns>task result of the operation</returns>
        Task<PluginResult> InitAsync(PluginInitParameters parameters);

        /// <summary>
        /// Execution command from core, by usage of the plugin itself.
        /// </summary>
        /// <param name="parameter">Object as an additional injected parameter.</param>
        /// <returns>task result of the operation</returns>
        Task<PluginResult> ExecuteAsync(object parameter);

        /// <summary>
        /// Check for valid permissions to take off.
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns>true if taking off is permitted, false if not.</returns>
        Task<bool> CheckForTakeOffAsync(object parameter);

        /// <summary>
        /// Check for valid permissions to land on current airport.
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns>true if landing is permitted, false if not.</returns>
        Task<bool> CheckForLandingAsync(object parameter);

    }
}
