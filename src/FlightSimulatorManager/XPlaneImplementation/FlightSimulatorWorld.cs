/*
 * FlightSimulatorWorld turns the raw flight data held by a connector into typed properties, and
 * turns changes in that data into events. Each data-backed property reads one named entry of
 * fsm.CurrentFlightData, parses it, and in some cases converts units; a missing or unparsable
 * value gives a sentinel instead. Four System.Timers timers drive the behaviour. A repeating read
 * tick requests data and compares fresh values with remembered state (ground/air, takeoff and
 * landing phases, the altitude latch, stall, movement, aircraft name) to raise events. A repeating
 * position tick raises country-change and position events, and two one-shot timers close the
 * takeoff and landing windows. The constructor connects and builds the timers, but no tick runs
 * until StartTimer is called.
 */
using System;
using System.Collections.Generic;
using FlightSimulatorManager.Services;
using System.Timers;

namespace FlightSimulatorManager.XPlaneImplementation
{
    /// <summary>
    /// Several IManager members here return fixed values instead of reading data, for example
    /// AmbientInCloud, EngineType, the cabin, logo, panel, recognition and wing lights,
    /// SurfaceType, TimeOfDay and UnlimitedFuel.
    /// </summary>
    public class FlightSimulatorWorld : IManager
    {
        /// <summary>
        /// The connector is the only source of flight data. It is created in the constructor and
        /// cast to Connector in GetData, so it must stay a Connector instance.
        /// </summary>
        private IConnector fsm;
        /// <summary>
        /// This is queried afresh on every read of City, Country or Province, with the current
        /// Latitude and Longitude each time. The position tick can read Country up to three times
        /// in one tick.
        /// </summary>
        private ILookupCountry lookupCountryService;

        /// <summary>
        /// The keys are the values in Constants; the Timer* properties throw if they are used
        /// before InitTimers has filled this.
        /// </summary>
        private Dictionary<string, Timer> timers;
        /// <summary>
        /// Backing field for AdviceAltitude, in feet. It is compared against Altitude, which is
        /// also returned in feet.
        /// </summary>
        double mAdviceAltitude;
        /// <summary>
        /// Backing field for the half-width of the wide re-arm band used by the read tick.
        /// </summary>
        double mAdviceAltitudeTolerance;
        /// <summary>
        /// Holds the last movement state the read tick decided on. It starts as false and changes
        /// only inside that tick.
        /// </summary>
        private bool oldMovementState;
        /// <summary>
        /// This is true from TakeOffStart until the takeoff timer elapses or the takeoff is
        /// interrupted. While it is true, a touchdown is reported as TakeOffInterrupted rather than
        /// as LandingStart.
        /// </summary>
        private bool takeOffBegin;
        /// <summary>
        /// This is true from LandingStart until the landing timer elapses or the landing is
        /// interrupted. While it is true, a liftoff is reported as LandingInterrupted rather than
        /// as TakeOffStart.
        /// </summary>
        private bool landingBegin;
        /// <summary>
        /// Starts as true, so a session that begins in the air raises TakeOffStart on the first
        /// tick.
        /// </summary>
        private bool oldStateSimOnGround = true;
        /// <summary>
        /// This latch is set when Altitude enters the narrow band and cleared when it leaves the
        /// wide band, so AdviceAltitudeReached fires once per entry.
        /// </summary>
        private bool altitudeReached;
        /// <summary>
        /// Holds the Country read on the previous position tick. It is null until that tick first
        /// runs, so the first tick never raises CountryChanged.
        /// </summary>
        private string oldCountryName;
        /// <summary>
        /// Holds the stall state last reported. Because it starts as false, a first tick with no
        /// stall warning raises nothing.
        /// </summary>
        private bool oldStallStatus = false;
        /// <summary>
        /// This is null at first, so the first name seen is stored without raising AircraftChanged.
        /// </summary>
        private string oldAircraftName;
        /// <summary>
        /// This is the half-width, in feet, of the band that must be entered to raise
        /// AdviceAltitudeReached. It is narrower than AdviceAltitudeTolerance, which sets the band
        /// that must be left before the event can fire again.
        /// </summary>
        private double internalAltitudeTolerance = 15;

        /// <summary>
        /// reading data from socket
        /// </summary>
        /// <param name="data"></param>
        public void GetData(System.String data)
        {
            ((Connector)fsm).GetData(data);
        }

        /// <summary>
        /// Altitude in feet
        /// </summary>
        public double AdviceAltitude 
        {
            get
            {
                return mAdviceAltitude;
            }
            // There is no range check here. A new target takes effect on the next read tick; if
            // the latch is set and the new target is far away, that tick's wide-band check clears
            // the latch and the tick after can fire the event again.
            set
            {
                mAdviceAltitude = value;
            }
        }

