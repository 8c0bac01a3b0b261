using FlightSimulatorManager.Services;
using Xunit;

namespace JalsaNix.Tests
{
    public class ServicesEventArgsTests
    {
        [Fact]
        public void EventArgsCarryPositionAndState()
        {
            var stall = new StallWarningEventArgs(45.1, 9.2, false, true);
            Assert.Equal(new object[] { 45.1, 9.2, false, true }, new object[] { stall.Latitude, stall.Longitude, stall.OldStallStatus, stall.NewStallStatus });

            var country = new CountryChangedEventArgs(46.5, 6.6, "Italy", "Switzerland");
            Assert.Equal(new object[] { 46.5, 6.6, "Italy", "Switzerland" }, new object[] { country.Latitude, country.Longitude, country.OldCountryName, country.NewCountryName });

            var movement = new MovementChangedEventArgs(1.5, 2.5, true);
            Assert.Equal(new object[] { 1.5, 2.5, true }, new object[] { movement.Latitude, movement.Longitude, movement.InMovement });
        }
    }
}
