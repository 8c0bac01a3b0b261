using System;

namespace FlightSimulatorManager.Services
{
    /// <summary>
    /// Contract for a live connection to the flight simulator. It exposes the latest aircraft state
    /// as read-only properties, tuning values (advice altitude and timer intervals) as settable
    /// properties, and flight-phase transitions as events. Units differ between members: altitudes
    /// are in feet, but AdviceAltitudeTolerance is in meters. Convert before comparing the two.
    /// </summary>
    public interface IManager
    {
        #region Properties

        /// <summary>
        /// Get the advice altitude
        /// </summary>
        double AdviceAltitude { get; set; }

        /// <summary>
        /// Get/Set the advice altitude tolerance in meter
        /// </summary>
        double AdviceAltitudeTolerance { get; set; }

        /// <summary>
        /// Get the aircraft name
        /// </summary>
        string AircraftName { get; }

        /// <summary>
        /// Get the latitude (unit : degree)
        /// </summary>
        double Latitude { get; }

        /// <summary>
        /// Get the longitude (unit : degree)
        /// </summary>
        double Longitude { get; }

        /// <summary>
        /// Get the altitude (unit : feet)
        /// </summary>
        double Altitude { get; }

        /// <summary>
        /// Get the surface type
        /// </summary>
        int SurfaceType { get; }

        /// <summary>
        /// Get the ground speed (unit : knot)
        /// </summary>
        double GroundVelocity { get; }

        /// <summary>
        /// Get the Altitude above ground (unit : feet)
        /// </summary>
        double AltitudeAboveGround { get; }

        /// <summary>
        /// True if the air is onGround
        /// </summary>
        bool IsAircraftOnGround { get; }

        /// <summary>
        /// Get the vertical speed
        /// </summary>
        double VerticalSpeed { get; }

        /// <summary>
        /// Get the percent of use of the flaps (0 : not use, 100% : full)
        /// </summary>
        double FlapsPercent { get; }

        /// <summary>
        /// Get the True speed
        /// </summary>
        double AirspeedTrue { get; }

        /// <summary>
        /// Get the Indicated speed
        /// </summary>
        double AirspeedIndicated { get; }

        /// <summary>
        /// Get the heading (unit : radians to degree)
        /// </summary>
        double Heading { get; }

        /// <summary>
        /// Get the gps approach airport ID
        /// </summary>
        string GpsApproachAirportID { get; }

        /// <summary>
        /// True if the manager is linked to the simulator
        /// </summary>
        bool IsConnected { get; }

        /// <summary>
        /// True if a stall is detected
        /// </summary>
        bool StallWarning { get; }

        /// <summary>
        /// Get the country name
        /// </summary>
        string Country { get; }

        /// <summary>
        /// Get the city name if exists
        /// </summary>
        string City { get; }

        /// <summary>
        /// Get the province name if exists
        /// </summary>
        string Province { get; } 

        /// <summary>
        /// Get/Set the timer for the aircraft position
        /// </summary>
        double TimerAircraftPosition { get; set; }

        /// <summary>
        /// Get/Set the timer to determine a takeoff
        /// </summary>
        double TimerTakeOff { get; set; }

        /// <summary>
        /// Get/Set the timer to determine a landing
        /// </summary>
        double TimerLanding { get; set; }

        /// <summary>
        /// Get/Set the timer to read flight data
        /// </summary>
        double TimerReadData { get; set; }

        /// <summary>
        /// True if the aircraft is in movement
        /// </summary>
        bool InMovement { get; }

        /// <summary>
        /// Get the banking
        /// </summary>
        double Banking { get; }

        /// <summary>
        /// Get the Rpm of the first engine if exists
        /// </summary>
        double RpmEngine1 { get; }

        /// <summary>
        /// Get the Rpm of the second engine if exists
        /// </summary>
        double RpmEngine2 { get; }

        /// <summary>
        /// Get the Rpm of the third engine if exists
        /// </summary>
        double RpmEngine3 { get; }

        /// <summary>
        /// Get the Rpm of the fourth engine if exists
        /// </summary>
        double RpmEngine4 { get; }

        /// <summary>
        /// Get the total fuel quantity (unit : pound)
        /// </summary>
        double FuelTotalQuantityWeight { get; }

        /// <summary>
        /// Get the aircraft total weight (unit : pound)
        /// </summary>
        double TotalWeight { get; }

