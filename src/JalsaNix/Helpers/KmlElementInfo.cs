namespace JalsaNix.Helpers
{
    /// <summary>
    /// One point of the flight track; its text form is one KML coordinate "lon,lat,alt".
    /// </summary>
    internal class KmlElementInfo
    {
        public double Latitude { get; set; }

        public double Longitude { get; set; }

        /// <summary>
        /// In metres.
        /// </summary>
        public double Altitude { get; set; }

        public override string ToString()
        {
            return string.Format(
                "{0},{1},{2}",
                Longitude.FromDoubleToInternationalString(),
                Latitude.FromDoubleToInternationalString(),
                Altitude.FromDoubleToInternationalString());
        }
    }
}
