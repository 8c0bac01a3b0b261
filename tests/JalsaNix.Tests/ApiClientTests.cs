/*
 * Runs the logger API client against a local HTTP server that answers from JSON files in a
 * temporary folder. Each test instance gets a fresh folder, a free port and a server on that port.
 * The client is built by briefly pointing the shared Metadata.Instance.UrlApi at the port. The
 * tests check refused licence calls, data served from the files, uploads and traces written back
 * into the folder, and null results when nothing listens.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using FlightSimApi;
using JalsaNix.DomainModel;
using JalsaNix.Networking;
using Xunit;

namespace JalsaNix.Tests
{
    /// <summary>
    /// FlightSimLoggerApiClient against the web API stand-in, reached through Metadata.UrlApi.
    /// </summary>
    [Collection("Proxy")]
    public class ApiClientTests : IDisposable
    {
        /// <summary>
        /// A random name under the temp path gives each test instance its own folder, which Dispose
        /// deletes along with everything the server wrote.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly int port = FreePort();
        private readonly FlightSimApiServer server;
        private readonly FlightSimLoggerApiClient client;

        public ApiClientTests()
        {
            Directory.CreateDirectory(folder);
            // The server reads flight plans as a JSON array; plan 7 is the one the tests fetch by
            // ID.
            File.WriteAllText(Path.Combine(folder, "flightplans.json"), "[{\"ID\":7,\"Name\":\"Alpine Cup\",\"OfficialJudgesMail\":\"judges@contest.example\",\"Contest\":true}]");
            // Flight identifications are keyed by customer e-mail. The entry has no
            // StartAvailabilityDate, so the client must report that date as null.
            File.WriteAllText(Path.Combine(folder, "flightidens.json"), "{\"pilot@logger.example\":[{\"ID\":1,\"Name\":\"JNX101\",\"SquawkCode\":\"4721\",\"EndAvailabilityDate\":\"2027-12-31T00:00:00\",\"SecondsPingTrace\":30}]}");
            server = new FlightSimApiServer(port, folder);
            client = ClientAt(port);
        }

        public void Dispose()
        {
            // The server is stopped first so that nothing still writes into the folder while it is
            // deleted recursively.
            server.Dispose();
            Directory.Delete(folder, true);
        }

        private static int FreePort()
        {
            // Binding to port 0 makes the OS assign a free port. Stopping the listener releases it
            // for the server, or for a client that must find nothing there.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static FlightSimLoggerApiClient ClientAt(int port)
        {
            // The URL lives on a shared singleton, so it is saved here and restored in finally.
            // Every call in these tests runs after that restore, so the client has to take the
            // address when it is constructed.
            var url = Metadata.Instance.UrlApi;
            Metadata.Instance.UrlApi = "http://127.0.0.1:" + port + "/fslapi/Client/";
            try
            {
                return new FlightSimLoggerApiClient();
            }
            finally
            {
                Metadata.Instance.UrlApi = url;
            }
        }

        [Fact]
        public async Task LicenceCallsAreRefused()
        {
            // The server refuses licence work. The string calls return empty rather than null,
            // which tells a refusal apart from the null of an unreachable server.
            Assert.Equal(string.Empty, await client.GetActivationCodeAsync("pilot@logger.example", "ABCDE-12345"));
            Assert.Equal(string.Empty, await client.GetLicenseInformationAsync("1|pilot@logger.example|x|y"));
            Assert.False((await client.ActivateLicenseAdvancedAsync(new ActivationLicenseRequest { EMail = "pilot@logger.example" })).Result);
            var ping = await client.PingFromCustomerAsync(new PingFromCustomerRequest { EMail = "pilot@logger.example" });
            Assert.Equal(AdditionalInfos.CustomerNotFound, ping.AdditionalInfo);
            Assert.False(ping.Success);
        }

        [Fact]
        public async Task FlightPlansAndIdentificationsComeFromTheFiles()
        {
            var plan = await client.GetFlightPlanAsync(7);
            Assert.Equal(new[] { "Alpine Cup", "judges@contest.example" }, new[] { plan.Name, plan.OfficialJudgesMail });
            // An unknown plan ID gives null rather than an error.
            Assert.Null(await client.GetFlightPlanAsync(8));

            var idens = await client.GetFlightIdensForCustomerAsync("pilot@logger.example");
            Assert.Equal("JNX101", idens.Single().Name);
            Assert.Equal(30, idens.Single().SecondsPingTrace);
            Assert.Null(idens.Single().StartAvailabilityDate);
            // An unknown e-mail gives an empty list, not null.
            Assert.Empty(await client.GetFlightIdensForCustomerAsync("nobody@logger.example"));
        }

        [Fact]
        public async Task UploadsAreStoredAndTracesWritten()
        {
            // The 5000 bytes count 0 to 255 over and over because the cast wraps, so a truncated
            // or reordered upload would not match.
            var bytes = Enumerable.Range(0, 5000).Select(i => (byte)i).ToArray();
            var response = await client.ScalableSaveFlightLogAsync(new SaveFlightLogRequest { Filename = "LogArchive_1.zip", BinaryData = bytes, FlightNumber = "JNX101" });
            Assert.True(response.Result);
            // The server stores each upload as uploads/<NewID>-<Filename>, so the returned ID
            // locates the file.
            Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(folder, "uploads", response.NewID + "-LogArchive_1.zip")));

            // The trace request reads its position from a simulator world, which here replays the
            // one line of this scenario file.
            using (new SimulatorScenario("AircraftName;Latitude;Longitude;Altitude", new[] { "Cessna 172;45.5;9.25;3000" }))
            {
                // 42 is the customer ID that must appear in the written trace line.
                var trace = new FlightLogTraceRequest(new FlightSimulatorManager.FSUIPC_Implementation.FlightSimulatorWorld(), 42);
                Assert.NotNull(await client.TraceFlightLogAdvancedAsync(trace));
            }
            // Matching the raw text checks both the field names and the invariant dot in 45.5.
            var written = File.ReadAllText(Path.Combine(folder, "traces.jsonl"));
            Assert.Contains("\"IDCustomer\":42", written);
            Assert.Contains("\"Latitude\":45.5", written);
        }

        [Fact]
        public async Task ServerDownGivesNull()
        {
            // A second free port with no server behind it.
            var down = ClientAt(FreePort());
            // Each call turns the failed connection into null instead of throwing.
            Assert.Null(await down.GetActivationCodeAsync("pilot@logger.example", "ABCDE"));
            Assert.Null(await down.GetFlightPlanAsync(7));
            Assert.Null(await down.PingFromCustomerAsync(new PingFromCustomerRequest()));
            Assert.Null(await down.ScalableSaveFlightLogAsync(new SaveFlightLogRequest()));
        }
    }
}
