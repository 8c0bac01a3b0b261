/*
 * Time-stamped position with a text label, used for a flight's start and end.
 */
using System;

namespace JalsaNix.Networking
{
    public class FlightWaypoint
    {
        public DateTime Time { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public string Description { get; set; }
    }
}
