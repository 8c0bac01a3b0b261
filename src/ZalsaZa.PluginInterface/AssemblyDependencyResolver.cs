/*
 * Resolves assemblies the runtime cannot find by looking for a DLL under BaseDirectory. The
 * subfolder is named after the folder of the requesting assembly, or of the running plugin when
 * there is no requester. Resource assemblies get an extra culture subfolder. BaseDirectory must be
 * set before this runs, since Path.Combine throws on a null part.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace ZalsaZa.PluginInterface {
    public static class AssemblyDependencyResolver {

        /// <summary>
        /// Indicator which directory will be determined on missing assemblies
        /// </summary>
        public static string BaseDirectory { get; set; }

        /// <summary>
        /// Indicator what plugin might be currently running to determin the directory on missing assemblies
        /// </summary>
        public static PluginMetadata RunningPlugin { get; set; }

        public static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args) {
            AssemblyName an = new AssemblyName(args.Name);

            string culture = string.Empty;
            // Satellite assemblies add the current UI culture as a folder, e.g. "Foo.resources"
            // under culture "de-DE" maps to BaseDirectory/PluginFolder/de-DE/Foo.resources.dll.
            if ( an.Name.Contains("resources")) {
                culture = WPFLocalizeExtension.Engine.LocalizeDictionary.Instance.Culture.Name;
            }

            string directoryName = string.Empty;
            if (args.RequestingAssembly != null) {
                // Only the last folder name is kept, so the DLL is always sought exactly one level
                // below BaseDirectory.
                directoryName = new FileInfo(args.RequestingAssembly.Location).Directory.Name;
            } else if (RunningPlugin != null ) {
                directoryName = new FileInfo(RunningPlugin.AssemblyName).Directory.Name;
            }
            var fileName = Path.Combine(AssemblyDependencyResolver.BaseDirectory, directoryName, culture, an.Name + ".dll");
            // Returning null lets the runtime report the assembly as not found.
            if (!File.Exists(fileName)) return null;
            return Assembly.LoadFrom(fileName);
        }
    }
}
