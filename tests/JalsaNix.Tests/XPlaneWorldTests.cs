/*
 * Drives the X-Plane flight simulator world from a scenario file named by FLIGHTSIM_SCENARIO,
 * waiting for results with PumpUntil. The tests follow take-off and landing from the height above
 * ground and check conversion from X-Plane units. They also cover fallbacks for missing or
 * unreadable columns, setting the position, and reconnecting after the scenario file goes away.
 * Culture-independent parsing in FlightRequestData is checked last.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Entities;
using FlightSimulatorManager.XPlaneImplementation;
using Xunit;

namespace JalsaNix.Tests
{
    /// <summary>
    /// The X-Plane world through the X-Plane bridge stand-in; its data arrives as window messages of
    /// the world's hidden form, so the tests pump this thread's messages.
    /// </summary>
    [Collection("Simulator")]
    public class XPlaneWorldTests
    {
        /// <summary>
        /// The same semicolon layout as the FSUIPC tests, but with height above ground, true
        /// airspeed and autopilot columns.
        /// </summary>
        private const string Header = "AircraftName;Latitude;Longitude;Altitude;AltitudeAboveGround;GroundVelocity;AirspeedTrue;TotalWeight;AutopilotMaster";

        private static string Line(double aboveGround)
        {
            // Altitude is 100 plus the height above ground, so Line(0) sits on the ground at 100.
            // The autopilot value 2 must read as engaged.
            return FormattableString.Invariant($"Cessna 172SP;45.5;9.2;{100 + aboveGround};{aboveGround};10;10;1000;2");
        }

        private static IEnumerable<string> Repeat(string line, int count) => SimulatorScenario.Repeat(line, count);

        /// <summary>
        /// Pumps messages until the condition holds or 20 s have passed.
        /// </summary>
        private static void PumpUntil(Func<bool> condition)
        {
            // Each pass lets queued window messages run, then sleeps 5 ms. On a timeout it returns
            // quietly and the caller's assertion fails.
            var deadline = DateTime.Now.AddSeconds(20);
            while (!condition() && DateTime.Now < deadline)
            {
                Application.DoEvents();
                Thread.Sleep(5);
            }
        }

        [Fact]
        public void TakeOffAndLandingFollowTheHeightAboveGround()
        {
            var events = new List<string>();
            // 3 ground reads, then 10 at 150 above ground, then 10 back on the ground; with 20 ms
            // windows, both take-off and landing finish.
            using (new SimulatorScenario(Header, Repeat(Line(0), 3).Concat(Repeat(Line(150), 10)).Concat(Repeat(Line(0), 10))))
            {
                var world = new FlightSimulatorWorld { TimerReadData = 40, TimerTakeOff = 20, TimerLanding = 20 };
                Action<string> record = name => { lock (events) events.Add(name); };
                world.TakeOffStart += (s, e) => record("TakeOffStart");
                // A window length set after a window has elapsed opens no window of its own.
                world.TakeOffFinish += (s, e) => { world.TimerTakeOff = 20; record("TakeOffFinish"); };
                world.LandingStart += (s, e) => record("LandingStart");
                world.LandingFinish += (s, e) => record("LandingFinish");
                world.StartTimer();
                // Four events mean take-off and landing have both finished; the lock matches the
                // one the handlers take.
                PumpUntil(() => { lock (events) return events.Count == 4; });
                world.StopTimer();
            }

            Assert.Equal(new[] { "TakeOffStart", "TakeOffFinish", "LandingStart", "LandingFinish" }, events);
        }

        [Fact]
        public void ValuesAreConvertedFromXPlaneUnits()
        {
            using (new SimulatorScenario(Header, new[] { Line(0) }))
            {
                var world = new FlightSimulatorWorld();
                // StartTimer is never called here, so this reading has to come from constructing
                // the world.
                PumpUntil(() => world.Latitude == 45.5);

                // 100 × 3.28084 = 328.08, and 10 × 1.944 = 19.44 for both speeds. 1000 × 2.20462 =
                // 2204.62, and the autopilot value 2 reads as true.
                Assert.Equal(328.08, world.Altitude, 2);
                Assert.Equal(19.44, world.GroundVelocity, 2);
                Assert.Equal(19.44, world.AirspeedTrue, 2);
                Assert.Equal(2204.62, world.TotalWeight, 2);
                Assert.True(world.AutopilotMaster);
                Assert.True(world.IsAircraftOnGround);
            }
        }

        [Fact]
        public void MissingOrUnreadableValuesFallBack()
        {
            // Only three columns: an empty name, plus a latitude and a speed that do not parse.
            using (new SimulatorScenario("AircraftName;Latitude;GroundVelocity", new[] { ";n/a;fast" }))
            {
                var world = new FlightSimulatorWorld();
                PumpUntil(() => world.Latitude == -1 && world.GroundVelocity == -1);

                Assert.Equal(string.Empty, world.AircraftName);
                // Unreadable values fall back to -1, and absent altitude and heading to -999 and
                // 999. With no height above ground, the aircraft counts as on the ground.
                Assert.Equal(new[] { -1d, -1d, -999d, 999d }, new[] { world.Latitude, world.GroundVelocity, world.Altitude, world.Heading });
                Assert.True(world.IsAircraftOnGround);
            }
        }

        [Fact]
        public void SetAircraftPositionReachesTheSimulator()
        {
            using (new SimulatorScenario(Header, new[] { Line(0) }))
            {
                var world = new FlightSimulatorWorld { TimerReadData = 20 };
                // The altitude given as 1000 reads back as 1000 × 3.28084 = 3280.84, and it lifts
                // the aircraft off the ground.
                world.SetAircraftPosition(46.25, 7.5, 270, 1000, 120);
                world.StartTimer();
                PumpUntil(() => world.Latitude == 46.25);
                world.StopTimer();

                Assert.Equal(new[] { 46.25, 7.5, 270, 3280.84, 120 },
                    new[] { world.Latitude, world.Longitude, world.Heading, world.Altitude, world.AirspeedTrue }.Select(v => Math.Round(v, 2)));
                Assert.False(world.IsAircraftOnGround);
            }
        }

        [Fact]
        public void ConnectAfterTheSimulatorQuitReadsTheSimulatorAgain()
        {
            FlightSimulatorWorld world;
            using (new SimulatorScenario(Header, new[] { Line(0) }))
            {
                world = new FlightSimulatorWorld { TimerReadData = 20 };
                // Leaving this block clears the variable and deletes the file the world was
                // reading.
                PumpUntil(() => world.Latitude == 45.5);
            }

            using (new SimulatorScenario(Header, new[] { Line(0).Replace("45.5;9.2", "46.25;7.5") }))
            {
                // Connect is followed by StartTimer, and the reads must then come from the new
                // file.
                world.Connect();
                world.StartTimer();
                PumpUntil(() => world.Latitude == 46.25);
                world.StopTimer();
            }

            Assert.Equal(new[] { 46.25, 7.5 }, new[] { world.Latitude, world.Longitude });
        }

        [Theory]
        [InlineData("en-US")]
        [InlineData("it-IT")]
        public void DottedValuesReadTheSameInEveryCulture(string culture)
        {
            var current = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo(culture);
            try
            {
                // In it-IT the dot is the group separator, so a culture-bound parse would misread
                // both strings; "1000.00000" must come out as 1000.
                Assert.Equal(1000.5, new FlightRequestData("sim/flightmodel/position/elevation", "Altitude", "meters", "double") { Value = "1000.5" }.Value);
                Assert.Equal(1000d, new FlightRequestData("sim/flightmodel/position/elevation", "Altitude", "meters", "double") { Value = "1000.00000" }.Value);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = current;
            }
        }
    }
}
