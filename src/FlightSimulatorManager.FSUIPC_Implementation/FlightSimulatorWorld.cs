/*
 * Polls a flight simulator connection on timers and turns differences between successive samples
 * into events: take-off, landing, advice altitude, stall warning, movement, aircraft change and
 * country change. The constructor creates and connects the FSUIPCConnector, fetches data once and
 * builds four timers. StartTimer then enables only the read-data and position timers. The take-off
 * and landing timers are one-shot windows started by the read-data handler. Each read tick
 * refreshes the connector, compares the new values with the old* fields, raises change events and
 * finally NewDataAvailable. Nearly every property reads the connector's CurrentFlightData by key,
 * so it shows the sample from the last RequestData call. The timers are System.Timers.Timer
 * instances with no SynchronizingObject, so every event is raised on a thread-pool thread, not on
 * the caller's thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FlightSimulatorManager.Services;
using FlightSimulatorManager.Services.Helpers;
using System.Timers;

namespace FlightSimulatorManager.FSUIPC_Implementation
{
    public class FlightSimulatorWorld : IManager
    {
        /// <summary>
        /// Country, City and Province each call this service afresh with the current latitude and
        /// longitude on every read.
        /// </summary>
        private ILookupCountry lookupCountryService = new GoogleMapLookupContry();
        private double mAdviceAltitude;
        private double mAdviceAltitudeTolerance;
        private IConnector fsm;
        private Dictionary<string, Timer> timers;
        /// <summary>
        /// Last on-ground state seen by the read handler. It starts true, so a first sample taken
        /// in the air raises TakeOffStart.
        /// </summary>
        private bool oldStateSimOnGround = true;
        /// <summary>
        /// True while the take-off window timer runs. Touching down in that window counts as an
        /// interrupted take-off, not as a landing.
        /// </summary>
        private bool takeOffBegin = false;
        /// <summary>
        /// True while the landing window timer runs. Leaving the ground in that window counts as an
        /// interrupted landing, not as a new take-off.
        /// </summary>
        private bool landingBegin = false;
        /// <summary>
        /// Latched when altitude enters the narrow band and cleared only outside the wider
        /// AdviceAltitudeTolerance band, so hovering near the edge does not refire the event.
        /// </summary>
        private bool altitudeReached = false;
        /// <summary>
        /// Half-width of the narrow band that fires AdviceAltitudeReached.
        /// </summary>
        private double internalAltitudeTolerance = 15;
        private bool oldStallStatus = false;
        /// <summary>
        /// Backing state for InMovement, updated only by the read handler.
        /// </summary>
        private bool oldMovementState = false;
        /// <summary>
        /// Starts empty, so the first position tick only records a country and raises no
        /// CountryChanged.
        /// </summary>
        private string oldCountryName = String.Empty;
        private string oldAircraftName = String.Empty;
        /// <summary>
        /// Ground speeds above this value count as moving; speeds at or below it count as stopped.
        /// </summary>
        private double groundVelocityThreshold = 1;

        /// <summary>
        /// The Disconnected handler is attached before connecting. The data request is set up and
        /// fetched once before any timer exists, so CurrentFlightData holds values early. The
        /// timers are created disabled, so no polling happens until StartTimer.
        /// </summary>
        public FlightSimulatorWorld()
        {
            fsm = new FSUIPCConnector();
            fsm.Disconnected += new EventHandler(fsm_Disconnected);
            fsm.Connect();
            fsm.InitDataRequest();
            fsm.RequestData();

            InitTimers();

            // With the default internal tolerance of 15, advice altitude 400 fires strictly
            // between 385 and 415 and rearms at or beyond 300 or 500.
            AdviceAltitude = 400;
            AdviceAltitudeTolerance = 100;
        }

        /// <summary>
        /// Forwards the connector's event with the connector, not this object, as sender.
        /// </summary>
        private void fsm_Disconnected(object sender, EventArgs e)
        {
            if (Disconnected != null) Disconnected(sender, e);
        }
        /// <summary>
        /// Intervals are in milliseconds: reads every 1 s, position every 30 s, and 30 s take-off
        /// and landing windows. The two windows have AutoReset false, so they elapse once per
        /// Start.
        /// </summary>
        private void InitTimers()
        {
            timers = new Dictionary<string, Timer>();

            timers.Add(Constants.READ_DATA_TIMER, new Timer(1000));
            timers[Constants.READ_DATA_TIMER].AutoReset = true;
            timers[Constants.READ_DATA_TIMER].Enabled = false;
            timers[Constants.READ_DATA_TIMER].Elapsed += new ElapsedEventHandler(readDataTimer_Elapsed);
            timers.Add(Constants.POSITION_TIMER, new Timer(30000));
            timers[Constants.POSITION_TIMER].AutoReset = true;
            timers[Constants.POSITION_TIMER].Enabled = false;
            timers[Constants.POSITION_TIMER].Elapsed += new ElapsedEventHandler(aircraftPositionTimer_Elapsed);

            timers.Add(Constants.TAKEOFF_TIMER, new Timer(30000));
            timers[Constants.TAKEOFF_TIMER].AutoReset = false;
            timers[Constants.TAKEOFF_TIMER].Enabled = false;
            timers[Constants.TAKEOFF_TIMER].Elapsed += new ElapsedEventHandler(takeOffTimer_Elapsed);

            timers.Add(Constants.LANDING_TIMER, new Timer(30000));
            timers[Constants.LANDING_TIMER].AutoReset = false;
            timers[Constants.LANDING_TIMER].Enabled = false;
            timers[Constants.LANDING_TIMER].Elapsed += new ElapsedEventHandler(landingTimer_Elapsed);
        }

        /// <summary>
        /// When the connection is gone, Disconnected is raised with this object as sender and the
        /// tick ends. The read timer keeps running, so the event repeats every tick until the timer
        /// is stopped.
        /// </summary>
        private void readDataTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (!this.fsm.Connected)
            {
                if (Disconnected != null) Disconnected(this, new EventArgs());
                return;
            }
            // Refreshes the sample first, because every property below reads CurrentFlightData.
            fsm.RequestData();

            // event take off start
            if (!this.IsAircraftOnGround &&
                this.oldStateSimOnGround &&
                !this.landingBegin)
            {
                // The four take-off and landing blocks run in order on one tick, and each updates
                // oldStateSimOnGround before the next block tests it. For example, a touchdown
                // inside the take-off window fires TakeOffInterrupted and sets the state to true,
                // so the landing-start block below does not also fire.
                oldStateSimOnGround = false;
                timers[Constants.TAKEOFF_TIMER].Start();
                takeOffBegin = true;
                if (this.TakeOffStart != null) TakeOffStart(this, new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName));
            }
            // event take off interrupt
            if (this.IsAircraftOnGround &&
                !this.oldStateSimOnGround &&
                takeOffBegin)
            {
                oldStateSimOnGround = true;
                timers[Constants.TAKEOFF_TIMER].Stop();
                this.takeOffBegin = false;
                if (this.TakeOffInterrupted != null) TakeOffInterrupted(this, new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName));
            }
            // event landing start
            if (this.IsAircraftOnGround &&
                !this.oldStateSimOnGround &&
                !this.takeOffBegin)
            {
                // Reached only when no take-off window is open, that is, after TakeOffFinish or
                // when no take-off began.
                oldStateSimOnGround = true;
                timers[Constants.LANDING_TIMER].Start();
                this.landingBegin = true;
                if (this.LandingStart != null) LandingStart(this, new LandingEventArgs(this.Latitude, this.Longitude));
            }
            // event landing interrupt
            if (!this.IsAircraftOnGround &&
                this.oldStateSimOnGround &&
                this.landingBegin)
            {
                oldStateSimOnGround = false;
                timers[Constants.LANDING_TIMER].Stop();
                this.landingBegin = false;
                if (this.LandingInterrupted != null) LandingInterrupted(this, new LandingEventArgs(this.Latitude, this.Longitude));
            }

            // event advice altitude start
            if (!this.altitudeReached)
            {
                // Strict comparisons: with advice 400, an altitude of exactly 385 does not fire,
                // but 386 does.
                Double v_min = this.AdviceAltitude - internalAltitudeTolerance;
                Double v_max = this.AdviceAltitude + internalAltitudeTolerance;
                if ((this.Altitude > v_min) && (this.Altitude < v_max))
                {
                    this.altitudeReached = true;
                    if (this.AdviceAltitudeReached != null) AdviceAltitudeReached(this, new AltitudeEventArgs(this.Latitude, this.Longitude));
                }
            }
            // event advice altitude reset
            if (altitudeReached)
            {
                // Uses the wider public tolerance, so once fired at 390 the latch stays set until
                // altitude is at most 300 or at least 500.
                Double v_min = this.AdviceAltitude - this.AdviceAltitudeTolerance;
                Double v_max = this.AdviceAltitude + this.AdviceAltitudeTolerance;
                if ((this.Altitude <= v_min) || (this.Altitude >= v_max))
                {
                    this.altitudeReached = false;
                }
            }

            // stall warning
            if (this.StallWarning != this.oldStallStatus)
            {
                // The event carries both the previous and the new state. Old is updated
                // afterwards, so each change is reported once.
                if (StallWarningChanged != null) StallWarningChanged(this, 
                    new StallWarningEventArgs(this.Latitude, this.Longitude, this.oldStallStatus, this.StallWarning));
                this.oldStallStatus = this.StallWarning;
            }

            // event movement changed
            if (this.InMovement)
            {
                // InMovement is read after oldMovementState is assigned, so the event carries the
                // new state. For example, moving at speed 0.5 switches to stopped and reports
                // false.
                if (this.GroundVelocity <= groundVelocityThreshold)
                {
                    oldMovementState = false;
                    if (this.MovementChanged != null)
                    {
                        MovementChanged(this, new MovementChangedEventArgs(this.Latitude, this.Longitude, this.InMovement));
                    }
                }
            }
            else
            {
                if (this.GroundVelocity > groundVelocityThreshold)
                {
                    oldMovementState = true;
                    if (this.MovementChanged != null)
                    {
                        MovementChanged(this, new MovementChangedEventArgs(this.Latitude, this.Longitude, this.InMovement));
                    }
                }
            }

            // event aircraft changed
            if (this.AircraftName != this.oldAircraftName)
            {
                // The first non-empty name is only stored, so AircraftChanged fires only on a
                // later change of name.
                if (!String.IsNullOrEmpty(this.oldAircraftName))
                {
                    if (this.AircraftChanged != null) AircraftChanged(this, new EventArgs());
                }
                this.oldAircraftName = this.AircraftName;
            }

            // Raised on every connected tick, after all the change events.
            if (this.NewDataAvailable != null) NewDataAvailable(this, new DataAvailableEventArgs(this.Latitude, this.Longitude));
        }
        /// <summary>
        /// Country is read up to three times here, and each read performs its own lookup. The
        /// position arguments are built before the country check, and this handler does not test
        /// Connected.
        /// </summary>
        private void aircraftPositionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            AircraftPositionEventArgs ev = new AircraftPositionEventArgs(this.Latitude, this.Longitude);

            if (!String.IsNullOrEmpty(this.oldCountryName) &&
                this.oldCountryName != this.Country)
            {
                CountryChangedEventArgs ev2 = new CountryChangedEventArgs(this.Latitude, this.Longitude, this.oldCountryName, this.Country);
                if (this.CountryChanged != null) CountryChanged(this, ev2);
            }
            this.oldCountryName = this.Country;

            if (NewAircraftPositionAvailable != null) NewAircraftPositionAvailable(this, ev);
        }
        private void takeOffTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            TakeOffEventArgs tev = new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName);
            // Ending the window lets a later touchdown count as a landing. oldStateSimOnGround is
            // left as the read handler set it.
            this.takeOffBegin = false;
            if (this.TakeOffFinish != null) TakeOffFinish(this, tev);
        }
        private void landingTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            LandingEventArgs tev = new LandingEventArgs(this.Latitude, this.Longitude);
            // Ending the window lets a later lift-off count as a new take-off.
            this.landingBegin = false;
            if (this.LandingFinish != null) LandingFinish(this, tev);
        }

        // event
        public event TakeOffFinishEventHandler TakeOffFinish;
        public event TakeOffStartEventHandler TakeOffStart;
        public event TakeOffInterruptedEventHandler TakeOffInterrupted;
        public event AfterLandingEventHandler LandingFinish;
        public event BeforeLandingEventHandler LandingStart;
        /// <summary>
        /// Raised when the aircraft leaves the ground during an open landing window.
        /// </summary>
        public event GoAroundEventHandler LandingInterrupted;
        public event AdviceAltitudeReachedEventHandler AdviceAltitudeReached;
        public event NewDataAvailableEventHandler NewDataAvailable;
        public event AircraftRelocatedEventHandler NewAircraftPositionAvailable;
        public event CountryChangedEventHandler CountryChanged;
        public event StallWarningEventHandler StallWarningChanged;
        public event MovementChangedEventHandler MovementChanged;
        public event EventHandler AircraftChanged;
        public event EventHandler Disconnected;

        /// <summary>
        /// Compared with Altitude on each read tick. Changing it does not clear an existing latch.
        /// </summary>
        public double AdviceAltitude { get { return mAdviceAltitude; } set { mAdviceAltitude = value; } }

        public double AdviceAltitudeTolerance { get { return mAdviceAltitudeTolerance; } set { mAdviceAltitudeTolerance = value; } }

        public String AircraftName
        {
            get
            {
                // Strips NUL padding and whitespace, then cuts at "Paint" together with the
                // character before it. For example, "Cessna 172 Paint1" has "Paint" at index 11,
                // so Substring(0, 10) gives "Cessna 172".
                var result = this.fsm.CurrentFlightData["AircraftName"].Value.ToString();
                result = result.Trim('\0');
                result = result.Trim();
                if (result.Contains("Paint"))
                    result = result.Substring(0, result.IndexOf("Paint") - 1);
                return result;
            }
        }
        /// <summary>
        /// These casts unbox the stored object, so each key must hold exactly the cast type; a
        /// boxed float read as double throws InvalidCastException.
        /// </summary>
        public double Latitude { get { return ((double)this.fsm.CurrentFlightData["Latitude"].Value); } }
        public double Longitude { get { return ((double)this.fsm.CurrentFlightData["Longitude"].Value); } }
        public double Altitude { get { return ((double)this.fsm.CurrentFlightData["Altitude"].Value); } }
        public int SurfaceType { get { return ((int)this.fsm.CurrentFlightData["SurfaceType"].Value); } }
        public double GroundVelocity { get { return ((double)this.fsm.CurrentFlightData["GroundVelocity"].Value); } }
        public double AltitudeAboveGround { get { return ((double)this.fsm.CurrentFlightData["AltitudeAboveGround"].Value); } }
        public Boolean IsAircraftOnGround { get { return ((bool)this.fsm.CurrentFlightData["SimOnGround"].Value); } }
        /// <summary>
        /// Scales the stored rate by 60, so a stored 5 returns 300.
        /// </summary>
        public double VerticalSpeed { get { return ((double)this.fsm.CurrentFlightData["VerticalSpeed"].Value) * 60.0; } }
        public double FlapsPercent { get { return ((double)this.fsm.CurrentFlightData["FlapsPercent"].Value); } }
        public double AirspeedTrue { get { return ((double)this.fsm.CurrentFlightData["AirspeedTrue"].Value); } }
        public double AirspeedIndicated { get { return ((double)this.fsm.CurrentFlightData["AirspeedIndicated"].Value); } }
        public double Heading { get { return ((double)this.fsm.CurrentFlightData["Heading"].Value); } }
        /// <summary>
        /// Always empty; no connector data is read.
        /// </summary>
        public String GpsApproachAirportID { get { return String.Empty; } }
        public Boolean IsConnected { get { return this.fsm.Connected; } }
        public Boolean StallWarning { get { return ((bool)this.fsm.CurrentFlightData["StallWarning"].Value); } }
        /// <summary>
        /// Each of these three properties runs a separate lookup, so reading all three makes three
        /// calls.
        /// </summary>
        public String Country { get { return lookupCountryService.GetGeographicalInformation(this.Latitude, this.Longitude).Country; } }
        public String City { get { return lookupCountryService.GetGeographicalInformation(this.Latitude, this.Longitude).City; } }
        public String Province { get { return lookupCountryService.GetGeographicalInformation(this.Latitude, this.Longitude).Province; } }
        /// <summary>
        /// Setting these Interval values takes effect for later elapses; the READ_DATA and POSITION
        /// intervals also apply after StartTimer. A one-shot TAKEOFF or LANDING timer that has
        /// elapsed starts again when its Interval is set, so a closed window is started and
        /// stopped once first.
        /// </summary>
        public double TimerAircraftPosition { get { return this.timers[Constants.POSITION_TIMER].Interval; } set { this.timers[Constants.POSITION_TIMER].Interval = value; } }
        public double TimerTakeOff { get { return this.timers[Constants.TAKEOFF_TIMER].Interval; } set { if (!this.timers[Constants.TAKEOFF_TIMER].Enabled) { this.timers[Constants.TAKEOFF_TIMER].Start(); this.timers[Constants.TAKEOFF_TIMER].Stop(); } this.timers[Constants.TAKEOFF_TIMER].Interval = value; } }
        public double TimerLanding { get { return this.timers[Constants.LANDING_TIMER].Interval; } set { if (!this.timers[Constants.LANDING_TIMER].Enabled) { this.timers[Constants.LANDING_TIMER].Start(); this.timers[Constants.LANDING_TIMER].Stop(); } this.timers[Constants.LANDING_TIMER].Interval = value; } }
        public double TimerReadData { get { return this.timers[Constants.READ_DATA_TIMER].Interval; } set { this.timers[Constants.READ_DATA_TIMER].Interval = value; } }
        /// <summary>
        /// Reflects the decision of the last read tick, not the live ground speed.
        /// </summary>
        public Boolean InMovement { get { return oldMovementState; } }
        public double Banking { get { return ((double)this.fsm.CurrentFlightData["PlaneBankDegrees"].Value); } }
        public double RpmEngine1 { get { return ((double)this.fsm.CurrentFlightData["RpmEngine1"].Value); } }
        public double RpmEngine2 { get { return ((double)this.fsm.CurrentFlightData["RpmEngine2"].Value); } }
        public double RpmEngine3 { get { return ((double)this.fsm.CurrentFlightData["RpmEngine3"].Value); } }
        public double RpmEngine4 { get { return ((double)this.fsm.CurrentFlightData["RpmEngine4"].Value); } }
        /// <summary>
        /// Already in kilograms: FSUIPCConnector converts the pounds (1000 lb gives about 453.6 kg).
        /// </summary>
        public double FuelTotalQuantityWeight { get { return ((double)this.fsm.CurrentFlightData["FuelTotalQuantityWeight"].Value); } }
        public double TotalWeight { get { return ((double)this.fsm.CurrentFlightData["TotalWeight"].Value); } }
        public double EngineFuelFlow1 { get { return ((double)this.fsm.CurrentFlightData["EngineFuelFlow1"].Value); } }
        public double EngineFuelFlow2 { get { return ((double)this.fsm.CurrentFlightData["EngineFuelFlow2"].Value); } }
        public double EngineFuelFlow3 { get { return ((double)this.fsm.CurrentFlightData["EngineFuelFlow3"].Value); } }
        public double EngineFuelFlow4 { get { return ((double)this.fsm.CurrentFlightData["EngineFuelFlow4"].Value); } }
        /// <summary>
        /// Each light property is true only when every bit of its mask is set in the LightOnStates
        /// word.
        /// </summary>
        public Boolean LightNavigationOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_NAVIGATION_MASK) == Constants.LIGHT_NAVIGATION_MASK); } }
        public Boolean LightBeaconOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_BEACON_MASK) == Constants.LIGHT_BEACON_MASK); } }
        public Boolean LightLandingOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_LANDING_MASK) == Constants.LIGHT_LANDING_MASK); } }
        public Boolean LightTaxiOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_TAXI_MASK) == Constants.LIGHT_TAXI_MASK); } }
        public Boolean LightStrobeOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_STROBE_MASK) == Constants.LIGHT_STROBE_MASK); } }
        public Boolean LightPanelOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_PANEL_MASK) == Constants.LIGHT_PANEL_MASK); } }
        public Boolean LightRecognitionOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_RECOGNITION_MASK) == Constants.LIGHT_RECOGNITION_MASK); } }
        public Boolean LightWingOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_WING_MASK) == Constants.LIGHT_WING_MASK); } }
        public Boolean LightLogoOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_LOGO_MASK) == Constants.LIGHT_LOGO_MASK); } }
        public Boolean LightCabinOn { get { return ((((int)this.fsm.CurrentFlightData["LightOnStates"].Value) & Constants.LIGHT_CABIN_MASK) == Constants.LIGHT_CABIN_MASK); } }
        public double KohlsmanSettingHg { get { return ((double)this.fsm.CurrentFlightData["KohlsmanSettingHg"].Value); } }
        public double SimulationRate { get { return ((double)this.fsm.CurrentFlightData["SimulationRate"].Value); } }
        /// <summary>
        /// Uses ToString of whatever object is stored, with no trimming, unlike AircraftName.
        /// </summary>
        public string Simulator { get { return this.fsm.CurrentFlightData["Simulator"].Value.ToString(); } }
        public int LocalTime { get { return ((int)this.fsm.CurrentFlightData["LocalTime"].Value); } }
        public double GeneralEngineThrottleLeverPosition1 { get { return ((double)this.fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition1"].Value); } }
        public double GeneralEngineThrottleLeverPosition2 { get { return ((double)this.fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition2"].Value); } }
        public double GeneralEngineThrottleLeverPosition3 { get { return ((double)this.fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition3"].Value); } }
        public double GeneralEngineThrottleLeverPosition4 { get { return ((double)this.fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition4"].Value); } }
        public double GearExtendedPercent { get { return ((double)this.fsm.CurrentFlightData["GearExtendedPercent"].Value); } }
        public Boolean AutopilotMaster { get { return ((bool)this.fsm.CurrentFlightData["AutopilotMaster"].Value); } }
        public Boolean OverspeedWarning { get { return ((bool)this.fsm.CurrentFlightData["OverspeedWarning"].Value); } }
        public Boolean IsSlewActive { get { return ((bool)this.fsm.CurrentFlightData["IsSlewActive"].Value); } }
        public double Realism { get { return ((double)this.fsm.CurrentFlightData["Realism"].Value); } }
        public Boolean UnlimitedFuel { get { return ((bool)this.fsm.CurrentFlightData["UnlimitedFuel"].Value); } }
        public double CanopyOpen { get { return ((double)this.fsm.CurrentFlightData["CanopyOpen"].Value); } }
        public Boolean RealismCrashDetection { get { return ((bool)this.fsm.CurrentFlightData["RealismCrashDetection"].Value); } }
        public Boolean RealismCrashWithOthers { get { return ((bool)this.fsm.CurrentFlightData["RealismCrashWithOthers"].Value); } }
        public Boolean BrakeParking { get { return ((bool)this.fsm.CurrentFlightData["BrakeParkingIndicator"].Value); } }
        public Boolean IsGearRetractable { get { return ((bool)this.fsm.CurrentFlightData["IsGearRetractable"].Value); } }
        public Boolean AmbientInCloud { get { return ((bool)this.fsm.CurrentFlightData["AmbientInCloud"].Value); } }
        public int EngineType { get { return ((int)this.fsm.CurrentFlightData["EngineType"].Value); } }
        public int TimeOfDay { get { return ((int)this.fsm.CurrentFlightData["TimeOfDay"].Value); } }

        /// <summary>
        /// Only reconnects; it does not re-run InitDataRequest or start any timer.
        /// </summary>
        public void Connect()
        {
            fsm.Connect();
        }
        public void Disconnect()
        {
            fsm.Disconnect();
        }
        /// <summary>
        /// Only the polling timers are started; the take-off and landing windows are started by the
        /// read handler.
        /// </summary>
        public void StartTimer()
        {
            timers[Constants.READ_DATA_TIMER].Enabled = true;
            timers[Constants.POSITION_TIMER].Enabled = true;
        }
        /// <summary>
        /// An open take-off or landing window still elapses and raises its Finish event after this.
        /// </summary>
        public void StopTimer()
        {
            timers[Constants.READ_DATA_TIMER].Enabled = false;
            timers[Constants.POSITION_TIMER].Enabled = false;
        }
        public void SetAircraftPosition(Double Latitude, Double Longitude, Double Heading)
        {
            // Uses altitude 0 and airspeed 0.
            SetAircraftPosition(Latitude, Longitude, Heading, 0, 0);
        }
        public void SetAircraftPosition(Double Latitude, Double Longitude, Double Heading, Double Altitude, uint Airspeed)
        {
            if (!this.fsm.Connected) return;
            // The connector takes altitude first, so this reorders the arguments relative to this
            // method's own parameters.
            this.fsm.SetAircraftPosition(Altitude, Latitude, Longitude, Heading, Airspeed);
        }
        public void SetDateTime(DateTime datetime)
        {
            if (!this.fsm.Connected) return;
            // Does nothing, without signalling, when not connected.
            this.fsm.SetDateTime(datetime);
        }
        public void SendMessage(string message, double duration)
        {
            if (!this.fsm.Connected) return;
            // Duration is narrowed to float for the connector; the call is skipped when not
            // connected.
            fsm.SendMessage(message, (float)duration);
        }
    }
}
