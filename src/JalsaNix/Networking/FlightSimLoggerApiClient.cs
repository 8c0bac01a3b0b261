/*
 * Wraps the flight logger web API behind IApiFlightSimulatorService, using one HttpClient whose
 * base address is read from Metadata.Instance.UrlApi when the object is built. Each method issues
 * a single GET or POST against a relative endpoint name, deserializes the JSON reply with
 * Newtonsoft.Json and reports exceptions to TelemetryHelper instead of rethrowing them. Callers
 * therefore get null for failures and, on the POST methods, for non-success status codes too, so
 * every result must be null-checked.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Threading.Tasks;
using JalsaNix.DomainModel;

namespace JalsaNix.Networking
{
    public class FlightSimLoggerApiClient : IApiFlightSimulatorService
    {
        HttpClient client;

        public FlightSimLoggerApiClient()
        {
            // If building the client fails, the exception is only tracked; later calls then fail
            // inside their own try blocks and return null.
            try
            {
                client = new HttpClient();
                client.BaseAddress = new Uri($@"{Metadata.Instance.UrlApi}");
                // The timeout is set on the shared client, so it bounds every request below,
                // including the binary flight log upload.
                client.Timeout = TimeSpan.FromMinutes(15);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
            }
        }

        /// <summary>
        /// Ottiene le informazioni sulla licenza
        /// </summary>
        public async Task<string> GetLicenseInformationAsync(string activationCode)
        {
            try
            {
                // GetStringAsync throws on a non-success status, so an HTTP error lands in the
                // catch and yields null just like a network failure.
                return await client.GetStringAsync($@"GetLicenseInformation?activationCode={activationCode}");
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Attiva il tipo di licenza advanced
        /// </summary>
        public async Task<ActivationLicenseResponse> ActivateLicenseAdvancedAsync(ActivationLicenseRequest request)
        {
            try
            {
                ActivationLicenseResponse result = null;
                // A non-success status does not throw here: result stays null and is returned
                // without reaching the catch or telemetry.
                HttpResponseMessage response = await client.PostAsJsonAsync("ActivateLicenseAdvanced", request);
                if (response.IsSuccessStatusCode)
                {
                    result = JsonConvert.DeserializeObject<ActivationLicenseResponse>(await response.Content.ReadAsStringAsync());
                }
                return result;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Ottiene il codice di attivazione
        /// </summary>
        public async Task<string> GetActivationCodeAsync(string email, string machineCode)
        {
            try
            {
                return await client.GetStringAsync($@"GetActivationCode?email={email}&machineCode={machineCode}");
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Ottiene la lista dei voli 
        /// </summary>
        public async Task<List<FlightIdenDto>> GetFlightIdensForCustomerAsync(string email)
        {
            try
            {
                // The email is escaped with Uri.EscapeDataString, so characters such as + or & in
                // the address are sent as data rather than splitting the query.
                return JsonConvert.DeserializeObject<List<FlightIdenDto>>(await client.GetStringAsync($@"GetFlightIdensForCustomer?email={Uri.EscapeDataString(email)}"));
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Ottiene il contesto
        /// </summary>
        public async Task<FlightPlan> GetFlightPlanAsync(int id)
        {
            try
            {
                // A JSON body of null deserializes to null, which looks the same to the caller as
                // the failure return in the catch.
                return JsonConvert.DeserializeObject<FlightPlan>(await client.GetStringAsync($@"GetFlightPlan?id={id}"));
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Ping della posizione
        /// </summary>
        public async Task<PingFromCustomerResponse> PingFromCustomerAsync(PingFromCustomerRequest request)
        {
            try
            {
                PingFromCustomerResponse result = null;
                HttpResponseMessage response = await client.PostAsJsonAsync("PingFromCustomer", request);
                if (response.IsSuccessStatusCode)
                {
                    result = JsonConvert.DeserializeObject<PingFromCustomerResponse>(await response.Content.ReadAsStringAsync());
                }
                return result;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Salva il log di volo
        /// </summary>
        public async Task<SaveFlightLogResponse> ScalableSaveFlightLogAsync(SaveFlightLogRequest request)
        {
            try
            {
                SaveFlightLogResponse result = null;
                // The request carries BinaryData, which JSON serialization writes as a base64
                // string, so the payload sent is about a third larger than the raw bytes.
                HttpResponseMessage response = await client.PostAsJsonAsync("ScalableSaveFlightLog", request);
                if (response.IsSuccessStatusCode)
                {
                    result = JsonConvert.DeserializeObject<SaveFlightLogResponse>(await response.Content.ReadAsStringAsync());
                }
                return result;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }

        /// <summary>
        /// Salva il log di traccia
        /// </summary>
        public async Task<FlightLogTraceResponse> TraceFlightLogAdvancedAsync(FlightLogTraceRequest trace)
        {
            try
            {
                FlightLogTraceResponse result = null;
                HttpResponseMessage response = await client.PostAsJsonAsync("TraceFlightLogAdvanced", trace);
                if (response.IsSuccessStatusCode)
                {
                    // FlightLogTraceResponse has no members, so a non-null result only tells the
                    // caller that the server answered with a success status.
                    result = JsonConvert.DeserializeObject<FlightLogTraceResponse>(await response.Content.ReadAsStringAsync());
                }
                return result;
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
                return null;
            }
        }
    }
}