        /// <summary>
        /// the value in feet about the tolerance of advice altitude to reach
        /// </summary>
        public double AdviceAltitudeTolerance
        {
            get
            {
                return mAdviceAltitudeTolerance;
            }
            // If this is set below internalAltitudeTolerance (15), the event can fire on every
            // tick. For example, with target 400, tolerance 10 and altitude 412, the narrow band
            // (385, 415) sets the latch and raises the event, then the wide band (390, 410) clears
            // the latch in the same tick.
            set
            {
                mAdviceAltitudeTolerance = value;
            }
        }

        public String AircraftName
        {
            get 
            {
                // Returns an empty string, never null, when no name is available.
                string retValue = string.Empty;
                if (fsm.CurrentFlightData["AircraftName"].Value == null)
                {
                    return retValue;
                }

                // A value whose string form is empty also falls back to the empty string, so null
                // and "" both read as no name.
                if (!String.IsNullOrEmpty(fsm.CurrentFlightData["AircraftName"].Value.ToString()))
                {
                    return fsm.CurrentFlightData["AircraftName"].Value.ToString();
                }
                return retValue;
            }
        }

        /// <summary>
        /// The parsed value is returned without conversion, unlike AirspeedTrue and GroundVelocity,
        /// which convert to knots.
        /// </summary>
        public double AirspeedIndicated
        {
            get 
            {
                double retValue = -1;

                // The same null-then-TryParse pattern is used in every data-backed property: a
                // null Value, or text the parser rejects, yields the sentinel set just above.
                if (fsm.CurrentFlightData["AirspeedIndicated"].Value == null)
                {
                    return retValue;
                }


                double p;
                // double.TryParse without a culture argument parses with the process's current
                // culture, so the decimal separator in the raw text must match that culture.
                if (double.TryParse(fsm.CurrentFlightData["AirspeedIndicated"].Value.ToString(), out p))
                {
                    return p ;
                }
                return retValue;
            }
        }

        public double AirspeedTrue
        {
            get
            {
                double retValue = -1;


                if (fsm.CurrentFlightData["AirspeedTrue"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["AirspeedTrue"].Value.ToString(), out p))
                {
                    // Converted from meters per second to knots.
                    return convert.FromMetersPerSecondToKnots(p);
                }
                return retValue;
            }
        }

