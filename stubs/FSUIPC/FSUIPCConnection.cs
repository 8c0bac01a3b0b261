// Stand-in for the FSUIPC client library (the simulator's FSUIPC module can't be had here): the members
// the FSUIPC backend calls. A running simulator is the scenario file named by FLIGHTSIM_SCENARIO (see
// stubs/Scenario), whose values are in the simulator's own units (feet, knots, degrees, pounds, ...);
// Process encodes them at the offsets the backend reads, in the raw units its Helper decodes, and
// applies the offsets the backend wrote (position, heading, airspeed) to the simulated aircraft; a text
// written at 0x3380 is shown by printing it to stderr. Once FLIGHTSIM_SCENARIO names no file, the
// simulator has quit and Process fails until the connection is opened again.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace FSUIPC
{
    public class FSUIPCException : Exception
    {
        public FSUIPCException(string message) : base(message)
        {
        }
    }

    internal interface IOffset
    {
        int Address { get; }
        bool Written { get; set; }
        object Raw { get; set; }
    }

    public class Offset<T> : IOffset
    {
        private T value;

        public Offset(string dataGroupName, int address) : this(dataGroupName, address, 0)
        {
        }

        public Offset(string dataGroupName, int address, int length)
        {
            Address = address;
            FSUIPCConnection.Register(dataGroupName, this);
        }

        public int Address { get; private set; }

        public bool Written { get; set; }

        /// <summary>
        /// Setting the value marks it to be written by the next Process of its group.
        /// </summary>
        public T Value
        {
            get { return value; }
            set { this.value = value; Written = true; }
        }

        object IOffset.Raw
        {
            get { return value; }
            set { this.value = (T)(typeof(T) == typeof(string) ? value : Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture)); }
        }
    }

    public class FsLatitude
    {
        public FsLatitude(long value)
        {
            DecimalDegrees = value * 90d / (10001750d * 4294967296d);
        }

        public double DecimalDegrees { get; private set; }
    }

    public class FsLongitude
    {
        public FsLongitude(long value)
        {
            DecimalDegrees = value * 360d / (4294967296d * 4294967296d);
        }

        public double DecimalDegrees { get; private set; }
    }

    public static class FSUIPCConnection
    {
        private const double TwoTo32 = 4294967296d;
        private const double FeetPerMetre = 3.28084;
        private static readonly object sync = new object();
        private static readonly Dictionary<string, List<IOffset>> groups = new Dictionary<string, List<IOffset>>();
        private static readonly HashSet<string> processedSinceAdvance = new HashSet<string>();
        private static Scenario scenario;
        private static bool served;

        /// <summary>
        /// Raw value of each offset, from the scenario's values.
        /// </summary>
        private static readonly Dictionary<int, Func<Scenario, object>> encoders = new Dictionary<int, Func<Scenario, object>>
        {
            { 0x3D00, s => s.GetText("AircraftName") ?? string.Empty },
            { 0x0560, s => s.GetNumber("Latitude") * 10001750d * TwoTo32 / 90d },
            { 0x0568, s => s.GetNumber("Longitude") / 360d * TwoTo32 * TwoTo32 },
            { 0x0570, s => s.GetNumber("Altitude") / FeetPerMetre * TwoTo32 },
            { 0x036C, s => s.GetNumber("StallWarning") },
            { 0x31E8, s => s.GetNumber("SurfaceType") },
            { 0x02B4, s => s.GetNumber("GroundVelocity") * 1852d / 3600d * 65536d },
            { 0x0020, s => (s.GetNumber("Altitude") - s.GetNumber("AltitudeAboveGround")) / FeetPerMetre * 256d },
            { 0x0366, s => s.GetNumber("SimOnGround") },
            { 0x02C8, s => s.GetNumber("VerticalSpeed") / FeetPerMetre * 256d },
            { 0x0BDC, s => s.GetNumber("FlapsPercent") / 100d * 16383d },
            { 0x02B8, s => s.GetNumber("AirspeedTrue") * 128d },
            { 0x02BC, s => s.GetNumber("AirspeedIndicated") * 128d },
            { 0x0580, s => Angle(s.GetNumber("Heading")) },
            { 0x02A0, s => 0 },
            { 0x057C, s => Angle(s.GetNumber("PlaneBankDegrees")) },
            { 0x0898, s => s.GetNumber("RpmEngine1") * 4d },
            { 0x0930, s => s.GetNumber("RpmEngine2") * 4d },
            { 0x09C8, s => s.GetNumber("RpmEngine3") * 4d },
            { 0x0A60, s => s.GetNumber("RpmEngine4") * 4d },
            { 0x08C8, s => 16384 },
            { 0x0960, s => 16384 },
            { 0x09F8, s => 16384 },
            { 0x0A90, s => 16384 },
            { 0x126C, s => s.GetNumber("FuelTotalQuantityWeight") },
            { 0x1330, s => (s.GetNumber("TotalWeight") - s.GetNumber("FuelTotalQuantityWeight")) * 256d },
            { 0x13FC, s => 0 },
            { 0x0918, s => s.GetNumber("EngineFuelFlow1") * 6d },
            { 0x09B0, s => s.GetNumber("EngineFuelFlow2") * 6d },
            { 0x0A48, s => s.GetNumber("EngineFuelFlow3") * 6d },
            { 0x0AE0, s => s.GetNumber("EngineFuelFlow4") * 6d },
            { 0x0D0C, s => s.GetNumber("LightOnStates") },
            { 0x0330, s => s.GetNumber("KohlsmanSettingHg") / 0.029530100524425507 * 16d },
            { 0x0C1A, s => s.GetNumber("SimulationRate") * 256d },
            { 0x3308, s => s.GetNumber("Simulator") },
            { 0x0C20, s => LocalTime(s.GetText("LocalTime")) },
            { 0x3AE8, s => s.GetNumber("GeneralEngineThrottleLeverPosition1") / 100d },
            { 0x3A28, s => s.GetNumber("GeneralEngineThrottleLeverPosition2") / 100d },
            { 0x3968, s => s.GetNumber("GeneralEngineThrottleLeverPosition3") / 100d },
            { 0x38A8, s => s.GetNumber("GeneralEngineThrottleLeverPosition4") / 100d },
            { 0x0BE8, s => s.GetNumber("GearExtendedPercent") / 100d * 16383d },
            { 0x07BC, s => s.GetNumber("AutopilotMaster") },
            { 0x036D, s => s.GetNumber("OverspeedWarning") },
            { 0x05DC, s => s.GetNumber("IsSlewActive") },
            { 0x0C44, s => s.GetNumber("Realism") / 100d },
            { 0x123F, s => s.GetNumber("UnlimitedFuel") },
            { 0x2A70, s => s.GetNumber("CanopyOpen") },
            { 0x0832, s => s.GetNumber("RealismCrashDetection") },
            { 0x0833, s => s.GetNumber("RealismCrashWithOthers") },
            { 0x0BC8, s => s.GetNumber("BrakeParkingIndicator") * 32767d },
            { 0x060C, s => s.GetNumber("IsGearRetractable") },
            { 0x2DF8, s => s.GetNumber("AmbientInCloud") },
            { 0x0609, s => s.GetNumber("EngineType") },
            { 0x115E, s => s.GetNumber("TimeOfDay") },
        };

        /// <summary>
        /// What a written offset does to the simulated aircraft.
        /// </summary>
        private static readonly Dictionary<int, Action<Scenario, double>> writers = new Dictionary<int, Action<Scenario, double>>
        {
            { 0x0560, (s, raw) => s.Set("Latitude", raw * 90d / (10001750d * TwoTo32)) },
            { 0x0568, (s, raw) => s.Set("Longitude", raw * 360d / (TwoTo32 * TwoTo32)) },
            { 0x0570, (s, raw) => s.Set("Altitude", raw / TwoTo32 * FeetPerMetre) },
            { 0x0580, (s, raw) => s.Set("Heading", (raw * 360d / TwoTo32 + 360d) % 360d) },
            { 0x02B8, (s, raw) => s.Set("AirspeedTrue", raw / 128d) },
        };

        internal static void Register(string group, IOffset offset)
        {
            lock (sync)
            {
                if (!groups.ContainsKey(group))
                {
                    groups[group] = new List<IOffset>();
                }
                groups[group].Add(offset);
            }
        }

        /// <summary>
        /// Fails when no simulator is running.
        /// </summary>
        public static void Open()
        {
            lock (sync)
            {
                scenario = Scenario.Open();
                served = false;
                processedSinceAdvance.Clear();
                if (scenario == null)
                {
                    throw new FSUIPCException("FSUIPC Error #2: FSUIPC_ERR_NOFS. Cannot find FSUIPC or WideFS.");
                }
            }
        }

        public static void Close()
        {
            lock (sync)
            {
                scenario = null;
                groups.Clear();
            }
        }

        /// <summary>
        /// Writes the offsets of the group that were set since the last call; otherwise reads them
        /// all, taking the next scenario line when this group was read on the current one already.
        /// </summary>
        public static void Process(string dataGroupName)
        {
            lock (sync)
            {
                if (scenario == null)
                {
                    throw new FSUIPCException("FSUIPC Error #9: FSUIPC_ERR_NOTOPEN. The connection to FSUIPC is not open.");
                }
                if (!Scenario.Running)
                {
                    throw new FSUIPCException("FSUIPC Error #12: FSUIPC_ERR_SENDMSG. The simulator is no longer running.");
                }
                List<IOffset> offsets;
                if (!groups.TryGetValue(dataGroupName, out offsets))
                {
                    return;
                }

                var written = offsets.Where(o => o.Written).ToList();
                foreach (var offset in written)
                {
                    Action<Scenario, double> writer;
                    if (writers.TryGetValue(offset.Address, out writer))
                    {
                        writer(scenario, Convert.ToDouble(offset.Raw, CultureInfo.InvariantCulture));
                    }
                    else if (offset.Address == 0x3380)
                    {
                        Console.Error.WriteLine("[FSUIPC message] " + Encoding.ASCII.GetString((byte[])offset.Raw).Split('\0')[0]);
                    }
                    offset.Written = false;
                }

                if (written.Count == 0 && (!served || processedSinceAdvance.Contains(dataGroupName)))
                {
                    scenario.Advance();
                    served = true;
                    processedSinceAdvance.Clear();
                }
                processedSinceAdvance.Add(dataGroupName);

                foreach (var offset in offsets)
                {
                    // An offset the scenario has no value for (payload stations, the message) keeps its own.
                    Func<Scenario, object> encoder;
                    if (encoders.TryGetValue(offset.Address, out encoder))
                    {
                        offset.Raw = encoder(scenario);
                    }
                    offset.Written = false;
                }
            }
        }

        private static double Angle(double degrees)
        {
            return (degrees >= 180d ? degrees - 360d : degrees) * TwoTo32 / 360d;
        }

        /// <summary>
        /// Seconds since midnight become "HH:mm:ss"; any other text is passed on as it is.
        /// </summary>
        private static string LocalTime(string text)
        {
            double seconds;
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out seconds))
            {
                return TimeSpan.FromSeconds(seconds).ToString(@"hh\:mm\:ss");
            }
            return text ?? "00:00:00";
        }
    }
}