        /// <summary>
        /// Get the fuel flow for the first engine if exists
        /// </summary>
        double EngineFuelFlow1 { get; }

        /// <summary>
        /// Get the fuel flow for the second engine if exists
        /// </summary>
        double EngineFuelFlow2 { get; }

        /// <summary>
        /// Get the fuel flow for the third engine if exists
        /// </summary>
        double EngineFuelFlow3 { get; }

        /// <summary>
        /// Get the fuel flow for the fourth engine if exists
        /// </summary>
        double EngineFuelFlow4 { get; }

        /// <summary>
        /// Get the navigation light status
        /// </summary>
        bool LightNavigationOn { get; }

        /// <summary>
        /// Get the beacon light status
        /// </summary>
        bool LightBeaconOn { get; }

        /// <summary>
        /// Get the landing light status
        /// </summary>
        bool LightLandingOn { get; }

        /// <summary>
        /// Get the taxi light status
        /// </summary>
        bool LightTaxiOn { get; }

        /// <summary>
        /// Get the strobe light status
        /// </summary>
        bool LightStrobeOn { get; }

        /// <summary>
        /// Get the panel light status
        /// </summary>
        bool LightPanelOn { get; }

        /// <summary>
        /// Get the recognition light status
        /// </summary>
        bool LightRecognitionOn { get; }

        /// <summary>
        /// Get the wing light status
        /// </summary>
        bool LightWingOn { get; }

        /// <summary>
        /// Get the logo light status
        /// </summary>
        bool LightLogoOn { get; }

        /// <summary>
        /// Get the cabin light status
        /// </summary>
        bool LightCabinOn { get; }

        /// <summary>
        /// Get the Kohlsman Setting (unit : Hg, US aircraft unit)
        /// </summary>
        double KohlsmanSettingHg { get; }

        /// <summary>
        /// Get the simulation rate
        /// </summary>
        double SimulationRate { get; }

        /// <summary>
        /// Get the simulator which is running
        /// </summary>
        string Simulator { get; }

        /// <summary>
        /// Get the local time in seconds
        /// </summary>
        int LocalTime { get; }

        /// <summary>
        /// Get the Throttle lever position 1 in percent
        /// </summary>
        double GeneralEngineThrottleLeverPosition1 { get; }

        /// <summary>
        /// Get the Throttle lever position 2 in percent
        /// </summary>
        double GeneralEngineThrottleLeverPosition2 { get; }

        /// <summary>
        /// Get the Throttle lever position 3 in percent
        /// </summary>
        double GeneralEngineThrottleLeverPosition3 { get; }

        /// <summary>
        /// Get the Throttle lever position 4 in percent
        /// </summary>
        double GeneralEngineThrottleLeverPosition4 { get; }

        /// <summary>
        /// Get the gear extend percent in percent
        /// </summary>
        double GearExtendedPercent { get; }

        /// <summary>
        /// Get if the autopilot is on or off
        /// </summary>
        bool AutopilotMaster { get; }

        /// <summary>
        /// True if the aircraft is in overspeed
        /// </summary>
        bool OverspeedWarning { get; }

        /// <summary>
        /// Get if the simulator is in slew mode
        /// </summary>
        bool IsSlewActive { get; }

        /// <summary>
        /// Get the realism value
        /// </summary>
        double Realism { get; }

        /// <summary>
        /// Get if the unlimited fuel is enabled
        /// </summary>
        bool UnlimitedFuel { get; }

        /// <summary>
        /// Get how much the canopy is opened
        /// </summary>
        double CanopyOpen { get; }

        /// <summary>
        /// Get if the realism crash detection is enabled
        /// </summary>
        bool RealismCrashDetection { get; }

        /// <summary>
        /// Get if the realism crash with others is enabled
        /// </summary>
        bool RealismCrashWithOthers { get; }

        /// <summary>
        /// Get if the parking brake is active
        /// </summary>
        bool BrakeParking { get; }

        /// <summary>
        /// Get if the aircraft has a retractable gear
        /// </summary>
        bool IsGearRetractable { get; }

        /// <summary>
        /// Get if the ambient (plane's position) is into cloud
        /// </summary>
        bool AmbientInCloud { get; }

        /// <summary>
        /// Get the engine type. Use Microsoft.FlightSimulator.SimConnect.ENGINE_TYPE to get the right type
        /// </summary>
        int EngineType { get; }

