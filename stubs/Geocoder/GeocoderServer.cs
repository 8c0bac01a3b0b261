// Stand-in for the reverse geocoder web service that GoogleMapLookupContry asks (it can't be had
// here): a small HTTP server on 127.0.0.1 that answers the request "...?q=LAT,LNG&output=kml..." with
// a KML 2.0 document whose xAL address (CountryName, SubAdministrativeAreaName, LocalityName) comes
// from the table of regions it ships (regions.txt). Callers reach it as their HTTP proxy (http_proxy).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;

namespace Geocoder
{
    public class GeocoderServer : IDisposable
    {
        private readonly TcpListener listener;
        private readonly List<string[]> regions;

        /// <summary>
        /// Starts answering on 127.0.0.1:port (0 takes a free port).
        /// </summary>
        public GeocoderServer(int port, string regionsFile)
        {
            regions = File.ReadAllLines(regionsFile)
                .Where(l => l.Trim().Length > 0 && !l.StartsWith("#"))
                .Select(l => l.Split(';'))
                .ToList();
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get; private set; }

        public static int Main(string[] args)
        {
            int port;
            if (args.Length != 1 || !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: Geocoder PORT");
                return 2;
            }
            new GeocoderServer(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "regions.txt"));
            Console.WriteLine("Geocoder stand-in on 127.0.0.1:{0}; use it as http_proxy=http://127.0.0.1:{0}", port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public void Dispose()
        {
            listener.Stop();
        }

        private void Accept()
        {
            while (true)
            {
                TcpClient client;
                try
                {
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return; // stopped
                }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            {
                var reader = new StreamReader(stream, Encoding.ASCII);
                var requestLine = reader.ReadLine() ?? string.Empty;
                // Headers, the Host among them, are read and dropped, so when used as a proxy it
                // answers every URL it is asked for with a geocoder reply.
                while (!string.IsNullOrEmpty(reader.ReadLine()))
                {
                    // headers are not needed
                }

                var target = requestLine.Split(' ').Skip(1).FirstOrDefault() ?? "/";
                var query = target.Contains("?") ? target.Substring(target.IndexOf('?') + 1) : string.Empty;
                // Only q is read and every other parameter is ignored, output among them, so every
                // reply is KML, whereas the real service answers in the format that output names.
                var q = query.Split('&').Where(p => p.StartsWith("q=")).Select(p => Uri.UnescapeDataString(p.Substring(2))).FirstOrDefault();

                var body = Encoding.UTF8.GetBytes(Answer(q));
                var head = Encoding.ASCII.GetBytes(string.Format(
                    "HTTP/1.1 200 OK\r\nContent-Type: application/vnd.google-earth.kml+xml; charset=UTF-8\r\nContent-Length: {0}\r\nConnection: close\r\n\r\n", body.Length));
                stream.Write(head, 0, head.Length);
                stream.Write(body, 0, body.Length);
            }
        }

        /// <summary>
        /// The KML document for the point "LAT,LNG"; without a region (or a readable point) it holds
        /// no placemark.
        /// </summary>
        private string Answer(string point)
        {
            var parts = (point ?? string.Empty).Split(',');
            double latitude = 0, longitude = 0;
            bool readable = parts.Length == 2
                && double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out latitude)
                && double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out longitude);
            var region = readable ? regions.FirstOrDefault(r => Inside(r, latitude, longitude)) : null;

            var kml = new StringBuilder();
            kml.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<kml xmlns=\"http://earth.google.com/kml/2.0\"><Response>\n");
            kml.AppendFormat("<name>{0}</name>\n", SecurityElement.Escape(point ?? string.Empty));
            kml.AppendFormat("<Status><code>{0}</code><request>geocode</request></Status>\n", region != null ? 200 : 602);
            if (region != null)
            {
                string country = SecurityElement.Escape(region[4]), province = SecurityElement.Escape(region[5]), city = SecurityElement.Escape(region[6]);
                kml.Append("<Placemark id=\"p1\">\n");
                kml.AppendFormat("<address>{0}, {1}, {2}</address>\n", city, province, country);
                kml.Append("<AddressDetails Accuracy=\"4\" xmlns=\"urn:oasis:names:tc:ciq:xsdschema:xAL:2.0\"><Country>");
                kml.AppendFormat("<CountryName>{0}</CountryName><AdministrativeArea><SubAdministrativeArea>", country);
                kml.AppendFormat("<SubAdministrativeAreaName>{0}</SubAdministrativeAreaName><Locality><LocalityName>{1}</LocalityName></Locality>", province, city);
                kml.Append("</SubAdministrativeArea></AdministrativeArea></Country></AddressDetails>\n");
                kml.AppendFormat(CultureInfo.InvariantCulture, "<Point><coordinates>{0},{1},0</coordinates></Point>\n</Placemark>\n", longitude, latitude);
            }
            kml.Append("</Response></kml>\n");
            return kml.ToString();
        }

        private static bool Inside(string[] region, double latitude, double longitude)
        {
            Func<int, double> bound = i => double.Parse(region[i], CultureInfo.InvariantCulture);
            // Addresses come only from the boxes of regions.txt, with the first match winning, not
            // from real map data; a point outside every box gets status 602 and no placemark.
            return latitude >= bound(0) && longitude >= bound(1) && latitude < bound(2) && longitude < bound(3);
        }
    }
}
