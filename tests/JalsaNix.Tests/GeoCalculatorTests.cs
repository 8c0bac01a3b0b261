/*
 * Checks the sexagesimal conversions and bearing arithmetic of obdaRio.GeoCalculator. Decimal
 * degrees are split into degrees, minutes and seconds and joined back, with signs and values past
 * 360 handled. Geometric angles are turned into compass bearings, and a point is moved by a
 * distance and an angle.
 */
using obdaRio.GeoCalculator;
using Xunit;

namespace JalsaNix.Tests
{
    public class GeoCalculatorTests
    {
        [Fact]
        public void DecimalDegreesRoundTripThroughSexagesimal()
        {
            // 0.5125 × 60 = 30.75 minutes, and 0.75 × 60 = 45 seconds.
            var sexagesimal = Converter.ConvertDoubleToSexagesimal(45.5125);
            Assert.Equal(new[] { 45d, 30d, 45d }, new[] { sexagesimal.Degrees, sexagesimal.Minutes, sexagesimal.Seconds });
            Assert.Equal("45° 30' 45''", Converter.ConvertSexagesimalToString(sexagesimal));
            Assert.Equal(45.5125, Converter.ConvertSexagesimalToDouble(sexagesimal), 9);

            // 10.1 has no exact binary form, yet the split must still give 6 minutes and 0
            // seconds, not 5 minutes and nearly 60 seconds.
            var tenPointOne = Converter.ConvertDoubleToSexagesimal(10.1);
            Assert.Equal(new[] { 10d, 6d, 0d }, new[] { tenPointOne.Degrees, tenPointOne.Minutes, tenPointOne.Seconds });
            // 0.51255 × 60 = 30.753 minutes, and 0.753 × 60 = 45.18 seconds.
            var fractionalSeconds = Converter.ConvertDoubleToSexagesimal(45.51255);
            Assert.Equal(new[] { 45d, 30d, 45.18 }, new[] { fractionalSeconds.Degrees, fractionalSeconds.Minutes, fractionalSeconds.Seconds });
        }

        [Fact]
        public void NegativeAndOver360DegreesKeepTheirSignAndWrap()
        {
            var west = Converter.ConvertDoubleToSexagesimal(-10.5);
            // Every part carries the sign, so -10.5 becomes -10° and -30'.
            Assert.Equal(new[] { -10d, -30d, 0d }, new[] { west.Degrees, west.Minutes, west.Seconds });
            Assert.Equal(-10.5, Converter.ConvertSexagesimalToDouble(west), 9);
            // 370°30' wraps past 360 to 10.5, and -370 wraps to -10 with its sign kept.
            Assert.Equal(10.5, Converter.ConvertSexagesimalToDouble(new Sexagesimal { Degrees = 370, Minutes = 30 }), 9);
            Assert.Equal(-10, Converter.ConvertSexagesimalToDouble(new Sexagesimal { Degrees = -370 }), 9);
        }

        [Theory]
        [InlineData(0, 90)]
        [InlineData(90, 360)]
        [InlineData(180, 270)]
        [InlineData(270, 180)]
        public void GeometricAnglesBecomeCompassBearings(int geometric, int geographic)
        {
            // The expected values are 90 minus the geometric angle, taken modulo 360, with 0 shown
            // as 360; for example 90 - 180 = -90 becomes 270.
            Assert.Equal(geographic, Converter.FromGeometricToGeographicAngle(geometric));
        }

        [Fact]
        public void PointAtDistanceAndAngleMovesByArcMinutes()
        {
            var start = new Coordinate
            {
                Latitude = Converter.ConvertDoubleToSexagesimal(60),
                Longitude = Converter.ConvertDoubleToSexagesimal(10)
            };

            // Geometric 90 points north. A distance of 60 moves the latitude by one degree, that
            // is, 60 arc minutes.
            var north = Operations.GetPointFromPointDistanceAngle(start, 60, 90);
            Assert.Equal(61, Converter.ConvertSexagesimalToDouble(north.Latitude), 6);
            Assert.Equal(10, Converter.ConvertSexagesimalToDouble(north.Longitude), 6);

            // Eastward the longitude moves by the distance divided by cos(60°) = 0.5.
            var east = Operations.GetPointFromPointDistanceAngle(start, 60, 0);
            Assert.Equal(60, Converter.ConvertSexagesimalToDouble(east.Latitude), 6);
            Assert.Equal(12, Converter.ConvertSexagesimalToDouble(east.Longitude), 6);
        }
    }
}
