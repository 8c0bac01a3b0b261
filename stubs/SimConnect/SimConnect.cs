// Stand-in for Microsoft.FlightSimulator.SimConnect (the managed SimConnect library of the simulator,
// which can't be had here): the members the SimConnect backend calls, playing the simulator from the
// scenario file named by FLIGHTSIM_SCENARIO (see stubs/Scenario). Its window messages reach the
// backend's form through the form's own WndProc, on the form's thread.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace Microsoft.FlightSimulator.SimConnect
{
    public enum SIMCONNECT_DATATYPE
    {
        INVALID, INT32, INT64, FLOAT32, FLOAT64, STRING8, STRING32, STRING64, STRING128, STRING256, STRING260, STRINGV,
        INITPOSITION, MARKERSTATE, WAYPOINT, LATLONALT, XYZ
    }

    public enum SIMCONNECT_SIMOBJECT_TYPE { USER, ALL, AIRCRAFT, HELICOPTER, BOAT, GROUND }

    public enum SIMCONNECT_TEXT_TYPE { PRINT_WHITE }

    public enum SIMCONNECT_EVENT_FLAG { DEFAULT }

    public enum SIMCONNECT_DATA_SET_FLAG { DEFAULT }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct SIMCONNECT_DATA_INITPOSITION
    {
        public double Latitude;
        public double Longitude;
        public double Altitude;
        public double Pitch;
        public double Bank;
        public double Heading;
        public uint OnGround;
        public uint Airspeed;
    }

    public class SIMCONNECT_RECV
    {
    }

    public class SIMCONNECT_RECV_EXCEPTION : SIMCONNECT_RECV
    {
        public uint dwException;
    }

    public class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE : SIMCONNECT_RECV
    {
        public uint dwRequestID;
        public object[] dwData;
    }

    public delegate void RecvQuitEventHandler(SimConnect sender, SIMCONNECT_RECV data);
    public delegate void RecvExceptionEventHandler(SimConnect sender, SIMCONNECT_RECV_EXCEPTION data);
    public delegate void RecvSimobjectDataBytypeEventHandler(SimConnect sender, SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE data);

    public class SimConnect : IDisposable
    {
        public const uint SIMCONNECT_OBJECT_ID_USER = 0;

        private static readonly MethodInfo wndProc = typeof(Control).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic);
        private readonly Scenario scenario;
        private readonly IntPtr hWnd;
        private readonly int userEventWin32;
        private readonly Dictionary<string, List<string>> definitions = new Dictionary<string, List<string>>();
        private readonly Dictionary<string, Type> structures = new Dictionary<string, Type>();
        private readonly Queue<SIMCONNECT_RECV> received = new Queue<SIMCONNECT_RECV>();
        private bool quitSent;

        public event RecvQuitEventHandler OnRecvQuit;
        public event RecvExceptionEventHandler OnRecvException;
        public event RecvSimobjectDataBytypeEventHandler OnRecvSimobjectDataBytype;

        /// <summary>
        /// Fails as the real library does when no simulator is running.
        /// </summary>
        public SimConnect(string szName, IntPtr hWnd, uint UserEventWin32, WaitHandle hEventHandle, uint ConfigIndex)
        {
            scenario = Scenario.Open();
            if (scenario == null)
            {
                throw new COMException("Error occurred in a call to SimConnect: no simulator is running");
            }
            this.hWnd = hWnd;
            userEventWin32 = (int)UserEventWin32;
        }

        /// <summary>
        /// Only the datum name is kept and units, type and epsilon are ignored, so values arrive in
        /// the scenario's own units instead of being converted to UnitsName as the real library
        /// does.
        /// </summary>
        public void AddToDataDefinition(Enum DefineID, string DatumName, string UnitsName, SIMCONNECT_DATATYPE DatumType, float fEpsilon, uint DatumID)
        {
            if (!definitions.ContainsKey(DefineID.ToString()))
            {
                definitions[DefineID.ToString()] = new List<string>();
            }
            definitions[DefineID.ToString()].Add(DatumName);
        }

        public void RegisterDataDefineStruct<T>(Enum dwID)
        {
            structures[dwID.ToString()] = typeof(T);
        }

        /// <summary>
        /// Takes the next scenario line, builds the registered structure from it and signals the
        /// window; past the last line the simulator quits.
        /// </summary>
        public void RequestDataOnSimObjectType(Enum RequestID, Enum DefineID, uint dwRadiusMeters, SIMCONNECT_SIMOBJECT_TYPE type)
        {
            Type structure;
            if (!definitions.ContainsKey(DefineID.ToString()) || !structures.TryGetValue(DefineID.ToString(), out structure))
            {
                throw new COMException("SimConnect: unknown data definition " + DefineID);
            }

            SIMCONNECT_RECV message;
            if (scenario.Advance())
            {
                message = new SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE { dwRequestID = Convert.ToUInt32(RequestID), dwData = new[] { Build(structure) } };
            }
            else if (!quitSent)
            {
                // Past the last scenario line a quit message is sent once and later requests are
                // dropped, whereas the real library sends quit only when the simulator closes.
                quitSent = true;
                message = new SIMCONNECT_RECV();
            }
            else
            {
                return;
            }

            lock (received)
            {
                received.Enqueue(message);
            }
            var window = Control.FromHandle(hWnd);
            window.BeginInvoke((Action)(() => wndProc.Invoke(window, new object[] { Message.Create(hWnd, userEventWin32, IntPtr.Zero, IntPtr.Zero) })));
        }

        /// <summary>
        /// Called from the window procedure: raises the events of every message received so far.
        /// </summary>
        public void ReceiveMessage()
        {
            while (true)
            {
                SIMCONNECT_RECV message;
                lock (received)
                {
                    if (received.Count == 0)
                    {
                        return;
                    }
                    message = received.Dequeue();
                }

                var data = message as SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE;
                if (data != null)
                {
                    OnRecvSimobjectDataBytype?.Invoke(this, data);
                }
                else
                {
                    OnRecvQuit?.Invoke(this, message);
                }
            }
        }

        /// <summary>
        /// An init position moves the simulated aircraft.
        /// </summary>
        public void SetDataOnSimObject(Enum DefineID, uint ObjectID, SIMCONNECT_DATA_SET_FLAG Flags, object pDataSet)
        {
            // Only an init position is applied and any other data set is ignored here, unlike the
            // real library, which writes it to the simulator.
            if (pDataSet is SIMCONNECT_DATA_INITPOSITION)
            {
                var position = (SIMCONNECT_DATA_INITPOSITION)pDataSet;
                scenario.Set("Latitude", position.Latitude);
                scenario.Set("Longitude", position.Longitude);
                scenario.Set("Altitude", position.Altitude);
                scenario.Set("Heading", position.Heading);
                scenario.Set("AirspeedTrue", position.Airspeed);
                scenario.Set("SimOnGround", position.OnGround != 0);
            }
        }

        public void Text(SIMCONNECT_TEXT_TYPE type, float fTimeSeconds, Enum EventID, object pDataSet)
        {
            // The text goes to standard error rather than onto the simulator's screen.
            Console.Error.WriteLine("[SimConnect text] " + pDataSet);
        }

        /// <summary>
        /// This is empty here, whereas the real library closes the connection.
        /// </summary>
        public void Dispose()
        {
        }

        private object Build(Type structure)
        {
            object result = Activator.CreateInstance(structure);
            // Fields are filled by matching their names to the scenario's columns, not by the
            // order of AddToDataDefinition as in the real library; a field with no value keeps its
            // default.
            foreach (var field in structure.GetFields())
            {
                var text = scenario.GetText(field.Name);
                if (text == null)
                {
                    continue;
                }
                object value = field.FieldType == typeof(string) ? (object)text
                    : field.FieldType == typeof(bool) ? (object)(scenario.GetNumber(field.Name) != 0)
                    : Convert.ChangeType(scenario.GetNumber(field.Name), field.FieldType, CultureInfo.InvariantCulture);
                field.SetValue(result, value);
            }
            return result;
        }
    }
}
