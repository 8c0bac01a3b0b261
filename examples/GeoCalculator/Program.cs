using System;
using System.Globalization;
using obdaRio.GeoCalculator;

// Converts a coordinate to sexagesimal and back, then prints the point at a distance (arc minutes,
// i.e. nautical miles) and a geometric angle (0 = east, 90 = north) from it.
// Usage: GeoCalculator.exe LATITUDE LONGITUDE DISTANCE ANGLE   e.g. 45.5125 9.1875 60 90
class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 4)
        {
            Console.Error.WriteLine("usage: GeoCalculator LATITUDE LONGITUDE DISTANCE ANGLE");
            return 2;
        }

        var start = new Coordinate
        {
            Latitude = Converter.ConvertDoubleToSexagesimal(double.Parse(args[0], CultureInfo.InvariantCulture)),
            Longitude = Converter.ConvertDoubleToSexagesimal(double.Parse(args[1], CultureInfo.InvariantCulture))
        };
        Print("start", start);

        var point = Operations.GetPointFromPointDistanceAngle(start, double.Parse(args[2], CultureInfo.InvariantCulture), int.Parse(args[3]));
        Print("point", point);
        Console.WriteLine("bearing {0}°", Converter.FromGeometricToGeographicAngle(int.Parse(args[3])));
        return 0;
    }

    static void Print(string label, Coordinate c)
    {
        Console.WriteLine("{0}: {1}, {2} = {3}, {4}", label,
            Converter.ConvertSexagesimalToString(c.Latitude), Converter.ConvertSexagesimalToString(c.Longitude),
            Converter.ConvertSexagesimalToDouble(c.Latitude), Converter.ConvertSexagesimalToDouble(c.Longitude));
    }
}
