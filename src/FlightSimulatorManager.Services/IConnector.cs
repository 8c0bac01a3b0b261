using System;
using System.Collections.Generic;

/// <summary>
/// A single value slot. Callers must cast Value to the type they expect.
/// </summary>
public interface IFlightRequestData
{
    object Value { get; set; }
}

namespace FlightSimulatorManager.Services
{
    public interface IConnector
    {
        event EventHandler FlightDataUpdated;
        event EventHandler Disconnected;

        /// <summary>
        /// Keyed by string. A lookup of a key that is not present throws KeyNotFoundException, so
        /// use TryGetValue when a value may be absent.
        /// </summary>
        Dictionary<string, IFlightRequestData> CurrentFlightData { get; }
        bool Connected { get; }

        /// <summary>
        /// Connect to simconnect
        /// </summary>
        void Connect();

        /// <summary>
        /// Disconnect to simconnect
        /// </summary>
        void Disconnect();

        // Define All data required
        void InitDataRequest();

        /// <summary>
        /// Dispose the connector
        /// </summary>
        void Dispose();
        
        /// <summary>
        /// Request data  
        /// </summary>
        void RequestData();

        void SetAircraftPosition(double Latitude, double Longitude, double Heading);

        /// <summary>
        /// Altitude comes first here, unlike IManager's overload, which takes latitude, longitude,
        /// heading, altitude.
        /// </summary>
        void SetAircraftPosition(double Altitude, double Latitude, double Longitude, double Heading, uint Airspeed);

        void SetDateTime(DateTime datetime);

        /// <summary>
        /// The duration is a float, while IManager's SendMessage takes a double.
        /// </summary>
        void SendMessage(string Message, float Duration);

    }
}
