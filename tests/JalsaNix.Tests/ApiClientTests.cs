using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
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
        private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly int port = FreePort();
        private readonly FlightSimApiServer server;
        private readonly FlightSimLoggerApiClient client;

        public ApiClientTests()
        {
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "flightplans.json"), "[{\"ID\":7,\"Name\":\"Alpine Cup\",\"OfficialJudgesMail\":\"judges@contest.example\",\"Contest\":true}]");
            File.WriteAllText(Path.Combine(folder, "flightidens.json"), "{\"pilot@logger.example\":[{\"ID\":1,\"Name\":\"JNX101\",\"SquawkCode\":\"4721\",\"EndAvailabilityDate\":\"2027-12-31T00:00:00\",\"SecondsPingTrace\":30}]}");
            server = new FlightSimApiServer(port, folder);
            client = ClientAt(port);
        }

        public void Dispose()
        {
            server.Dispose();
            Directory.Delete(folder, true);
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static FlightSimLoggerApiClient ClientAt(int port)
        {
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
        public void LicenceCallsAreRefused()
        {
            Assert.Equal(string.Empty, client.GetActivationCodeAsync("pilot@logger.example", "ABCDE-12345").Result);
            Assert.Equal(string.Empty, client.GetLicenseInformationAsync("1|pilot@logger.example|x|y").Result);
            Assert.False(client.ActivateLicenseAdvancedAsync(new ActivationLicenseRequest { EMail = "pilot@logger.example" }).Result.Result);
            var ping = client.PingFromCustomerAsync(new PingFromCustomerRequest { EMail = "pilot@logger.example" }).Result;
            Assert.Equal(AdditionalInfos.CustomerNotFound, ping.AdditionalInfo);
            Assert.False(ping.Success);
        }

        [Fact]
        public void FlightPlansAndIdentificationsComeFromTheFiles()
        {
            var plan = client.GetFlightPlanAsync(7).Result;
            Assert.Equal(new[] { "Alpine Cup", "judges@contest.example" }, new[] { plan.Name, plan.OfficialJudgesMail });
            Assert.Null(client.GetFlightPlanAsync(8).Result);

            var idens = client.GetFlightIdensForCustomerAsync("pilot@logger.example").Result;
            Assert.Equal("JNX101", idens.Single().Name);
            Assert.Equal(30, idens.Single().SecondsPingTrace);
            Assert.Null(idens.Single().StartAvailabilityDate);
            Assert.Empty(client.GetFlightIdensForCustomerAsync("nobody@logger.example").Result);
        }

        [Fact]
        public void UploadsAreStoredAndTracesWritten()
        {
            var bytes = Enumerable.Range(0, 5000).Select(i => (byte)i).ToArray();
            var response = client.ScalableSaveFlightLogAsync(new SaveFlightLogRequest { Filename = "LogArchive_1.zip", BinaryData = bytes, FlightNumber = "JNX101" }).Result;
            Assert.True(response.Result);
            Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(folder, "uploads", response.NewID + "-LogArchive_1.zip")));

            using (new SimulatorScenario("AircraftName;Latitude;Longitude;Altitude", new[] { "Cessna 172;45.5;9.25;3000" }))
            {
                var trace = new FlightLogTraceRequest(new FlightSimulatorManager.FSUIPC_Implementation.FlightSimulatorWorld(), 42);
                Assert.NotNull(client.TraceFlightLogAdvancedAsync(trace).Result);
            }
            var written = File.ReadAllText(Path.Combine(folder, "traces.jsonl"));
            Assert.Contains("\"IDCustomer\":42", written);
            Assert.Contains("\"Latitude\":45.5", written);
        }

        [Fact]
        public void ServerDownGivesNull()
        {
            var down = ClientAt(FreePort());
            Assert.Null(down.GetActivationCodeAsync("pilot@logger.example", "ABCDE").Result);
            Assert.Null(down.GetFlightPlanAsync(7).Result);
            Assert.Null(down.PingFromCustomerAsync(new PingFromCustomerRequest()).Result);
            Assert.Null(down.ScalableSaveFlightLogAsync(new SaveFlightLogRequest()).Result);
        }
    }
}
