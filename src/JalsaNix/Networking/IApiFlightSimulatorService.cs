/*
 * Asynchronous contract for a flight-simulator service. It covers license lookup and activation,
 * activation codes, flight plans, and flight idents per customer email. It also covers customer
 * pings and tracing and saving flight logs; each call returns a Task.
 */
namespace JalsaNix.Networking
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    public interface IApiFlightSimulatorService
    {
        Task<string> GetLicenseInformationAsync(string activationCode);

        Task<FlightPlan> GetFlightPlanAsync(int id);

        Task<ActivationLicenseResponse> ActivateLicenseAdvancedAsync(ActivationLicenseRequest request);

        Task<string> GetActivationCodeAsync(string email, string machineCode);

        Task<List<FlightIdenDto>> GetFlightIdensForCustomerAsync(string email);

        Task<PingFromCustomerResponse> PingFromCustomerAsync(PingFromCustomerRequest request);

        Task<FlightLogTraceResponse> TraceFlightLogAdvancedAsync(FlightLogTraceRequest trace);

        Task<SaveFlightLogResponse> ScalableSaveFlightLogAsync(SaveFlightLogRequest request);
    }
}
