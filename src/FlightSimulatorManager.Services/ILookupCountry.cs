namespace FlightSimulatorManager.Services
{
    /// <summary>
    /// Represent geographical information where the latitude/longitude is in.
    /// </summary>
    public class GeographicalInformation
    {
        /// <summary>
        /// Get/Set the Country
        /// </summary>
        public string Country { get; set; }
        /// <summary>
        /// Get/Set the City
        /// </summary>
        public string City { get; set; }
        /// <summary>
        /// get/Set the Province
        /// </summary>
        public string Province { get; set; }

        /// <summary>
        /// All three fields start as empty strings, so a lookup that finds nothing still yields
        /// non-null values that callers can compare without null checks.
        /// </summary>
        public GeographicalInformation()
        {
            Country = string.Empty;
            City = string.Empty;
            Province = string.Empty;
        }
    }

    /// <summary>
    /// Maps a coordinate to the country, city and province that contain it.
    /// </summary>
    public interface ILookupCountry
    {
        /// <summary>
        /// Get the geographical-information based on the latitude/longitude
        /// </summary>
        /// <param name="latitude"></param>
        /// <param name="longitude"></param>
        /// <returns>GeographicalInformation</returns>
        GeographicalInformation GetGeographicalInformation(double latitude, double longitude);
    }
}
