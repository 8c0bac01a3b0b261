/*
 * Builds the flight-simulator connection the app uses. It reads the SimulatorEngine setting from
 * LoggerConfiguration and returns a new IManager for that engine, with a SimConnect world as the
 * fallback.
 */
using JalsaNix.Styles.Helpers;
using FlightSimulatorManager.Services;

namespace JalsaNix.Simulators
{
    public static class Factory
    {
        public static IManager Get()
        {
            var config = LoggerConfiguration.GetConfiguration();
            IManager result = null;

            // Matching is exact and case-sensitive. Any value not listed, including null, falls to
            // the default branch.
            switch (config.SimulatorEngine)
            {

                case "SimConnect":
                // Both of these names create the same SimConnect62615 world as the explicit 62615
                // case and the default.
                case "SimConnect61637": result = new FlightSimulatorManager.SimConnect62615.FlightSimulatorWorld();
                    break;

                case "SimConnect62615": result = new FlightSimulatorManager.SimConnect62615.FlightSimulatorWorld();
                    break;

                case "FSUIPC": result = new FlightSimulatorManager.FSUIPC_Implementation.FlightSimulatorWorld();
                    break;

                case "XPlane": result = new FlightSimulatorManager.XPlaneImplementation.FlightSimulatorWorld();
                    break;

                default: result = new FlightSimulatorManager.SimConnect62615.FlightSimulatorWorld();
                    break;


            }

            return result;
        }
    }
}