        /// <summary>
        /// Get the time of the day. Use Microsoft.FlightSimulator.SimConnect.TIMEOFDAY to get the right time of the day
        /// </summary>
        int TimeOfDay { get; }

        #endregion

        #region Events

        /// <summary>
        /// Raised when a takeoff is judged complete. TakeOffStart, TakeOffFinish and
        /// TakeOffInterrupted all carry TakeOffEventArgs, so one handler method can serve all
        /// three.
        /// </summary>
        event TakeOffFinishEventHandler TakeOffFinish;

        /// <summary>
        /// Raised when a takeoff roll is judged to begin. The args carry the position and the
        /// aircraft name at that moment.
        /// </summary>
        event TakeOffStartEventHandler TakeOffStart;

        /// <summary>
        /// Raised when a takeoff that was started does not reach TakeOffFinish.
        /// </summary>
        event TakeOffInterruptedEventHandler TakeOffInterrupted;

        /// <summary>
        /// The delegate type is named for the phase after touchdown. Subscribers see it as
        /// LandingFinish.
        /// </summary>
        event AfterLandingEventHandler LandingFinish;

        /// <summary>
        /// The delegate type is named BeforeLandingEventHandler, but the event is exposed as
        /// LandingStart.
        /// </summary>
        event BeforeLandingEventHandler LandingStart;

        /// <summary>
        /// A go-around surfaces here as LandingInterrupted. It shares LandingEventArgs with the
        /// other two landing events.
        /// </summary>
        event GoAroundEventHandler LandingInterrupted;

        /// <summary>
        /// The args carry only latitude and longitude. Read Altitude from the manager to get the
        /// height that triggered it.
        /// </summary>
        event AdviceAltitudeReachedEventHandler AdviceAltitudeReached;

        /// <summary>
        /// Raised once per data read. The args hold the position only, so read every other value
        /// from the manager's properties.
        /// </summary>
        event NewDataAvailableEventHandler NewDataAvailable;

        /// <summary>
        /// Carries an AircraftPositionEventArgs with latitude and longitude only.
        /// </summary>
        event AircraftRelocatedEventHandler NewAircraftPositionAvailable;

        /// <summary>
        /// The args hold both the previous and the new country name, so subscribers need not track
        /// the old value themselves.
        /// </summary>
        event CountryChangedEventHandler CountryChanged;

        /// <summary>
        /// The args hold the old and new stall status. A subscriber can tell entering a stall from
        /// leaving one without keeping state.
        /// </summary>
        event StallWarningEventHandler StallWarningChanged;

        /// <summary>
        /// The args report the new InMovement value together with the position.
        /// </summary>
        event MovementChangedEventHandler MovementChanged;

        /// <summary>
        /// Uses plain EventArgs. Re-read AircraftName and the other properties to learn the new
        /// aircraft.
        /// </summary>
        event EventHandler AircraftChanged;

        /// <summary>
        /// Uses plain EventArgs, so no position or reason comes with it.
        /// </summary>
        event EventHandler Disconnected;

        #endregion

        #region Methods

        /// <summary>
        /// Connect to the simulator
        /// </summary>
        void Connect();

        /// <summary>
        /// Disconnect from the simulator
        /// </summary>
        void Disconnect();

        /// <summary>
        /// Start the timers
        /// </summary>
        void StartTimer();

        /// <summary>
        /// Stop the timers
        /// </summary>
        void StopTimer();

        /// <summary>
        /// Moves the aircraft while leaving altitude and airspeed as they are.
        /// </summary>
        void SetAircraftPosition(double Latitude, double Longitude, double Heading);

        /// <summary>
        /// The parameter order here is latitude, longitude, heading, altitude. IConnector's
        /// five-argument overload puts altitude first, so forwarding between the two must reorder
        /// the arguments rather than pass them straight through.
        /// </summary>
        void SetAircraftPosition(double Latitude, double Longitude, double Heading, double Altitude, uint Airspeed);

        /// <summary>
        /// Changes the simulator's date and time.
        /// </summary>
        void SetDateTime(DateTime datetime);

        /// <summary>
        /// The duration is a double here, but IConnector.SendMessage takes a float, so passing it
        /// on needs a narrowing cast.
        /// </summary>
        void SendMessage(string message, double duration);

        #endregion
    }
}
