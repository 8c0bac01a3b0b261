/*
 * Covers the country lookup chain. KmlParser pulls country, province and city out of a geocoder's
 * KML reply, and ServiceHelper reads a whole response body however it is split into reads.
 * GoogleMapLookupContry queries a local geocoder server through a temporarily swapped default web
 * proxy. The file also declares the "Proxy" collection, whose tests change process-wide settings
 * and so run one at a time. Finally it checks which types ServiceLocator resolves from the config
 * file.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using FlightSimulatorManager.Services;
using FlightSimulatorManager.Services.Helpers;
using Geocoder;
using Xunit;

namespace JalsaNix.Tests
{
    /// <summary>
    /// DisableParallelization keeps the "Proxy" tests, which change WebRequest.DefaultWebProxy or
    /// Metadata.Instance.UrlApi, from running alongside other collections.
    /// </summary>
    [CollectionDefinition("Proxy", DisableParallelization = true)]
    public class ProxyCollection
    {
    }

    public class KmlParserTests
    {
        /// <summary>
        /// {0} is where the Locality element goes. AddressDetails carries its own xAL namespace, so
        /// the parser has to find the country, province and city elements in that namespace rather
        /// than in the kml one.
        /// </summary>
        private const string Kml = "<kml xmlns=\"http://earth.google.com/kml/2.0\"><Response><Placemark>" +
            "<AddressDetails xmlns=\"urn:oasis:names:tc:ciq:xsdschema:xAL:2.0\"><Country><CountryName>Italy</CountryName>" +
            "<AdministrativeArea><SubAdministrativeArea><SubAdministrativeAreaName>VA</SubAdministrativeAreaName>" +
            "{0}</SubAdministrativeArea></AdministrativeArea></Country></AddressDetails></Placemark></Response></kml>";

        [Fact]
        public void ReadsCountryProvinceAndCityOrEmptyWhenMissing()
        {
            var full = new KmlParser().GetInformations(string.Format(Kml, "<Locality><LocalityName>Varese</LocalityName></Locality>"));
            Assert.Equal(new[] { "Italy", "VA", "Varese" }, new[] { full["Country"], full["Province"], full["City"] });

            // With no Locality the city comes back as an empty string, not as a missing key.
            var noCity = new KmlParser().GetInformations(string.Format(Kml, string.Empty));
            Assert.Equal(new[] { "Italy", "VA", string.Empty }, new[] { noCity["Country"], noCity["Province"], noCity["City"] });
        }

        [Fact]
        public void MalformedTextThrows()
        {
            // ThrowsAny also accepts types derived from XmlException; the unclosed elements make
            // the parse fail.
            Assert.ThrowsAny<System.Xml.XmlException>(() => new KmlParser().GetInformations("<kml><Response>"));
        }

        [Fact]
        public void ResponseReadInSeveralChunksIsReadWhole()
        {
            // 3000 ASCII bytes plus "é", which is two bytes in UTF-8, make 3002 bytes. Read 700 at
            // a time, that takes five reads, the last of 302 bytes, so the helper has to keep
            // reading until the stream ends.
            var text = new string('k', 3000) + "é";
            Assert.Equal(text, ServiceHelper.GetStringResponse(new ChunkedResponse(Encoding.UTF8.GetBytes(text), 700)));

            var large = new string('k', 25 * 1024);
            // 25 KiB is 25600 bytes, which in 2048-byte reads is twelve full reads and a half one.
            Assert.Equal(large, ServiceHelper.GetStringResponse(new ChunkedResponse(Encoding.UTF8.GetBytes(large), 2048)));
        }

        /// <summary>
        /// A response whose stream hands out at most a few bytes per read, as a network stream does.
        /// </summary>
        private class ChunkedResponse : WebResponse
        {
            private readonly byte[] content;
            private readonly int chunk;

            public ChunkedResponse(byte[] content, int chunk)
            {
                this.content = content;
                this.chunk = chunk;
            }

            public override Stream GetResponseStream() => new ChunkedStream(content, chunk);
        }

        private class ChunkedStream : MemoryStream
        {
            private readonly int chunk;

            public ChunkedStream(byte[] content, int chunk) : base(content)
            {
                this.chunk = chunk;
            }

            /// <summary>
            /// Each read is capped at chunk bytes, so a caller that stops after one Read sees only
            /// part of the body.
            /// </summary>
            public override int Read(byte[] buffer, int offset, int count) => base.Read(buffer, offset, Math.Min(count, chunk));
        }
    }

    [Collection("Proxy")]
    public class GoogleMapLookupContryTests
    {
        private static GeographicalInformation LookUp(int proxyPort, double latitude, double longitude)
        {
            // The lookup's request goes through the default proxy, so pointing it at the local
            // geocoder routes the request there. The previous proxy is restored in finally because
            // the setting is process-wide.
            var proxy = WebRequest.DefaultWebProxy;
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:" + proxyPort);
            try
            {
                return new GoogleMapLookupContry().GetGeographicalInformation(latitude, longitude);
            }
            finally
            {
                WebRequest.DefaultWebProxy = proxy;
            }
        }

        [Fact]
        public void PointsAreLookedUpInTheGeocodersRegions()
        {
            // Port 0 lets the server pick its own port, which is read back through geocoder.Port.
            // The regions file is read from the test output folder.
            using (var geocoder = new GeocoderServer(0, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "regions.txt")))
            {
                // Three rounds check that repeated lookups of the same point give the same answer.
                for (int i = 0; i < 3; i++)
                {
                    var lugano = LookUp(geocoder.Port, 46.0, 8.95);
                    Assert.Equal(new[] { "Switzerland", "Ticino", "Lugano" }, new[] { lugano.Country, lugano.Province, lugano.City });
                }

                // A point far out at sea lies in none of the regions and gives three empty
                // strings.
                var sea = LookUp(geocoder.Port, 40.0, -30.0);
                Assert.Equal(new[] { string.Empty, string.Empty, string.Empty }, new[] { sea.Country, sea.Province, sea.City });
            }
        }

        [Fact]
        public void UnreachableServerGivesEmptyValues()
        {
            int port;
            // Starting and then disposing a server yields a port that nothing listens on anymore.
            using (var geocoder = new GeocoderServer(0, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "regions.txt")))
            {
                port = geocoder.Port;
            }

            // The refused connection gives empty values instead of an exception.
            var nowhere = LookUp(port, 46.0, 8.95);
            Assert.Equal(new[] { string.Empty, string.Empty, string.Empty }, new[] { nowhere.Country, nowhere.Province, nowhere.City });
        }
    }

    public class ServiceLocatorTests
    {
        [Fact]
        public void ResolvesTheMappingsOfTheConfigFile()
        {
            Assert.IsType<GoogleMapLookupContry>(ServiceLocator.GetService<ILookupCountry>());
            // IConnector is expected not to resolve, and Unity reports this with
            // ResolutionFailedException rather than returning null.
            Assert.Throws<Microsoft.Practices.Unity.ResolutionFailedException>(() => ServiceLocator.GetService<IConnector>());
        }
    }
}
