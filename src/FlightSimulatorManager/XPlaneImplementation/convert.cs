/*
 * Static helpers that turn a double into another unit by multiplying it by a fixed factor;
 * FromLibbreToPound returns its input unchanged.
 */
namespace FlightSimulatorManager.XPlaneImplementation
{
    public static class convert
    {
        public static double FromMetersPerSecondToKnots(double val)
        {
            // For example, 10 metres per second gives about 19.44 knots.
            return val * 1.9438444375991821;
        }

        public static double FromMeterToFeet(double val)
        {
            return val * 3.2808399200439453;
        }

        public static double FromLibbreToPound(double val)
        {
            return val;
        }

        public static double FromKgToPound(double val)
        {
            return val * 2.204622507095337;
        }
    }
}
