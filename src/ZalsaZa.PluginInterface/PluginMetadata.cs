using System;
using System.Collections.Generic;

namespace ZalsaZa.PluginInterface {
    /// <summary>
    /// Key-value bag from the core; plugins read it through GetInitParameter.
    /// </summary>
    public class PluginInitParameters : Dictionary<string, Object> {
    }

    /// <summary>
    /// Collected by PluginEngine from attributes on each plugin class.
    /// </summary>
    public class PluginMetadata {
        public string DisplayName { get; set; }
        public string Description { get; set; }
        
        /// <summary>
        /// represents if the plugin does create some ui items. Such as buttons or menu items.
        /// When plugins are supposed to be invisible the property is set to false.
        /// </summary>
        public bool UI { get; set; }

        /// <summary>
        /// spefifies the order in which the plugin should be visible in ui.
        /// </summary>
        public int Order { get; set; }

        /// <summary>
        /// represents if the plugin does support a Settings-window. 
        /// </summary>
        public bool SupportsSettings { get; set; }

        /// <summary>
        /// Gets or sets the name of the parent menu the plugin should be shown at.
        /// </summary>
        public string ParentMenu { get; set; }

        /// <summary>
        /// Gets or sets the version number in format 'Major.Minor.Build.Revision' of the plugin.
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// Full path of the .pfs file; used to create instances and settings windows.
        /// </summary>
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }

        /// <summary>
        /// Returns null when no DisplayName attribute was present.
        /// </summary>
        public override string ToString() {
            return DisplayName;
        }
    }
}
