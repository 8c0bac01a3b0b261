/*
 * Holds the app's remote settings, with built-in defaults, in one shared instance. GetAsync
 * downloads an XML document and replaces that instance with its deserialized form. Instance lazily
 * makes a default object when none exists, so reads work before or without a download.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml.Serialization;

namespace JalsaNix.DomainModel
{
    public class Metadata
    {
        private static Metadata instance;

        public bool EMailNotConfirmedAdvice { get; set; }

        public static Metadata Instance
        {
            get
            {
                // This also covers the case where GetAsync stored null because the download
                // deserialized to something other than Metadata.
                if (instance == null)
                {
                    instance = new Metadata();
                }
                return instance;
            }
        }

        public static async Task GetAsync()
        {
            try
            {
                const string url = "https://metadata.flightlog.example/00000-metadata/FlightSimLogger.xml";
                using (HttpClient client = new HttpClient())
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(Metadata));
                    using (var stream = await client.GetStreamAsync(url))
                    {
                        // XmlSerializer builds the object with the parameterless constructor, so
                        // the property initializers below run first and any element missing from
                        // the XML keeps its default.
                        instance = serializer.Deserialize(stream) as Metadata;
                    }
                }
            }
            catch (Exception)
            {
                // Doesn't matter
            }
        }

        public string UrlApi { get; set; } = "http://api.flightlog.example/fslapi/Client/";

        public string UrlRoster { get; set; } = "http://www.flightlog.example/#/{0}/flightlog";

        public string UrlWebsite { get; set; } = "http://www.flightlog.example";

        public string UrlFacebook { get; set; } = "https://www.facebook.com/FlightSimLogger";

        public int PhotosLimit { get; set; } = 20;

        public int MaxPackageSize { get; set; } = 52428800;

        public string SimConnectUrlInfo { get; set; } = "https://www.fsdeveloper.com/forum/forums/simconnect.60/";
    }
}
