/*
 * Manages the plugin folder and the plugin engine. Init fixes the folder path, points the
 * dependency resolver at it, hooks assembly resolution and creates the engine. The other methods
 * then rely on the shared static properties that Init sets. New plugins arrive as zip archives
 * chosen by the user and are unpacked into a subfolder of the plugin folder.
 */
namespace JalsaNix.Helpers
{
    using System;
    using System.IO;
    using System.Windows;
    using System.Xml.Serialization;
    using Ionic.Zip;
    using Localization;
    using JalsaNix.DomainModel;
    using JalsaNix.Styles.Helpers;
    using JalsaNix.ViewModels.Messages;
    using ZalsaZa.PluginInterface;

    internal static class PluginsHelper
    {
        #region Public Properties
        public static string BaseDirectory { get; private set; }

        public static PluginEngine PluginEngine { get; private set; }
        #endregion

        #region Private Logic
        #endregion

        #region Public Methods
        public static void Init(string baseDirectory, PluginInitParameters parameters)
        {
            try
            {
                // Fix path.
                if (!baseDirectory.EndsWith("Plugins"))
                {
                    baseDirectory = baseDirectory + "\\Plugins";
                }

                // Set base directory.
                PluginsHelper.BaseDirectory = baseDirectory;

                // Set base directory for assembly dependency resolver.
                AssemblyDependencyResolver.BaseDirectory = PluginsHelper.BaseDirectory;

                // Register our assembly resolver for this AppDomain.
                AppDomain.CurrentDomain.AssemblyResolve += AssemblyDependencyResolver.CurrentDomain_AssemblyResolve;

                // Init plugins.
                PluginsHelper.PluginEngine = new PluginEngine(baseDirectory, parameters);
            }
            catch(Exception ex)
            {
                // Failures are only reported, so BaseDirectory or PluginEngine may remain null
                // after Init returns.
                TelemetryHelper.TrackException(ex);
            }
        }

        /// <summary>
        /// Serializes the engine's Plugins collection as XML into the given file, replacing it;
        /// needs a prior successful Init and lets exceptions propagate.
        /// </summary>
        public static void Export(string filename)
        {
            using (var writer = new StringWriter())
            {
                XmlSerializer xmlSerializer = new XmlSerializer(PluginsHelper.PluginEngine.Plugins.GetType());
                xmlSerializer.Serialize(writer, PluginsHelper.PluginEngine.Plugins);
                File.WriteAllText(filename, writer.ToString());
            }
        }

        /// <summary>
        /// Returns null when the dialog is cancelled, true after extraction, and false when
        /// anything throws, with the exception sent to telemetry.
        /// </summary>
        public static bool? InstallNewPlugin()
        {
            try
            {
                Microsoft.Win32.OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog();
                openFileDialog.CheckFileExists = true;
                openFileDialog.CheckPathExists = true;
                openFileDialog.DefaultExt = @"zip";
                openFileDialog.Filter = "Plugins" + "|*.zip";
                openFileDialog.Multiselect = false;
                openFileDialog.RestoreDirectory = true;
                openFileDialog.Title = Translations.SelectNewPluginFile;

                bool? result = openFileDialog.ShowDialog();

                if(result == true)
                {
                    FileInfo finfo = new FileInfo(openFileDialog.FileName);
                    using (ZipFile zipFile = new ZipFile(openFileDialog.FileName))
                    {
                        // Each archive gets its own folder under BaseDirectory, named after the
                        // zip file without its extension.
                        string directory = PluginsHelper.BaseDirectory + @"\" + finfo.FileNameWithoutExtension();
                        string rootPath = Path.GetFullPath(directory);
                        // The trailing separator keeps the prefix check exact, so a sibling folder
                        // such as "Foo2" does not count as inside "Foo".
                        if (!rootPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                        {
                            rootPath += Path.DirectorySeparatorChar;
                        }

                        // Every entry is checked before anything is written, so a single entry
                        // that resolves outside the folder, for example through "..", aborts the
                        // install with nothing extracted.
                        foreach (ZipEntry entry in zipFile.Entries)
                        {
                            string entryPath = Path.GetFullPath(Path.Combine(rootPath, entry.FileName));
                            if (!entryPath.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase))
                            {
                                throw new InvalidDataException("Archive entry '" + entry.FileName + "' is outside the plugin directory.");
                            }
                        }

                        Directory.CreateDirectory(directory);
                        // Files left by an earlier install under the same name are replaced
                        // without prompting.
                        zipFile.ExtractAll(directory, ExtractExistingFileAction.OverwriteSilently);
                    }
                }
                else
                {
                    return null;
                }
            }
            catch(Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Disposes each plugin instance the engine created; does nothing if Init never set an
        /// engine.
        /// </summary>
        public static void Dispose()
        {
            if(PluginsHelper.PluginEngine != null)
            {
                foreach (BasePlugin plugin in PluginsHelper.PluginEngine.PluginInstances)
                {
                    plugin.Dispose();
                }
            }
        }

        #endregion

        #region Event Handlers
        #endregion
    }
}
