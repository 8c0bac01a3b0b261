using System;

namespace obdaRio.GeoCalculator {
    
    public class Sexagesimal {
        public double Degrees { get; set; }
        public double Minutes { get; set; }
        public double Seconds { get; set; }
    }
    
    public class Coordinate {
        public Sexagesimal Latitude { get; set; }
        public Sexagesimal Longitude { get; set; }
    }
    
    public class Converter {

        public static double ConvertSexagesimalToDouble(Sexagesimal coord) {
            // C# % keeps the sign of Degrees, so -370 becomes -10 while Minutes and Seconds are
            // still added.
            return (coord.Degrees % 360) + MinutesToDouble(coord.Minutes) + (coord.Seconds / 3600d);
        }

        public static string ConvertSexagesimalToString(Sexagesimal coord) {
            return string.Format("{0}° {1}' {2}''",
            coord.Degrees.ToString(), coord.Minutes.ToString(),
            coord.Seconds.ToString());
        }

        public static Sexagesimal ConvertDoubleToSexagesimal(double value) {
            var sexagesimal = new Sexagesimal();

            // Casts truncate toward zero, so negative input gives negative parts; 10.5 gives
            // 10° 30' 0''. Degrees and Minutes are rounded before the cast, so a value stored a
            // hair below a whole minute, such as 10.1, gives 10° 6' 0'' and not 10° 5' 59''.
            // Seconds keep their fraction.
            sexagesimal.Degrees = (int)Math.Round(value, 9);
            sexagesimal.Minutes = (int)Math.Round((value - sexagesimal.Degrees) * 60d, 9);
            sexagesimal.Seconds =
            Math.Round((value - sexagesimal.Degrees - MinutesToDouble(sexagesimal.Minutes)) * 3600d, 6);

            return sexagesimal;
        }

        public static double MinutesToDouble(double minutes) {
            return minutes / 60d;
        }

        public static double DegreeToRadian(double angle) {
            return System.Math.PI * angle / 180.0;
        }

        public static int FromGeometricToGeographicAngle(int angle) {
            // The result lies in 1..360; geometric 0 gives 90, and geometric 90 gives 360 rather
            // than 0.
            return 360 - (angle - 90 + 360) % 360;
        }
    }
}