        /// <summary>
        /// The read tick compares this with the altitude bands. With the default target, -999 lies
        /// far outside (385, 415), so a missing altitude does not raise AdviceAltitudeReached.
        /// </summary>
        public double Altitude
        {
            get 
            {
                double retValue = -999;
                if (fsm.CurrentFlightData["Altitude"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["Altitude"].Value.ToString(), out p))
                {
                    // The raw value is in meters and is returned in feet. -999 means unavailable,
                    // which IsAircraftOnGround treats as on the ground.
                    return convert.FromMeterToFeet(p);
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is converted to feet like Altitude. It feeds IsAircraftOnGround, whose threshold of
        /// 1 is applied to the converted value.
        /// </summary>
        public double AltitudeAboveGround
        {
            get 
            {
                double retValue = -999;
                if (fsm.CurrentFlightData["AltitudeAboveGround"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["AltitudeAboveGround"].Value.ToString(), out p))
                {
                    return convert.FromMeterToFeet(p);
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at false and is not read from the connector.
        /// </summary>
        public bool AmbientInCloud
        {
            get { return false; }
        }

        public bool AutopilotMaster
        {
            get 
            {
                // Missing data reads as autopilot off.
                bool retValue = false;
                if (fsm.CurrentFlightData["AutopilotMaster"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["AutopilotMaster"].Value.ToString(), out p))
                {
                    // Only the raw value 2 counts as engaged; any other integer reads as off.
                    return p == 2;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This reads the PlaneBankDegrees entry and returns it unconverted.
        /// </summary>
        public double Banking
        {
            get 
            {
                // 999 is outside any valid bank angle and marks the value as unavailable.
                double retValue = 999;

                if (fsm.CurrentFlightData["PlaneBankDegrees"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["PlaneBankDegrees"].Value.ToString(), out p))
                {
                    return p ;
                }
                return retValue;
            }
        }

        /// <summary>
        /// The value is parsed as a double, so any non-zero value, including a fractional or
        /// negative one, counts as set. The light properties instead require exactly 1.
        /// </summary>
        public bool BrakeParking
        {
            get {
                bool retValue = false;
                if (fsm.CurrentFlightData["BrakeParkingIndicator"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["BrakeParkingIndicator"].Value.ToString(), out p))
                {
                    return p != 0;
                }
                return retValue;
            }
        }

        /// <summary>
        /// The raw value is passed through unchanged, with -1 when it is missing.
        /// </summary>
        public double CanopyOpen
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["CanopyOpen"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["CanopyOpen"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// Each read triggers a lookup at the current position. When the position is missing, the
        /// lookup is made at (-1, -1).
        /// </summary>
        public string City
        {
            get { 
                GeographicalInformation geo = lookupCountryService.GetGeographicalInformation(this.Latitude,this.Longitude); 
                return geo.City;
            }
        }

        /// <summary>
        /// The position tick reads this to detect a change of country.
        /// </summary>
        public string Country
        {
            get {
                GeographicalInformation geo = lookupCountryService.GetGeographicalInformation(this.Latitude, this.Longitude); 
                return geo.Country;
            }
        }

        /// <summary>
        /// The raw value is returned without unit conversion. The four fuel-flow properties differ
        /// only in the entry they read.
        /// </summary>
        public double EngineFuelFlow1
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["EngineFuelFlow1"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["EngineFuelFlow1"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double EngineFuelFlow2
        {
            get
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["EngineFuelFlow2"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["EngineFuelFlow2"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double EngineFuelFlow3
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["EngineFuelFlow3"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["EngineFuelFlow3"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double EngineFuelFlow4
        {
            get
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["EngineFuelFlow4"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["EngineFuelFlow4"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at -1, the same value the data-backed properties use for missing data.
        /// </summary>
        public int EngineType
        {
            get { return -1; }
        }

        /// <summary>
        /// The raw value is passed through, with -1 when it is missing.
        /// </summary>
        public double FlapsPercent
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["FlapsPercent"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["FlapsPercent"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// Unlike TotalWeight, this value is returned without unit conversion.
        /// </summary>
        public double FuelTotalQuantityWeight
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["FuelTotalQuantityWeight"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["FuelTotalQuantityWeight"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// The raw value is passed through, with -1 when it is missing.
        /// </summary>
        public double GearExtendedPercent
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GearExtendedPercent"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GearExtendedPercent"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// The four throttle properties share this pattern and differ only in the entry key.
        /// </summary>
        public double GeneralEngineThrottleLeverPosition1
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition1"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition1"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double GeneralEngineThrottleLeverPosition2
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition2"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition2"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double GeneralEngineThrottleLeverPosition3
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition3"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition3"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double GeneralEngineThrottleLeverPosition4
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition4"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GeneralEngineThrottleLeverPosition4"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at an empty string.
        /// </summary>
        public string GpsApproachAirportID
        {
            get { return string.Empty;}
        }

        /// <summary>
        /// This is converted to knots and drives the movement check in the read tick, which uses a
        /// threshold of 1 on the converted value. The -1 returned for missing data counts as
        /// stopped there.
        /// </summary>
        public double GroundVelocity
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["GroundVelocity"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["GroundVelocity"].Value.ToString(), out p))
                {
                    return convert.FromMetersPerSecondToKnots(p);
                }
                return retValue;
            }
        }

        /// <summary>
        /// The raw value is returned without normalisation.
        /// </summary>
        public double Heading
        {
            get 
            {
                // 999 marks the heading as unavailable.
                double retValue = 999;

                if (fsm.CurrentFlightData["Heading"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["Heading"].Value.ToString(), out p))
                {
                    return p ;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This returns the stored state rather than reading GroundVelocity, so reads between ticks
        /// show the last tick's decision.
        /// </summary>
        public bool InMovement
        {
            get { return oldMovementState; }
        }

        public bool IsAircraftOnGround
        {
            // An unavailable reading (-999) counts as on the ground, so a data gap while airborne
            // can look like a touchdown to the event logic.
            get { return AltitudeAboveGround < 1; }
        }

        /// <summary>
        /// This is read at the start of every read tick to decide whether to raise Disconnected and
        /// skip detection.
        /// </summary>
        public bool IsConnected
        {
            get { return fsm.Connected; }
        }

        /// <summary>
        /// This is fixed at true.
        /// </summary>
        public bool IsGearRetractable
        {
            get { return true; }
        }

        public bool IsSlewActive
        {
            get {
                bool retValue = false;
                if (fsm.CurrentFlightData["IsSlewActive"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["IsSlewActive"].Value.ToString(), out p))
                {
                    // The raw value 1 maps to false and any other integer to true; a value that
                    // cannot be parsed also gives false.
                    return p != 1;
                }
                return retValue;
            }
        }

        /// <summary>
        /// The raw value is passed through, with -1 when it is missing.
        /// </summary>
        public double KohlsmanSettingHg
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["KohlsmanSettingHg"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["KohlsmanSettingHg"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double Latitude
        {
            get 
            {
                // -1 is itself a valid coordinate, so an unavailable position cannot be told apart
                // from a real one at -1.
                double retValue = -1;
                if (fsm.CurrentFlightData["Latitude"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["Latitude"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// Only the exact integer 1 counts as on. Text such as "1.0" fails int.TryParse and reads
        /// as off.
        /// </summary>
        public bool LightBeaconOn
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["LightBeaconOn"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["LightBeaconOn"].Value.ToString(), out p))
                {
                    return p==1;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at false and is not read from the connector.
        /// </summary>
        public bool LightCabinOn
        {
            get { return false; }
        }

        /// <summary>
        /// As with the beacon, only the integer 1 counts as on.
        /// </summary>
        public bool LightLandingOn
        {
            get 
            {
                bool retValue = false;
                if (fsm.CurrentFlightData["LightLandingOn"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["LightLandingOn"].Value.ToString(), out p))
                {
                    return p==1;
                }
                return retValue;
            }
        }

        public bool LightLogoOn
        {
            get { return false; }
        }

        /// <summary>
        /// As with the beacon, only the integer 1 counts as on.
        /// </summary>
        public bool LightNavigationOn
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["LightNavigationOn"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["LightNavigationOn"].Value.ToString(), out p))
                {
                    return p==1;
                }
                return retValue;
            }
        }

        public bool LightPanelOn
        {
            get { return false; }
        }

        public bool LightRecognitionOn
        {
            get { return false; }
        }

        /// <summary>
        /// As with the beacon, only the integer 1 counts as on.
        /// </summary>
        public bool LightStrobeOn
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["LightStrobeOn"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["LightStrobeOn"].Value.ToString(), out p))
                {
                    return p==1;
                }
                return retValue;
            }
        }

        /// <summary>
        /// As with the beacon, only the integer 1 counts as on.
        /// </summary>
        public bool LightTaxiOn
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["LightTaxiOn"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["LightTaxiOn"].Value.ToString(), out p))
                {
                    return p==1;
                }
                return retValue;
            }
        }

        public bool LightWingOn
        {
            get { return false; }
        }

        public int LocalTime
        {
            get
            {
                // -1 is the value returned when the local time is missing or unparsable.
                int retValue = -1;
                if (fsm.CurrentFlightData["LocalTime"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["LocalTime"].Value.ToString(), out p))
                {
                    // Convert.ToInt32 rounds to the nearest integer, with halves going to the even
                    // number, so 12.5 becomes 12. A value outside the int range throws.
                    return Convert.ToInt32( p );
                }

                return retValue;
            }
        }

        /// <summary>
        /// -1 is the missing-data sentinel, as in Latitude, and cannot be told apart from a real -1
        /// coordinate.
        /// </summary>
        public double Longitude
        {
            get 
            {
                double retValue = -1;

                if (fsm.CurrentFlightData["Longitude"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["Longitude"].Value.ToString(), out p))
                {
                    return p;
                }

                return retValue;
            }
        }

        /// <summary>
        /// Only the integer 1 counts as a warning.
        /// </summary>
        public bool OverspeedWarning
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["OverspeedWarning"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["OverspeedWarning"].Value.ToString(), out p))
                {
                    return p == 1;
                }
                return retValue;
            }
        }

        /// <summary>
        /// As with City and Country, each read makes a new lookup at the current position.
        /// </summary>
        public string Province
        {
            get { 
                GeographicalInformation geo= lookupCountryService.GetGeographicalInformation(this.Latitude,this.Longitude); 
                return geo.Province;
            }
        }

        /// <summary>
        /// This is fixed at 1, as are the two crash-realism flags below, which are fixed at true.
        /// </summary>
        public double Realism
        {
            get { return 1; }
        }

        public bool RealismCrashDetection
        {
            get { return true; }
        }

        public bool RealismCrashWithOthers
        {
            get { return true; }
        }

        /// <summary>
        /// The raw value is returned without conversion. The four RPM properties differ only in the
        /// entry key.
        /// </summary>
        public double RpmEngine1
        {
            get 
            {
                double retValue = -1;

                if (fsm.CurrentFlightData["RpmEngine1"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["RpmEngine1"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double RpmEngine2
        {
            get 
            {
                double retValue = -1;

                if (fsm.CurrentFlightData["RpmEngine2"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["RpmEngine2"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double RpmEngine3
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["RpmEngine3"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["RpmEngine3"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double RpmEngine4
        {
            get 
            {
                double retValue = -1;
                if (fsm.CurrentFlightData["RpmEngine4"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["RpmEngine4"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        public double SimulationRate
        {
            get 
            {
                // Falls back to normal speed (1) when the rate is missing or cannot be parsed.
                double retValue = 1;
                if (fsm.CurrentFlightData["SimulationRate"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["SimulationRate"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at "XPlane".
        /// </summary>
        public string Simulator
        {
            get { return "XPlane"; }
        }

        /// <summary>
        /// The stall check in the read tick reads this up to three times, and each read looks at
        /// the connector's current data.
        /// </summary>
        public bool StallWarning
        {
            get 
            {
                bool retValue = false;

                if (fsm.CurrentFlightData["StallWarning"].Value == null)
                {
                    return retValue;
                }

                int p;
                if (int.TryParse(fsm.CurrentFlightData["StallWarning"].Value.ToString(), out p))
                {
                    return p == 1;
                }
                return retValue;
            }
        }

        /// <summary>
        /// This is fixed at -1, as TimeOfDay below is.
        /// </summary>
        public int SurfaceType
        {
            get { return -1; }
        }

        public int TimeOfDay
        {
            get { return -1; }
        }

        /// <summary>
        /// The Interval is in milliseconds, with a default of 30000. Setting it on a running timer
        /// restarts the countdown, and a value of zero or less throws.
        /// </summary>
        public double TimerAircraftPosition
        {
            get 
            {
                return timers[Constants.POSITION_TIMER].Interval;
            }
            set
            {
                timers[Constants.POSITION_TIMER].Interval = value;
            }
        }

        public double TimerLanding
        {
            get
            {
                return timers[Constants.LANDING_TIMER].Interval;
            }
            set
            {
                // As in TimerTakeOff, a closed landing window is started and stopped once first.
                if (!timers[Constants.LANDING_TIMER].Enabled)
                {
                    timers[Constants.LANDING_TIMER].Start();
                    timers[Constants.LANDING_TIMER].Stop();
                }
                // If the landing window is open, setting the interval restarts its countdown from
                // this moment.
                timers[Constants.LANDING_TIMER].Interval = value;
            }
        }

        /// <summary>
        /// This is the read tick period in milliseconds, with a default of 1000. Every event except
        /// CountryChanged and NewAircraftPositionAvailable is detected at this rate or timed from
        /// it.
        /// </summary>
        public double TimerReadData
        {
            get
            {
                return timers[Constants.READ_DATA_TIMER].Interval;
            }
            set
            {
                timers[Constants.READ_DATA_TIMER].Interval = value;
            }
        }

        /// <summary>
        /// This is the length, in milliseconds, of the window after TakeOffStart during which a
        /// touchdown counts as an interrupted takeoff. The default is 30000.
        /// </summary>
        public double TimerTakeOff
        {
            get
            {
                return timers[Constants.TAKEOFF_TIMER].Interval;
            }
            set
            {
                // A one-shot timer that has elapsed starts again when its Interval is set, so a
                // closed take-off window is started and stopped once first.
                if (!timers[Constants.TAKEOFF_TIMER].Enabled)
                {
                    timers[Constants.TAKEOFF_TIMER].Start();
                    timers[Constants.TAKEOFF_TIMER].Stop();
                }
                timers[Constants.TAKEOFF_TIMER].Interval = value;
            }
        }

        public double TotalWeight
        {
            get 
            {
                double retValue = -1;

                if (fsm.CurrentFlightData["TotalWeight"].Value == null)
                {
                    return retValue;
                }


                double p;
                if (double.TryParse(fsm.CurrentFlightData["TotalWeight"].Value.ToString(), out p))
                {
                    // Converted from kilograms to pounds.
                    return convert.FromKgToPound(p);
                }
                return retValue;
            }
        }

        public bool UnlimitedFuel
        {
            get { return false; }
        }

        public double VerticalSpeed
        {
            get 
            {
                double retValue = -1;

                if (fsm.CurrentFlightData["VerticalSpeed"].Value == null)
                {
                    return retValue;
                }

                double p;
                if (double.TryParse(fsm.CurrentFlightData["VerticalSpeed"].Value.ToString(), out p))
                {
                    return p;
                }
                return retValue;
            }
        }

        /// <summary>
        /// Every event below is raised from a timer's Elapsed handler on a thread-pool thread;
        /// Disconnected can also come directly from the connector.
        /// </summary>
        public event AdviceAltitudeReachedEventHandler AdviceAltitudeReached;

        /// <summary>
        /// This is raised when the stored aircraft name changes away from a non-empty value.
        /// </summary>
        public event EventHandler AircraftChanged;

        public event CountryChangedEventHandler CountryChanged;

        public event EventHandler Disconnected;

        /// <summary>
        /// This is raised when the landing window elapses, by default 30 s after LandingStart.
        /// </summary>
        public event AfterLandingEventHandler LandingFinish;

        /// <summary>
        /// This is raised when a liftoff happens while the landing window is still open.
        /// </summary>
        public event GoAroundEventHandler LandingInterrupted;

        public event BeforeLandingEventHandler LandingStart;

        public event MovementChangedEventHandler MovementChanged;

        /// <summary>
        /// This is raised on every position tick, by default every 30 s.
        /// </summary>
        public event AircraftRelocatedEventHandler NewAircraftPositionAvailable;

        /// <summary>
        /// This is raised at the end of every connected read tick, whether or not another event
        /// fired in that tick.
        /// </summary>
        public event NewDataAvailableEventHandler NewDataAvailable;

        public event StallWarningEventHandler StallWarningChanged;

        /// <summary>
        /// This is raised when the takeoff window elapses without a touchdown in the meantime.
        /// </summary>
        public event TakeOffFinishEventHandler TakeOffFinish;

        public event TakeOffInterruptedEventHandler TakeOffInterrupted;

        public event TakeOffStartEventHandler TakeOffStart;

        /// <summary>
        /// The order matters here. The connector is created and connected, and its data request is
        /// set up, before the timers exist. The lookup service is assigned last, so City, Country
        /// and Province must not be used before the constructor returns. Timers start disabled
        /// until StartTimer is called.
        /// </summary>
        public FlightSimulatorWorld()
        {
            fsm = new Connector();
            // The handler is attached before Connect so that a disconnection raised during
            // connection is passed on too.
            fsm.Disconnected += new EventHandler(fsm_Disconnected);
            fsm.Connect();
            fsm.InitDataRequest();
            fsm.RequestData();
            // The timers must exist before any Timer* property, StartTimer or StopTimer is used.
            InitTimers();
            // The defaults are a 400 ft target with a 100 ft re-arm tolerance; see the altitude
            // checks in the read-data tick.
            this.AdviceAltitude = 400;
            this.AdviceAltitudeTolerance = 100;
            this.lookupCountryService = new FlightSimulatorManager.Services.Helpers.GoogleMapLookupContry();

        }

        /// <summary>
        /// The connector's sender is forwarded as it is. The read tick passes this object instead,
        /// so subscribers can get either as sender.
        /// </summary>
        private void fsm_Disconnected(object sender, EventArgs e)
        {
            if (this.Disconnected != null)
            {
                this.Disconnected(sender, e);
            }
        }

        /// <summary>
        /// This only calls Connect on the connector; the data request set up in the constructor is
        /// not repeated here.
        /// </summary>
        public void Connect()
        {
            this.fsm.Connect();
        }

        /// <summary>
        /// The timers are not stopped here. If the connector then reports not connected, each read
        /// tick raises Disconnected until StopTimer is called.
        /// </summary>
        public void Disconnect()
        {
            this.fsm.Disconnect();
        }

        public void SendMessage(String message, double duration)
        {
            // The duration is narrowed to float to match the connector call.
            this.fsm.SendMessage(message, (float)duration);
        }

        /// <summary>
        /// The values are passed on without the unit conversions that the getters apply.
        /// </summary>
        public void SetAircraftPosition(double Latitude, double Longitude, double Heading, double Altitude, uint Airspeed)
        {
            // The connector takes altitude first, so the arguments are reordered here.
            this.fsm.SetAircraftPosition(Altitude, Latitude, Longitude, Heading, Airspeed);
        }

        public void SetAircraftPosition(double Latitude, double Longitude, double Heading)
        {
            // Repositions the aircraft with altitude and airspeed both set to 0.
            this.SetAircraftPosition(Latitude, Longitude, Heading, 0, 0U);
        }

        public void SetDateTime(DateTime datetime)
        {

        }

        /// <summary>
        /// This enables only the two repeating timers. The takeoff and landing timers are started
        /// by the read tick itself.
        /// </summary>
        public void StartTimer()
        {
            timers[Constants.READ_DATA_TIMER].Enabled = true;
            timers[Constants.POSITION_TIMER].Enabled = true; 
        }

        /// <summary>
        /// A takeoff or landing window that is already open keeps running, and its Finish event can
        /// still be raised after this call.
        /// </summary>
        public void StopTimer()
        {
            timers[Constants.READ_DATA_TIMER].Enabled = false;
            timers[Constants.POSITION_TIMER].Enabled = false; 
        }

        /// <summary>
        /// Only the read-data and position timers repeat; StartTimer and StopTimer control just
        /// those two. The takeoff and landing timers are one-shot and are started from the
        /// read-data tick. System.Timers.Timer raises Elapsed on thread-pool threads, so the
        /// handlers can run concurrently with callers and with each other.
        /// </summary>
        private void InitTimers()
        {
            //lettura dati da simulatore
            timers = new Dictionary<string, Timer>();
            // The read tick runs every 1000 ms by default and repeats because AutoReset is true.
            timers.Add(Constants.READ_DATA_TIMER, new Timer(1000));
            timers[Constants.READ_DATA_TIMER].AutoReset = true;
            timers[Constants.READ_DATA_TIMER].Enabled = false;
            timers[Constants.READ_DATA_TIMER].Elapsed += new System.Timers.ElapsedEventHandler(readDataTimer_Elapsed);

            //timer per controllare la posizione
            timers.Add(Constants.POSITION_TIMER, new Timer(30000));
            timers[Constants.POSITION_TIMER].AutoReset = true;
            timers[Constants.POSITION_TIMER].Enabled = false;
            timers[Constants.POSITION_TIMER].Elapsed += new System.Timers.ElapsedEventHandler(aircraftPositionTimer_Elapsed);

            //timer per gestire il decollo
            timers.Add(Constants.TAKEOFF_TIMER, new Timer(30000));
            // With AutoReset false, each Start gives at most one Elapsed, which closes the takeoff
            // window 30000 ms later by default.
            timers[Constants.TAKEOFF_TIMER].AutoReset = false;
            timers[Constants.TAKEOFF_TIMER].Enabled = false;
            timers[Constants.TAKEOFF_TIMER].Elapsed += new System.Timers.ElapsedEventHandler(takeOffTimer_Elapsed);

            //timer per gestire l'atterraggio
            timers.Add(Constants.LANDING_TIMER, new Timer(30000));
            // This one-shot timer closes the landing window, 30000 ms after LandingStart by
            // default.
            timers[Constants.LANDING_TIMER].AutoReset = false;
            timers[Constants.LANDING_TIMER].Enabled = false;
            timers[Constants.LANDING_TIMER].Elapsed += new System.Timers.ElapsedEventHandler(landingTimer_Elapsed);
        }

        private void readDataTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // When the connection is lost, this tick raises Disconnected and skips all event
            // detection. This repeats on every tick until the read timer is stopped or the
            // connection returns.
            if (!this.fsm.Connected)
            {
                if (this.Disconnected != null)
                {
                    Disconnected(this, new EventArgs());
                }
                return;
            }
            // RequestData is called before the checks below. Every property reads
            // fsm.CurrentFlightData, so each check in this tick uses whatever data the connector
            // holds at the moment it is read.
            fsm.RequestData();

            //controllo presenza eventi

            //evento di inizio decollo
            if (!this.IsAircraftOnGround && oldStateSimOnGround  && !landingBegin)
            {
                // This is a liftoff after being on the ground, outside a landing window. For
                // example, if one tick reads AGL 0 and the next reads 50, the second tick lands
                // here. Each of the four ground/air checks reads IsAircraftOnGround again, and
                // each updates oldStateSimOnGround before the next check runs.
                oldStateSimOnGround = false;
                timers[Constants.TAKEOFF_TIMER].Start();
                this.takeOffBegin = true;
                if (this.TakeOffStart != null)
                {
                    TakeOffStart(this, new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName));
                }
            }

            //decollo interrotto
            if (IsAircraftOnGround && !oldStateSimOnGround  && takeOffBegin)
            {
                // This is a touchdown inside the takeoff window. Stopping the one-shot timer
                // before it elapses means TakeOffFinish is not raised for this attempt.
                oldStateSimOnGround = true;
                timers[Constants.TAKEOFF_TIMER].Stop();
                this.takeOffBegin = false;
                if (this.TakeOffInterrupted != null)
                {
                    this.TakeOffInterrupted(this, new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName));
                }
            }
            
            //atterraggio iniziato
            if (IsAircraftOnGround  && !oldStateSimOnGround && !takeOffBegin)
            {
                // This is a touchdown after the takeoff window has closed. It opens the landing
                // window, and while that window is open a new liftoff is reported as
                // LandingInterrupted.
                oldStateSimOnGround = true;
                timers[Constants.LANDING_TIMER].Start();
                this.landingBegin = true;
                if (this.LandingStart != null)
                {
                    this.LandingStart(this, new LandingEventArgs(this.Latitude, this.Longitude));
                }
            }

            //atterraggio interrotto
            if (!IsAircraftOnGround && oldStateSimOnGround  && landingBegin)
            {
                // This is a liftoff inside the landing window. Stopping the timer means
                // LandingFinish is not raised for this landing.
                oldStateSimOnGround = false;
                timers[Constants.LANDING_TIMER].Stop();
                this.landingBegin = false;
                if (this.LandingInterrupted != null)
                {
                    this.LandingInterrupted(this, new LandingEventArgs(this.Latitude, this.Longitude));
                }
            }

            //raggiunta quota
            if (!this.altitudeReached)
            {
                // The bounds are exclusive. With the default target of 400, the band is (385,
                // 415), so an altitude of 390 raises the event and 385 exactly does not.
                double min = this.AdviceAltitude - this.internalAltitudeTolerance;
                double max = this.AdviceAltitude + this.internalAltitudeTolerance;
                if (this.Altitude > min && this.Altitude < max)
                {
                    this.altitudeReached = true;
                    if (this.AdviceAltitudeReached != null)
                    {
                        this.AdviceAltitudeReached(this, new AltitudeEventArgs(this.Latitude, this.Longitude));
                    }
                }
            }

            //verifiche abbondante di quota
            if (this.altitudeReached)
            {
                // With the defaults, the latch stays set while Altitude is inside (300, 500). For
                // example, descending to 290 clears it, and climbing back to 395 raises the event
                // again.
                double min = this.AdviceAltitude - this.AdviceAltitudeTolerance;
                double max = this.AdviceAltitude + this.AdviceAltitudeTolerance;
                if (!(this.Altitude > min && this.Altitude < max))
                {
                    this.altitudeReached = false;
                }
            }


            //avviso di stallo
            if (this.StallWarning != this.oldStallStatus)
            {
                // This is raised on every change in either direction, and the arguments carry both
                // the previous and the new stall state.
                if (this.StallWarningChanged != null)
                {
                    this.StallWarningChanged(this, new StallWarningEventArgs(this.Latitude, this.Longitude, this.oldStallStatus, this.StallWarning));
                }
                this.oldStallStatus = this.StallWarning;
            }

            //cambio stato di movimento
            if (this.InMovement)
            {
                // The event arguments read InMovement after the state is updated, so they carry
                // the new state. Speeds at or below 1 knot count as stopped.
                if (this.GroundVelocity <= 1)
                {
                    this.oldMovementState = false;
                    if (this.MovementChanged != null)
                    {
                        this.MovementChanged(this, new MovementChangedEventArgs(this.Latitude, this.Longitude, this.InMovement));
                    }
                }
            }
            else
            {
                if (this.GroundVelocity > 1)
                {
                    this.oldMovementState = true;
                    if (this.MovementChanged != null)
                    {
                        this.MovementChanged(this, new MovementChangedEventArgs(this.Latitude, this.Longitude, this.InMovement));
                    }
                }
            }

            //cambio velivolo
            if (this.AircraftName != this.oldAircraftName)
            {
                // C# string != compares by value. If the name drops to empty, AircraftChanged
                // fires once and "" is stored, so the next real name is then stored without an
                // event.
                if (!string.IsNullOrEmpty(this.oldAircraftName))
                {
                    if (this.AircraftChanged != null)
                    {
                        this.AircraftChanged(this, new EventArgs());
                    }
                }
                this.oldAircraftName = this.AircraftName;
            }

            //evento nuovi dati disponibili
            if (this.NewDataAvailable != null)
            {
                // This is raised last, after every other detection in the tick has run.
                this.NewDataAvailable(this, new DataAvailableEventArgs(this.Latitude, this.Longitude));
            }
        }

        private void aircraftPositionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {

            // The arguments are built before the country lookups run, so they hold the position as
            // read at the start of the tick.
            AircraftPositionEventArgs args = new AircraftPositionEventArgs(this.Latitude, this.Longitude);
            //nazione può non essere impostato
            if (!string.IsNullOrEmpty(this.oldCountryName) && this.oldCountryName != this.Country)
            {
                if (this.CountryChanged != null)
                {
                    this.CountryChanged(this, new CountryChangedEventArgs(this.Latitude, this.Longitude, this.oldCountryName, this.Country));
                }
            }
            // The stored country is replaced on every tick. If the lookup gives an empty value,
            // the next tick's comparison is skipped.
            this.oldCountryName = this.Country;

            if (NewAircraftPositionAvailable != null)
            {
                NewAircraftPositionAvailable(this, args);
            }
        }

        private void takeOffTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // This is a one-shot timer (AutoReset is false). It only clears the takeoff phase and
            // never touches oldStateSimOnGround, so the ground/air tracking carries on unchanged.
            this.takeOffBegin = false;
            // By default this fires 30 s after TakeOffStart. After it, a touchdown is reported as
            // LandingStart.
            if (this.TakeOffFinish != null)
            {
                this.TakeOffFinish(this, new TakeOffEventArgs(this.Latitude, this.Longitude, this.AircraftName));
            }
        }

        private void landingTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // This clears the landing phase, after which a new liftoff is reported as a takeoff
            // start.
            this.landingBegin = false;
            // By default this fires 30 s after LandingStart.
            if (this.LandingFinish != null)
            {
                this.LandingFinish(this, new LandingEventArgs(this.Latitude, this.Longitude));
            }
        }

        
    }
}
