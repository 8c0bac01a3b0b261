using obdaRio.GeoCalculator;

namespace obdaRio.GeoCalculator {
    public class Operations {
        public static Coordinate GetPointFromPointDistanceAngle(Coordinate Point, double Distance, int Angle) {
            Coordinate result = new Coordinate();
            // Latitude moves by the sine of Angle, so Angle 90 with Distance 60 arc minutes adds
            // one degree.
            result.Latitude = Converter.ConvertDoubleToSexagesimal(Converter.ConvertSexagesimalToDouble(Point.Latitude) + (Converter.MinutesToDouble(Distance * System.Math.Sin(Converter.DegreeToRadian(Angle)))));
            // Longitude moves by the cosine of Angle, divided by the cosine of the start latitude
            // (a degree of longitude is that much shorter than a degree of latitude).
            result.Longitude = Converter.ConvertDoubleToSexagesimal(Converter.ConvertSexagesimalToDouble(Point.Longitude) + (Converter.MinutesToDouble(Distance * System.Math.Cos(Converter.DegreeToRadian(Angle)) / System.Math.Cos(Converter.DegreeToRadian(Converter.ConvertSexagesimalToDouble(Point.Latitude))))));
            return result;
        }
    }
}
