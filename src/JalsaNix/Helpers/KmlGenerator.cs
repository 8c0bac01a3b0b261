/*
 * Turns a semicolon-separated track file into a KML document and writes it to the path set in the
 * logger configuration. CreateFromFile parses the rows into coordinate entries and asks
 * GetFixKmlPortion for the fix section. It then substitutes both, with styling settings, into an
 * embedded template. Both methods read the same shared logger configuration.
 */
namespace JalsaNix.Helpers
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Text;
    using DomainModel;
    using JalsaNix.Styles.Helpers;

    internal static class KmlGenerator
    {
        #region Public Methods

        public static bool CreateFromFile(string userName, string logName, string filename)
        {
            try
            {
                // A missing input file yields false without touching the output file or telemetry.
                if(File.Exists(filename) == false)
                {
                    return false;
                }

                var configuration = LoggerConfiguration.GetConfiguration();
                KmlElementInfoList coordinates = new KmlElementInfoList();

                // The first line is skipped as a header; a row with fewer than seven fields makes
                // the indexing throw, and the catch then returns false.
                File.ReadAllLines(filename).Skip(1).ToList().ForEach(l =>
                    {
                        var columns = l.Split(';');
                        // Column 4 is latitude, 5 longitude and 6 altitude, scaled by 0.3048 from
                        // feet to metres, e.g. 1000 becomes 304.8.
                        coordinates.Add(new KmlElementInfo
                        {
                            Longitude = columns[5].FromInternationalStringToDouble(),
                            Latitude = columns[4].FromInternationalStringToDouble(),
                            Altitude = columns[6].FromInternationalStringToDouble() * 0.3048
                        });
                    });
                
                string template = ResourceReaderHelper.GetString("JalsaNix.Styles.Templates.Template.kml");
                string fixPart = GetFixKmlPortion();
                // Template placeholders 0 to 5 receive line colour, polygon colour, fix section,
                // coordinate lines, line width and the "user - log" title, in that order.
                string content = string.Format(
                    template,
                    configuration.LineStyleColor,
                    configuration.PolyStyleColor,
                    fixPart,
                    coordinates.ToString(),
                    configuration.LineWidth,
                    userName + " - " + logName);

                // Overwrites any existing file rather than appending.
                StreamWriter output = new StreamWriter(configuration.KmlFilename, false);
                output.Write(content);
                output.Flush();
                output.Close();
                output.Dispose();

                return true;
            }
            catch(Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return false;
            }
        }

        #endregion

        #region Private Methods
        /// <summary>
        /// Returns an empty string when no fixes are configured; otherwise each fix fills the
        /// single-fix template with name, longitude and latitude, and the results are concatenated.
        /// </summary>
        static string GetFixKmlPortion()
        {
            StringBuilder fixPart = new StringBuilder();

            var configuration = LoggerConfiguration.GetConfiguration();
            if (configuration.Fixes.Count > 0)
            {
                string template = ResourceReaderHelper.GetString("JalsaNix.Styles.Templates.TemplateSingleFix.kml");

                foreach (Fix fix in configuration.Fixes)
                {
                    fixPart.AppendFormat(
                        template, 
                        fix.Name, 
                        fix.Longitude.FromDoubleToInternationalString(),
                        fix.Latitude.FromDoubleToInternationalString());
                }
            }

            return fixPart.ToString();
        }
        #endregion
    }
}
