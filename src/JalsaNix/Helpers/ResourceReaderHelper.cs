/*
 * Reads text embedded as manifest resources in other assemblies and parses one of them into a
 * country list. Both GetString overloads return the whole resource as one string, and GetCountries
 * builds on the two-argument overload.
 */
namespace JalsaNix.Helpers
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Reflection;
    using System.Resources;
    using DomainModel;

    public static class ResourceReaderHelper
    {
        /// <summary>
        /// Loaded once, when the class is first used; the one-argument GetString always reads from
        /// this assembly.
        /// </summary>
        static Assembly referenceAssembly = Assembly.Load("JalsaNix.Styles");
        public static string GetString(string resourceName)
        {
            string content = string.Empty;
            using (Stream stream = referenceAssembly.GetManifestResourceStream(resourceName)) //resource path example: "myApp.myResourceFile.xml"
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    content = reader.ReadToEnd();
                    reader.Close();
                    reader.Dispose();
                }

                stream.Close();
                stream.Dispose();
            }
            return content;
        }

        public static string GetString(string assemblyName, string resourceName)
        {
            string content = string.Empty;
            // Loads the named assembly on every call before reading the resource.
            using (Stream stream = Assembly.Load(assemblyName).GetManifestResourceStream(resourceName))
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    content = reader.ReadToEnd();
                    reader.Close();
                    reader.Dispose();
                }

                stream.Close();
                stream.Dispose();
            }
            return content;
        }

        public static List<Country> GetCountries()
        {
            List<Country> countries = new List<Country>();

            string content = ResourceReaderHelper.GetString(
                "JalsaNix.DomainModel",
                "JalsaNix.DomainModel.CountriesList.dat");

            // Only "\r\n" separates rows, and empty rows are dropped.
            foreach (string row in content.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                // Splits at the first '|', so "AB|Alpha" gives code "AB" and name "Alpha"; a row
                // without '|' makes Substring throw.
                int index = row.IndexOf('|');

                string iso = row.Substring(0, index);
                string name = row.Substring(index + 1);

                countries.Add(new Country { Code = iso, Name = name });
            }

            return countries;
        }
    }
}
