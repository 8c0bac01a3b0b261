namespace JalsaNix.DomainModel
{
    /// <summary>
    /// A named waypoint of a contest, drawn as a placemark in the flight's KML.
    /// </summary>
    public class Fix
    {
        public string Name { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
    }
}
