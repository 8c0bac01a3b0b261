/*
 * Checks two helpers: the country list read from the shipped resource, and the KML coordinate text
 * and number parsing. Both KML helpers must use a decimal dot even when the thread culture writes
 * a comma.
 */
using System.Globalization;
using System.Linq;
using System.Threading;
using JalsaNix.Helpers;
using Xunit;

namespace JalsaNix.Tests
{
    public class ProgramHelpersTests
    {
        [Fact]
        public void CountriesAreReadFromTheShippedList()
        {
            var countries = ResourceReaderHelper.GetCountries();

            // 249 entries, each with a two-letter upper-case code.
            Assert.Equal(249, countries.Count);
            Assert.Equal("Italy", countries.Single(c => c.Code == "IT").Name);
            Assert.All(countries, c => Assert.Matches("^[A-Z]{2}$", c.Code));
        }

        [Fact]
        public void KmlCoordinatesUseDotsUnderACommaCulture()
        {
            var current = Thread.CurrentThread.CurrentCulture;
            // Italian culture writes 45,5, so any culture-bound formatting would break the dots
            // expected below; the old culture is restored in finally.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("it-IT");
            try
            {
                var track = new KmlElementInfoList
                {
                    new KmlElementInfo { Latitude = 45.5, Longitude = 9.25, Altitude = 120.5 },
                    new KmlElementInfo { Latitude = -33.75, Longitude = -70.5, Altitude = 0 }
                };

                // Each point is written as longitude, latitude, altitude, one point per line.
                Assert.Equal("9.25,45.5,120.5\r\n-70.5,-33.75,0\r\n".Replace("\r\n", System.Environment.NewLine), track.ToString());
                Assert.Equal(45.5, "45.5".FromInternationalStringToDouble());
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = current;
            }
        }
    }
}
