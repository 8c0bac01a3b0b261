/*
 * Runs one simulator backend, picked by the first argument, prints every event it raises, and
 * keeps a message loop going until the run should end. The shared done flag signals the end.
 * Disconnected sets it, and so does NewDataAvailable once the count of data events passes the
 * scenario's non-blank line count minus one. A 100 ms Forms timer checks done on the loop thread,
 * then stops polling and exits the loop.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using FlightSimulatorManager.Services;

// Watches a flight through one simulator backend and prints every IManager event it raises.
// Usage: FlightMonitor.exe ENGINE SCENARIO   (ENGINE: SimConnect62615, FSUIPC or XPlane)
// The simulator is the stand-in playing SCENARIO; the monitor stops at its end. Countries come from the
// reverse geocoder, reached as the HTTP proxy (see run.sh).
class Program
{
    /// <summary>
    /// Counts NewDataAvailable events. It is only incremented inside that handler and compared with
    /// lines there.
    /// </summary>
    static int dataEvents;
    static bool done;

    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length != 2 || !File.Exists(args[1]))
        {
            Console.Error.WriteLine("usage: FlightMonitor SimConnect62615|FSUIPC|XPlane SCENARIO");
            return 2;
        }
        // Set before the backend is constructed, because the FSUIPC world connects and polls once
        // in its constructor.
        Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", Path.GetFullPath(args[1]));
        // With 6 non-blank lines this is 5, so done becomes true on the 6th data event (6 > 5).
        int lines = File.ReadAllLines(args[1]).Count(l => l.Trim().Length > 0) - 1;

        IManager world;
        switch (args[0])
        {
            case "SimConnect62615": world = new FlightSimulatorManager.SimConnect62615.FlightSimulatorWorld(); break;
            case "FSUIPC": world = new FlightSimulatorManager.FSUIPC_Implementation.FlightSimulatorWorld(); break;
            case "XPlane": world = new FlightSimulatorManager.XPlaneImplementation.FlightSimulatorWorld(); break;
            default: Console.Error.WriteLine("unknown engine " + args[0]); return 2;
        }

        world.TakeOffStart += (s, e) => Print("TakeOffStart", e, e.AircraftName);
        world.TakeOffFinish += (s, e) => Print("TakeOffFinish", e, e.AircraftName);
        world.TakeOffInterrupted += (s, e) => Print("TakeOffInterrupted", e, e.AircraftName);
        world.LandingStart += (s, e) => Print("LandingStart", e);
        world.LandingFinish += (s, e) => Print("LandingFinish", e);
        world.LandingInterrupted += (s, e) => Print("LandingInterrupted", e);
        world.AdviceAltitudeReached += (s, e) => Print("AdviceAltitudeReached", e, world.AdviceAltitude + " ft");
        world.StallWarningChanged += (s, e) => Print("StallWarningChanged", e, e.OldStallStatus + " -> " + e.NewStallStatus);
        world.MovementChanged += (s, e) => Print("MovementChanged", e, "in movement: " + e.InMovement);
        world.CountryChanged += (s, e) => Print("CountryChanged", e, e.OldCountryName + " -> " + e.NewCountryName);
        world.NewAircraftPositionAvailable += (s, e) => Print("NewAircraftPositionAvailable", e, world.Country + ", " + world.Province + ", " + world.City);
        world.AircraftChanged += (s, e) => Console.WriteLine("AircraftChanged: " + world.AircraftName);
        // Prints only the first time, because the FSUIPC backend raises Disconnected on every tick
        // while the link is down.
        world.Disconnected += (s, e) => { if (!done) Console.WriteLine("Disconnected"); done = true; };
        world.NewDataAvailable += (s, e) =>
        {
            Console.WriteLine("NewDataAvailable {0}: {1} alt {2:0} ft, {3:0} kt ground, {4:0} kt IAS, hdg {5:0}, on ground {6}, fuel {7:0} kg",
                ++dataEvents, world.AircraftName, world.Altitude, world.GroundVelocity, world.AirspeedIndicated, world.Heading, world.IsAircraftOnGround, world.FuelTotalQuantityWeight);
            done |= dataEvents > lines;
        };

        world.TimerReadData = 200;
        world.TimerAircraftPosition = 1000;
        world.TimerTakeOff = 1000;
        world.TimerLanding = 1000;
        Console.WriteLine("{0} on {1}: connected {2}", args[0], world.Simulator, world.IsConnected);
        // Called after all handlers are attached, so no event from the first poll is missed.
        world.StartTimer();

        var poll = new Timer { Interval = 100 };
        // Stops polling before leaving the loop, so Main returns 0 with no further ticks
        // scheduled.
        poll.Tick += (s, e) => { if (done) { world.StopTimer(); Application.ExitThread(); } };
        poll.Start();
        // Runs a message loop with no form, which lets the Forms timer tick.
        Application.Run();
        return 0;
    }

    static void Print(string name, FlightSimulatorEventArgs e, string detail = null)
    {
        // A null detail leaves out the colon and suffix.
        Console.WriteLine("{0} at {1:0.0000}, {2:0.0000}{3}", name, e.Latitude, e.Longitude, detail == null ? string.Empty : ": " + detail);
    }
}
