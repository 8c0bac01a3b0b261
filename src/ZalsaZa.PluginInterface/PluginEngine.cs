/*
 * Discovers plugins when it is constructed. It searches every subfolder of the base directory for
 * files with the pfs extension and loads each one as an assembly. For every class implementing
 * IPlugin, it records a PluginMetadata filled from the class's attributes, then creates and
 * initializes an instance. A temporary AssemblyResolve handler lets dependencies load from plugin
 * folders during the scan. Plugins lists every class found, while PluginInstances lists only those
 * that were created.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace ZalsaZa.PluginInterface {
    public class PluginEngine {

        private static Type pluginInterfaceType = typeof(IPlugin);
        private static Type descriptionAttributeType = typeof(DescriptionAttribute);
        private static Type displayNameAttributeType = typeof(DisplayNameAttribute);
        private static Type editorBrowsableAttributeType = typeof(EditorBrowsableAttribute);
        private static Type orderAttributeType = typeof(OrderAttribute);
        private static Type categoryAttributeType = typeof(CategoryAttribute);
        private static Type pluginVersionAttributeType = typeof(PluginVersionAttribute);
        /// <summary>
        /// The extension is stored without its dot; the search pattern adds "*.".
        /// </summary>
        public readonly string PLUGIN_FILE_EXTENSION = "pfs";
        public string BaseDirectory { get; private set; }
        public List<BasePlugin> PluginInstances { get; set; } = new List<BasePlugin>();
        public List<PluginMetadata> Plugins { get; set; } = new List<PluginMetadata>();

        public List<PluginMetadata> PluginsWithUI {
            get {
                // Plugins without an OrderAttribute get Order 0. OrderBy is stable, so equal
                // orders keep their discovery order, e.g. orders 2, 0, 0 come out as the two zeros
                // first, then 2.
                return Plugins.Where(p => p.UI).OrderBy(p => p.Order).ToList();
            }
        }

        public PluginEngine(string baseDirectory, PluginInitParameters parameters) {

            DirectoryInfo di = new DirectoryInfo(baseDirectory);

            // For a missing directory nothing loads, BaseDirectory stays null and both lists stay
            // empty.
            if (di.Exists) {
                BaseDirectory = di.FullName;

                var files = di.GetFiles("*." + PLUGIN_FILE_EXTENSION, SearchOption.AllDirectories);

                AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(AssemblyDependencyResolver.CurrentDomain_AssemblyResolve);

                if (files != null && files.Length > 0) {

                    foreach (var file in files) {
                        // Exact string comparison: files lying directly in the base directory are
                        // skipped, while files at any depth below it are kept.
                        if (!file.DirectoryName.Equals(BaseDirectory)) {

                            List<Type> plugins = null;
                            Assembly assem = null;

                            try {
                                // If loading or GetTypes throws, plugins stays null and the whole
                                // file is skipped.
                                assem = Assembly.LoadFile(file.FullName);

                                // IsClass leaves out interfaces that extend IPlugin.
                                plugins = assem.GetTypes().Where(t => pluginInterfaceType.IsAssignableFrom(t) && t.IsClass).ToList();
                            } catch (Exception) {
                                // sometimes there are other dll files loaded 
                                // from plugin directories, we omit those exceptions
                                // and ignore that dll (no plugin)
                            }

                            if (plugins != null && plugins.Count > 0) {

                                foreach (var plugin in plugins) {

                                    PluginMetadata pmd = new PluginMetadata();
                                    pmd.AssemblyName = file.FullName;
                                    pmd.ClassName = plugin.FullName;

                                    DescriptionAttribute descAttrib = (DescriptionAttribute)Attribute.GetCustomAttribute(plugin, descriptionAttributeType);
                                    if (descAttrib != null) {
                                        pmd.Description = descAttrib.Description;
                                    }

                                    DisplayNameAttribute namAttrib = (DisplayNameAttribute)Attribute.GetCustomAttribute(plugin, displayNameAttributeType);
                                    if (namAttrib != null) {
                                        pmd.DisplayName = namAttrib.DisplayName;
                                    }

                                    EditorBrowsableAttribute ebAttrib = (EditorBrowsableAttribute)Attribute.GetCustomAttribute(plugin, editorBrowsableAttributeType);
                                    if (ebAttrib != null) {
                                        // Only EditorBrowsableState.Always marks a UI plugin;
                                        // without the attribute UI stays false and the plugin is
                                        // left out of PluginsWithUI.
                                        pmd.UI = (ebAttrib.State == EditorBrowsableState.Always);
                                    }

                                    OrderAttribute ordAttrib = (OrderAttribute)Attribute.GetCustomAttribute(plugin, orderAttributeType);
                                    if (ordAttrib != null) {
                                        pmd.Order = ordAttrib.Value;
                                    }

                                    CategoryAttribute catAttr = (CategoryAttribute)Attribute.GetCustomAttribute(plugin, categoryAttributeType);
                                    if(catAttr != null) {
                                        pmd.ParentMenu = catAttr.Category;
                                    } else {
                                        pmd.ParentMenu = "Plugins";
                                    }

                                    PluginVersionAttribute verAttr = (PluginVersionAttribute)Attribute.GetCustomAttribute(plugin, pluginVersionAttributeType);
                                    if(verAttr != null) {
                                        pmd.Version = verAttr.Value;
                                    }
                                    else {
                                        pmd.Version = "1.0.0.0";
                                    }

                                    if(assem != null) {
                                        // The whole assembly is searched, so every plugin class in
                                        // one file gets the same flag.
                                        pmd.SupportsSettings = assem.GetTypes()
                                            .FirstOrDefault(t => t.Name.ToLower().Contains("settingswindow")) != null;
                                    }

                                    // Metadata is added before initialization, so a plugin that
                                    // fails to start still appears in Plugins but not in
                                    // PluginInstances.
                                    Plugins.Add(pmd);

                                    // Not awaited: each InitAsync runs only up to its first
                                    // incomplete await before the scan continues, so later work
                                    // may run after the resolve handler is removed.
                                    initPlugin(pmd, parameters);

                                }

                            }

                        }

                    }

                }

                // A new delegate over the same static method compares equal, so this removes the
                // handler added above.
                AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(AssemblyDependencyResolver.CurrentDomain_AssemblyResolve);
            }
        }

        private async void initPlugin(PluginMetadata plugin, PluginInitParameters parameters) {
            try {
                // Loads the file by path and calls the class's parameterless constructor.
                var inst = AppDomain.CurrentDomain.CreateInstanceFrom(plugin.AssemblyName, plugin.ClassName);

                if (inst != null) {
                    // A class that implements IPlugin without deriving from BasePlugin throws here
                    // and is reported through the catch below.
                    BasePlugin bpi = (BasePlugin)inst.Unwrap();

                    if (bpi != null) {
                        bpi.Metadata = plugin;
                        // The instance is listed before InitAsync, so it stays listed even if
                        // initialization throws.
                        PluginInstances.Add(bpi);

                        await bpi.InitAsync(parameters);
                    }
                }
            } catch (Exception e) {

                string txt = "Cannot start plugin : " + plugin.ClassName;
                // Any failure, including one thrown by InitAsync after an await, shows a modal box
                // with the full exception text.
                MessageBox.Show(e.ToString(), txt, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

    }
}
