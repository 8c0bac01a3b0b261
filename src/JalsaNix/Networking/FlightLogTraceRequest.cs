using FlightSimulatorManager.Services;
using System;

namespace JalsaNix.Networking
{
    public class FlightLogTraceRequest
    {
        /// <summary>
        /// Ottiene o imposta il nome dell'aeromobile
        /// </summary>
        public string AircraftName { get; set; }

        /// <summary>
        /// Ottiene o imposta l'airspeed true
        /// </summary>
        public double AirspeedTrue { get; set; }

        /// <summary>
        /// Ottiene o imposta l'altitudine
        /// </summary>
        public double Altitude { get; set; }

        /// <summary>
        /// Ottiene o imposta l'altidudine raso terra
        /// </summary>
        public double AltitudeAboveGround { get; set; }

        /// <summary>
        /// Ottiene o imposta il banking
        /// </summary>
        public double Banking { get; set; }

        /// <summary>
        /// Ottiene l'ID del customer
        /// </summary>
        public int IDCustomer { get; set; }

        /// <summary>
        /// Ottiene o imposta la posizione dei flapds rispetto al massimo
        /// </summary>
        public double FlapsPercent { get; set; }

        /// <summary>
        /// Ottiene o imposta la posizione del carrello di atterraggio rispetto alla posizione massima
        /// </summary>
        public double GearExtendedPercent { get; set; }

        /// <summary>
        /// Ottiene o imposta il valore dell'heading
        /// </summary>
        public double Heading { get; set; }

        public int ID { get; set; }

        public DateTime LastUpdate { get; set; }

        /// <summary>
        /// Ottiene o imposta la latitudine dell'aeromobile
        /// </summary>
        public double Latitude { get; set; }

        /// <summary>
        /// Ottiene o imposta la longitudine dell'aeromobile
        /// </summary>
        public double Longitude { get; set; }

        public int Position { get; set; }

        /// <summary>
        /// Ottiene o imposta la velocità verticale
        /// </summary>
        public double VerticalSpeed { get; set; }

        public FlightLogTraceRequest(IManager data, int idCustomer)
        {
            AircraftName = data.AircraftName;
            AirspeedTrue = data.AirspeedTrue;
            Altitude = data.Altitude;
            AltitudeAboveGround = data.AltitudeAboveGround;
            Banking = data.Banking;
            IDCustomer = idCustomer;
            FlapsPercent = data.FlapsPercent;
            GearExtendedPercent = data.GearExtendedPercent;
            Heading = data.Heading;
            Latitude = data.Latitude;
            Longitude = data.Longitude;
            Position = 0;
            VerticalSpeed = data.VerticalSpeed;
        }
    }
}
