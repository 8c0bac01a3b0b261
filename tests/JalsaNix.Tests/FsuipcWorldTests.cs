/*
 * Runs the FSUIPC flight simulator world and connector against a scenario file named by
 * FLIGHTSIM_SCENARIO. The file's header names the columns, and its lines supply successive
 * simulator reads. The tests watch the world's timer-driven reads raise take-off, landing,
 * disconnect and data events, and check the unit conversions. The static Helper decoders are also
 * called directly with raw values. The "Simulator" collection keeps tests that share the
 * environment variable from overlapping.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using FlightSimulatorManager.FSUIPC_Implementation;
using FSUIPC;
using Xunit;

namespace JalsaNix.Tests
{
    [Collection("Simulator")]
    public class FsuipcWorldTests
    {
        /// <summary>
        /// Columns that the semicolon-separated lines below fill, in this order.
        /// </summary>
        private const string Header = "AircraftName;Latitude;Longitude;Altitude;SimOnGround;GroundVelocity;FuelTotalQuantityWeight;TotalWeight;LocalTime";

        /// <summary>
        /// Invariant formatting keeps the decimal dot whatever the thread culture. Ground speed is
        /// 0 on the ground and 80 in the air, and the local time column defaults to 36000.
        /// </summary>
        private static string Line(double altitude, bool onGround, string localTime = "36000")
        {
            return FormattableString.Invariant($"Cessna 172 Paint1;45.5;9.2;{altitude};{onGround};{(onGround ? 0 : 80)};1000;2500;{localTime}");
        }

        private static IEnumerable<string> Repeat(string line, int count) => SimulatorScenario.Repeat(line, count);

        [Fact]
        public void TakeOffsLandingsAndGoAroundFollowTheGround()
        {
            // The 3 air reads return to the ground before the 60 s take-off window closes, so that
            // take-off is interrupted. The 10 air reads follow a take-off whose window the handler
            // cut to 20 ms, so it finishes. The landing that follows opens with a 60 s window, and
            // the next 5 air reads interrupt it as a go-around. The final ground run then lands
            // with the shortened window.
            var lines = Repeat(Line(200, true), 3).Concat(Repeat(Line(250, false), 3)).Concat(Repeat(Line(200, true), 3))
                .Concat(Repeat(Line(600, false), 10)).Concat(Repeat(Line(200, true), 3)).Concat(Repeat(Line(300, false), 5))
                .Concat(Repeat(Line(200, true), 10));
            var events = new List<string>();
            // LandingFinish sets this; it is the last expected event, so the wait ends as soon as
            // the sequence is complete.
            var landed = new ManualResetEventSlim();
            using (new SimulatorScenario(Header, lines))
            {
                var world = new FlightSimulatorWorld { TimerReadData = 40, TimerTakeOff = 60000, TimerLanding = 60000 };
                // Additions are locked in case the world raises its events on another thread.
                Action<string> record = name => { lock (events) events.Add(name); };
                world.TakeOffStart += (s, e) => record("TakeOffStart");
                // A window length set after a window has elapsed opens no window of its own.
                world.TakeOffFinish += (s, e) => { world.TimerTakeOff = 20; record("TakeOffFinish"); };
                // The next take-off and landing windows close at once, so they finish.
                world.TakeOffInterrupted += (s, e) => { world.TimerTakeOff = 20; record("TakeOffInterrupted"); };
                world.LandingStart += (s, e) => record("LandingStart");
                world.LandingInterrupted += (s, e) => { world.TimerLanding = 20; record("LandingInterrupted"); };
                world.LandingFinish += (s, e) => { record("LandingFinish"); landed.Set(); };
                world.StartTimer();
                // The wait is bounded at 20 s; on a timeout the sequence assertion below fails and
                // shows what was recorded.
                landed.Wait(TimeSpan.FromSeconds(20));
                world.StopTimer();
            }

            Assert.Equal(new[] { "TakeOffStart", "TakeOffInterrupted", "TakeOffStart", "TakeOffFinish",
                "LandingStart", "LandingInterrupted", "LandingStart", "LandingFinish" }, events);
        }

        [Fact]
        public void FuelAndTotalWeightAreReportedInKilograms()
        {
            using (new SimulatorScenario(Header, new[] { Line(200, true) }))
            {
                var world = new FlightSimulatorWorld();

                // The scenario weights 1000 and 2500 come back multiplied by 0.45359, giving
                // 453.59 and 1133.98.
                Assert.Equal(453.59, world.FuelTotalQuantityWeight, 2);
                Assert.Equal(1133.98, world.TotalWeight, 2);
            }
        }

        [Fact]
        public void MalformedLocalTimeTurnsIntoDisconnected()
        {
            var disconnected = new ManualResetEventSlim();
            // The first line reads normally. The second has an impossible local time, which the
            // world must turn into a Disconnected event.
            using (new SimulatorScenario(Header, new[] { Line(200, true), Line(200, true, "25:99") }))
            {
                var world = new FlightSimulatorWorld { TimerReadData = 20 };
                world.Disconnected += (s, e) => disconnected.Set();
                world.StartTimer();

                Assert.True(disconnected.Wait(TimeSpan.FromSeconds(5)));
                world.StopTimer();
            }
        }

        [Fact]
        public void SetAircraftPositionMovesTheSimulatedAircraft()
        {
            var read = new ManualResetEventSlim();
            using (new SimulatorScenario(Header, new[] { Line(200, true) }))
            {
                var world = new FlightSimulatorWorld { TimerReadData = 20 };
                // The position is set before the timer starts, and the first read after that must
                // report the new values.
                world.SetAircraftPosition(46.25, 7.5, 270, 3000, 120);
                world.NewDataAvailable += (s, e) => read.Set();
                world.StartTimer();
                read.Wait(TimeSpan.FromSeconds(5));
                world.StopTimer();

                // Rounding to three places absorbs the small errors of the conversions.
                Assert.Equal(new[] { 46.25, 7.5, 270, 3000, 120 },
                    new[] { world.Latitude, world.Longitude, world.Heading, world.Altitude, world.AirspeedTrue }.Select(v => Math.Round(v, 3)));
            }
        }

        [Fact]
        public void ConnectAfterTheSimulatorQuitReadsTheSimulatorAgain()
        {
            var quit = new ManualResetEventSlim();
            var read = new ManualResetEventSlim();
            FlightSimulatorWorld world;
            using (new SimulatorScenario(Header, new[] { Line(200, true) }))
            {
                world = new FlightSimulatorWorld { TimerReadData = 20 };
                world.Disconnected += (s, e) => quit.Set();
                world.StartTimer();
            }
            // Leaving the using block clears FLIGHTSIM_SCENARIO and deletes the file, and the
            // running world has to report this as Disconnected.
            Assert.True(quit.Wait(TimeSpan.FromSeconds(5)));

            // The new scenario moves the aircraft, so a read with these coordinates can only come
            // from the new file.
            using (new SimulatorScenario(Header, new[] { Line(3000, false).Replace("45.5;9.2", "46.25;7.5") }))
            {
                world.NewDataAvailable += (s, e) => { if (Math.Round(e.Latitude, 6) == 46.25 && Math.Round(e.Longitude, 6) == 7.5) read.Set(); };
                // Connect alone, with no further StartTimer, has to bring the readings back.
                world.Connect();
                read.Wait(TimeSpan.FromSeconds(5));
                world.StopTimer();
            }

            // Checked after StopTimer; the Wait above only bounds the time.
            Assert.True(read.IsSet);
        }

        [Fact]
        public void EveryReadOfTheConnectorRaisesFlightDataUpdated()
        {
            using (new SimulatorScenario(Header, new[] { Line(200, true) }))
            {
                var connector = new FSUIPCConnector();
                connector.Connect();
                connector.InitDataRequest();
                int updates = 0;
                // The handler is attached after InitDataRequest, so only the two explicit
                // RequestData calls are counted.
                connector.FlightDataUpdated += (s, e) => updates++;
                connector.RequestData();
                connector.RequestData();

                Assert.Equal(2, updates);
                connector.Dispose();
            }
        }

        [Fact]
        public void SendMessageShowsTheTextInTheSimulator()
        {
            // Console.Error is process-wide, so it is saved and restored in finally to let later
            // tests write to the real stream.
            var error = Console.Error;
            var shown = new StringWriter();
            using (new SimulatorScenario(Header, new[] { Line(200, true) }))
            {
                var world = new FlightSimulatorWorld();
                Console.SetError(shown);
                try
                {
                    world.SendMessage("Hello", 5);
                }
                finally
                {
                    Console.SetError(error);
                }
            }

            // The message comes out as a single error-stream line with this prefix, and the 5 does
            // not appear in it.
            Assert.Equal("[FSUIPC message] Hello" + Environment.NewLine, shown.ToString());
        }

        [Fact]
        public void HelperDecodesTheRawUnits()
        {
            const double twoTo32 = 4294967296d;
            // Each expected value is the raw value through the helper's fixed scaling. For
            // example, 100 in the high 32 bits comes back as 100 × 3.28084 = 328.084, and 655360 /
            // 65536 = 10 comes back as 19.44.
            Assert.Equal(328.084, Helper.GetAltitude(new Offset<long>("helper", 0x0570) { Value = 100L << 32 }), 6);
            Assert.Equal(19.44, Helper.GetGroundVelocity(new Offset<int>("helper", 0x02B4) { Value = 655360 }), 2);
            // 25600 / 256 = 100 matches the 100 in the other value, so the difference is 0; the
            // next value, 256, scales to 1 × 3.28084.
            Assert.Equal(0, Helper.GetAltitudeAboveGround(new Offset<long>("helper", 0x0570) { Value = 100L << 32 }, new Offset<int>("helper", 0x0020) { Value = 25600 }), 6);
            Assert.Equal(3.28084, Helper.GetVerticalSpeed(new Offset<int>("helper", 0x02C8) { Value = 256 }), 6);
            // 8192 is half of 16384, so 50 percent; on the next line, 32000 / 128 = 250.
            Assert.Equal(50.0, Helper.GetFlapsPercent(new Offset<int>("helper", 0x0BDC) { Value = 8192 }), 1);
            Assert.Equal(250, Helper.GetAirspeed(new Offset<int>("helper", 0x02B8) { Value = 32000 }));
            // A full circle is 2^32, so -2^30 is -90 degrees and wraps to 270. In the following
            // case 2^30 is 90, and a second value of 10 degrees, in 65536ths of a circle, lowers
            // it to 80.
            Assert.Equal(270, Helper.GetHeading(new Offset<int>("helper", 0x0580) { Value = -(1 << 30) }, new Offset<short>("helper", 0x02A0) { Value = 0 }), 6);
            Assert.Equal(80, Helper.GetHeading(new Offset<int>("helper", 0x0580) { Value = 1 << 30 }, new Offset<short>("helper", 0x02A0) { Value = (short)(10 * 65536 / 360) }), 1);
            var heading = new Offset<int>("helper", 0x0580);
            // SetHeading works the other way, writing 270 as -2^30, the signed form.
            Helper.SetHeading(heading, 270);
            Assert.Equal(-(1 << 30), heading.Value);
            // A quarter of 2^32, negative, is a -90 degree bank.
            Assert.Equal(-90, Helper.GetBanking(new Offset<int>("helper", 0x057C) { Value = (int)(-twoTo32 / 4) }), 6);
            // 16384 × 32768 / 65536 = 8192.
            Assert.Equal(8192, Helper.GetEngineRpm(new Offset<short>("helper", 0x0898) { Value = 16384 }, new Offset<ushort>("helper", 0x08C8) { Value = 32768 }));
            // 1000 × 0.4536 = 453.6. For the total weight, 2000 × 256 / 256 = 2000 gives 907.2 by
            // the same factor, plus the fuel and the extra 10.
            Assert.Equal(453.6, Helper.GetFuelQuantity(new Offset<uint>("helper", 0x126C) { Value = 1000 }), 1);
            Assert.Equal(907.2 + 453.6 + 10, Helper.GetTotalWeight(new Offset<uint>("helper", 0x1330) { Value = 2000 * 256 }, new Offset<uint>("helper", 0x126C) { Value = 1000 }, 10), 1);
            // 600 / 6 = 100, and on the line after, 512 / 256 = 2.
            Assert.Equal(100, Helper.GetEngineFuelFlow(new Offset<double>("helper", 0x0918) { Value = 600 }), 4);
            Assert.Equal(29.92, Helper.GetKohlsmannSettingHg(new Offset<ushort>("helper", 0x0330) { Value = 16212 }), 2);
            Assert.Equal(2.0, Helper.GetSimulationRate(new Offset<short>("helper", 0x0C1A) { Value = 512 }));
            // 14 × 3600 + 30 × 60 + 5 = 52205 seconds.
            Assert.Equal(52205, Helper.GetLocalTime(new Offset<string>("helper", 0x0C20, 9) { Value = "14:30:05" }));
            Assert.Equal(75, Helper.GetGeneralEngineThrottleLeverPosition(new Offset<double>("helper", 0x3AE8) { Value = 0.75 }));
            Assert.Equal(100, Helper.GetGearExtendedPercent(new Offset<int>("helper", 0x0BE8) { Value = 16383 }));
            Assert.Equal(100, Helper.GetRealism(new Offset<ushort>("helper", 0x0C44) { Value = 1 }));
            // 32767 reads as set and 16000 as released.
            Assert.True(Helper.GetParkingBrakes(new Offset<short>("helper", 0x0BC8) { Value = 32767 }));
            Assert.False(Helper.GetParkingBrakes(new Offset<short>("helper", 0x0BC8) { Value = 16000 }));
            Assert.True(Helper.GetIsGearRetractable(new Offset<byte>("helper", 0x060C) { Value = 1 }));
        }
    }
}
