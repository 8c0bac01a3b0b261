// Stand-in for the product's web API (FlightSimLoggerApiClient's server, which can't be had here): a
// small HTTP server on 127.0.0.1 answering each route the client calls with the JSON it reads. As a
// licence server it always refuses: no activation code, no licence information, activations fail and
// the customer ping answers CustomerNotFound. The rest works on the files of the folder it is given:
// flightplans.json (an array of flight plans) and flightidens.json (an object whose keys are customer
// e-mails and whose values are arrays of flight identifications) are read; uploads are stored under
// uploads/ with a new id; traces are appended to traces.jsonl.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace FlightSimApi
{
    public class FlightSimApiServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string folder;
        private readonly object sync = new object();

        /// <summary>
        /// Starts answering on http://127.0.0.1:port/ (any path below it) with the files of folder.
        /// </summary>
        public FlightSimApiServer(int port, string folder)
        {
            this.folder = Directory.CreateDirectory(folder).FullName;
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public static int Main(string[] args)
        {
            int port;
            if (args.Length != 2 || !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: FlightSimApi PORT FOLDER");
                return 2;
            }
            new FlightSimApiServer(port, args[1]);
            Console.WriteLine("Web API stand-in on http://127.0.0.1:{0}/fslapi/Client/ with the files of {1}", port, Path.GetFullPath(args[1]));
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Accept()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return; // stopped
                }
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        private void Serve(HttpListenerContext context)
        {
            int status = 200;
            string answer;
            try
            {
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                {
                    body = reader.ReadToEnd();
                }
                answer = Answer(context.Request.Url.Segments.Last(), context.Request.QueryString, body);
                if (answer == null)
                {
                    status = 404;
                    answer = string.Empty;
                }
            }
            catch (Exception ex)
            {
                status = 500;
                answer = ex.Message;
            }

            var bytes = Encoding.UTF8.GetBytes(answer);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        /// <summary>
        /// The answer of a route, or null for an unknown route or a missing item.
        /// </summary>
        private string Answer(string route, System.Collections.Specialized.NameValueCollection query, string body)
        {
            switch (route)
            {
                case "GetActivationCode":
                case "GetLicenseInformation":
                    return string.Empty;
                case "ActivateLicenseAdvanced":
                    return JsonConvert.SerializeObject(new { Description = "Activation refused", Result = false });
                case "PingFromCustomer":
                    return JsonConvert.SerializeObject(new { Timestamp = DateTime.Now, Success = false, AdditionalInfo = 0 });
                case "GetFlightPlan":
                    var plan = ReadJson("flightplans.json", "[]").Children<JObject>()
                        .FirstOrDefault(p => (string)p["ID"] == query["id"]);
                    return plan == null ? null : plan.ToString(Formatting.None);
                case "GetFlightIdensForCustomer":
                    var idens = ReadJson("flightidens.json", "{}")[query["email"] ?? string.Empty];
                    return idens == null ? "[]" : idens.ToString(Formatting.None);
                case "ScalableSaveFlightLog":
                    return JsonConvert.SerializeObject(Store(JObject.Parse(body)));
                case "TraceFlightLogAdvanced":
                    lock (sync)
                    {
                        File.AppendAllText(Path.Combine(folder, "traces.jsonl"), JObject.Parse(body).ToString(Formatting.None) + "\n");
                    }
                    return "{}";
                default:
                    return null;
            }
        }

        private JToken ReadJson(string name, string empty)
        {
            var path = Path.Combine(folder, name);
            return JToken.Parse(File.Exists(path) ? File.ReadAllText(path) : empty);
        }

        /// <summary>
        /// Keeps the uploaded archive as uploads/ID-Filename, with the request less its bytes beside it.
        /// </summary>
        private object Store(JObject request)
        {
            var bytes = request["BinaryData"] != null && request["BinaryData"].Type != JTokenType.Null
                ? Convert.FromBase64String((string)request["BinaryData"]) : new byte[0];
            var filename = Path.GetFileName((string)request["Filename"] ?? "flight.zip");
            var uploads = Directory.CreateDirectory(Path.Combine(folder, "uploads")).FullName;
            int id;
            lock (sync)
            {
                id = Directory.GetFiles(uploads, "*.json").Length + 1;
                request.Remove("BinaryData");
                File.WriteAllText(Path.Combine(uploads, id + ".json"), request.ToString());
                File.WriteAllBytes(Path.Combine(uploads, id + "-" + filename), bytes);
            }
            return new { NewID = id, Result = true, Message = string.Format("Flight {0} received ({1} bytes)", id, bytes.Length), Error = (string)null };
        }
    }
}
