/*
 * Connects to a flight simulator through the FSUIPC client library, reads a fixed set of offsets
 * on demand and turns them into named values in CurrentFlightData, and can write the aircraft
 * position and an on-screen message back. Connect opens the link and builds every offset in one of
 * three named groups, and InitDataRequest seeds the dictionary keys. Each RequestData then
 * processes the standard and payload groups and passes the raw values to the static Helper
 * conversions. It overwrites the Value of the existing entries before raising FlightDataUpdated.
 * An exception in that path closes the link and raises Disconnected, after which Connect has to be
 * called again.
 */
using FlightSimulatorManager.Services;
using FSUIPC;
using System;
using System.Collections.Generic;

namespace FlightSimulatorManager.FSUIPC_Implementation
{
    /// <summary>
    /// Keeps the connection state and every offset handle as instance fields; the offsets stay null
    /// until a Connect succeeds, so SetAircraftPosition and SendMessage depend on a prior
    /// successful Connect.
    /// </summary>
    public class FSUIPCConnector : IConnector
    {
        /// <summary>
        /// Offsets in this group are read together by each Process call on it in fillFlightData,
        /// and SetAircraftPosition writes through the same group.
        /// </summary>
        string groupNameStandard = "ReadData";
        /// <summary>
        /// Processed in its own call right after the standard group in fillFlightData, so the
        /// station count read in the standard group is already current when getPayloadStationWeight
        /// walks these offsets.
        /// </summary>
        string groupNamePayload = "ReadDataPayload";
        /// <summary>
        /// The text shown in the simulator and its display time are written as a group of their own.
        /// </summary>
        string groupNameMessage = "SendMessage";

        /// <summary>
        /// Declared with a 256-byte length in Connect and stored in CurrentFlightData as read.
        /// </summary>
        private Offset<string> aircraftNameOffset;
        private Offset<Int64> latitudeOffset;
        private Offset<Int64> longitudeOffset;
        private Offset<Int64> altitudeOffset;
        private Offset<Byte> stallWarningOffset;
        private Offset<UInt32> surfaceTypeOffset;
        private Offset<int> groundVelocityOffset;
        private Offset<int> altitudeAboveGroundOffset;
        private Offset<ushort> simOnGroundOffset;
        private Offset<int> verticalSpeedOffset;
        private Offset<int> flapsPercentOffset;
        private Offset<int> airspeedTrueOffset;
        private Offset<int> airspeedIndicatedOffset;
        private Offset<int> headingOffset;
        private Offset<short> magneticVariationOffset;
        private Offset<int> planeBankOffset;
        private Offset<short> engine1RpmOffset;
        private Offset<ushort> engine1ScalerOffset;
        private Offset<short> engine2RpmOffset;
        private Offset<ushort> engine2ScalerOffset;
        private Offset<short> engine3RpmOffset;
        private Offset<ushort> engine3ScalerOffset;
        private Offset<short> engine4RpmOffset;
        private Offset<ushort> engine4ScalerOffset;
        private Offset<UInt32> fuelTotalQuantityWeightOffset;
        private Offset<UInt32> totalWeightOffset;
        private Offset<UInt32> totalPayloadOffset;
        private Offset<double> engineFuelFlow1Offset;
        private Offset<double> engineFuelFlow2Offset;
        private Offset<double> engineFuelFlow3Offset;
        private Offset<double> engineFuelFlow4Offset;
        private Offset<short> lightOnStatesOffset;
        private Offset<ushort> kohlsmannSettingHgOffset;
        private Offset<short> simulationRateOffset;
        private Offset<ushort> simulatorOffset;
        private Offset<string> localTimeOffset;
        private Offset<double> generalEngineThrottleLevelPosition1Offset;
        private Offset<double> generalEngineThrottleLevelPosition2Offset;
        private Offset<double> generalEngineThrottleLevelPosition3Offset;
        private Offset<double> generalEngineThrottleLevelPosition4Offset;
        private Offset<int> gearExtendedOffset;
        private Offset<int> autopilotMasterOffset;
        private Offset<byte> overspeedWarningOffset;
        private Offset<ushort> slewModeActiveOffset;
        private Offset<ushort> realismOffset;
        private Offset<byte> unlimitedFuelOffset;
        private Offset<double> canopyOpenOffset;
        private Offset<byte> realismCrashDetectionOffset;
        private Offset<byte> realismCrashWithOthersOffset;
        private Offset<short> brakeParkingIndicatorOffset;
        private Offset<byte> isGearRetractableOffset;
        private Offset<int> ambientInCloudOffset;
        private Offset<byte> engineTypeOffset;
        private Offset<byte>  timeOfDayOffset;
        /// <summary>
        /// One double offset per payload station, 61 in all, indexed from 0;
        /// getPayloadStationWeight reads them by position.
        /// </summary>
        private List<Offset<Double>> payloads;
        /// <summary>
        /// A 128-byte buffer in the message group; SendMessage always assigns an array of exactly
        /// that size.
        /// </summary>
        private Offset<byte[]> messageOffset;
        private Offset<short> messageDurationOffset;

        /// <summary>
        /// Raised by RequestData after every successful fillFlightData; handlers run inside
        /// RequestData's try block, so an exception thrown by a handler also closes the connection.
        /// </summary>
        public event EventHandler FlightDataUpdated;
        /// <summary>
        /// Raised by closeConnection on every close, including Disconnect and Dispose, and by
        /// RequestData on each call made while not connected.
        /// </summary>
        public event EventHandler Disconnected;

        /// <summary>
        /// Keyed by the names seeded in InitDataRequest; fillFlightData replaces only the Value of
        /// each existing entry, so the FlightRequestData objects stay the same across updates and a
        /// consumer holding one sees the new values.
        /// </summary>
        public Dictionary<string, IFlightRequestData> CurrentFlightData { get; private set; }
        /// <summary>
        /// Set true only at the end of a Connect that got through opening and building every
        /// offset, and set false on any failure or close.
        /// </summary>
        public bool Connected { get; private set; }

        #region Constructors
        public FSUIPCConnector()
        {
            Connected = false;
            CurrentFlightData = new Dictionary<string, IFlightRequestData>();
        }
        #endregion

        #region Methods
        /// <summary>
        /// Does nothing when already connected. An exception from Open or from building an offset
        /// is swallowed and leaves Connected false with no event raised, so a caller learns of the
        /// failure only by checking Connected.
        /// </summary>
        public void Connect()
        {
            if (Connected)
            {
                return;
            }
            try
            {
                // Opened before any offset is built; if this throws, the offset fields keep what
                // they held before, which is null on a fresh connector.
                FSUIPCConnection.Open();

                aircraftNameOffset = new Offset<string>(groupNameStandard, 0x3D00, 256);

                latitudeOffset = new Offset<Int64>(groupNameStandard, 0x0560);
                longitudeOffset = new Offset<Int64>(groupNameStandard, 0x0568);
                altitudeOffset = new Offset<Int64>(groupNameStandard, 0x0570);
                stallWarningOffset = new Offset<Byte>(groupNameStandard, 0x036c);
                surfaceTypeOffset = new Offset<UInt32>(groupNameStandard, 0x31E8);

                groundVelocityOffset = new Offset<int>(groupNameStandard, 0x02b4);
                altitudeAboveGroundOffset = new Offset<int>(groupNameStandard, 0x20);
                simOnGroundOffset = new Offset<ushort>(groupNameStandard, 0x0366);
                verticalSpeedOffset = new Offset<int>(groupNameStandard, 0x02C8);
                flapsPercentOffset = new Offset<int>(groupNameStandard, 0x0BDC);
                airspeedTrueOffset = new Offset<int>(groupNameStandard, 0x02B8);
                airspeedIndicatedOffset = new Offset<int>(groupNameStandard, 0x02BC);
                headingOffset = new Offset<int>(groupNameStandard, 0x0580);
                magneticVariationOffset = new Offset<short>(groupNameStandard, 0x02A0);
                planeBankOffset = new Offset<int>(groupNameStandard, 0x057C);

                engine1RpmOffset = new Offset<short>(groupNameStandard, 0x0898);
                engine1ScalerOffset = new Offset<ushort>(groupNameStandard, 0x08c8);

                engine2RpmOffset = new Offset<short>(groupNameStandard, 0x0930);
                engine2ScalerOffset = new Offset<ushort>(groupNameStandard, 0x0960);

                engine3RpmOffset = new Offset<short>(groupNameStandard, 0x09C8);
                engine3ScalerOffset = new Offset<ushort>(groupNameStandard, 0x09F8);

                engine4RpmOffset = new Offset<short>(groupNameStandard, 0x0A60);
                engine4ScalerOffset = new Offset<ushort>(groupNameStandard, 0x0A90);

                fuelTotalQuantityWeightOffset = new Offset<UInt32>(groupNameStandard, 0x126C);
                totalWeightOffset = new Offset<UInt32>(groupNameStandard, 0x1330);
                totalPayloadOffset = new Offset<UInt32>(groupNameStandard, 0x13FC);

                engineFuelFlow1Offset = new Offset<double>(groupNameStandard, 0x0918);
                engineFuelFlow2Offset = new Offset<double>(groupNameStandard, 0x09B0);
                engineFuelFlow3Offset = new Offset<double>(groupNameStandard, 0x0A48);
                engineFuelFlow4Offset = new Offset<double>(groupNameStandard, 0x0AE0);

                lightOnStatesOffset = new Offset<short>(groupNameStandard, 0x0D0C);
                kohlsmannSettingHgOffset = new Offset<ushort>(groupNameStandard, 0x0330);
                simulationRateOffset = new Offset<short>(groupNameStandard, 0x0C1A);
                simulatorOffset = new Offset<ushort>(groupNameStandard, 0x3308);
                // Read as a 9-byte string; GetLocalTime requires it to parse exactly as HH:mm:ss.
                localTimeOffset = new Offset<string>(groupNameStandard, 0xC20, 9);
                generalEngineThrottleLevelPosition1Offset = new Offset<double>(groupNameStandard, 0x3AE8);
                generalEngineThrottleLevelPosition2Offset = new Offset<double>(groupNameStandard, 0x3A28);
                generalEngineThrottleLevelPosition3Offset = new Offset<double>(groupNameStandard, 0x3968);
                generalEngineThrottleLevelPosition4Offset = new Offset<double>(groupNameStandard, 0x38A8);
                gearExtendedOffset = new Offset<int>(groupNameStandard, 0xBE8);
                autopilotMasterOffset = new Offset<int>(groupNameStandard, 0x07BC);
                overspeedWarningOffset = new Offset<Byte>(groupNameStandard, 0x036D);
                slewModeActiveOffset = new Offset<ushort>(groupNameStandard, 0x5DC);
                realismOffset = new Offset<ushort>(groupNameStandard, 0xC44);
                unlimitedFuelOffset = new Offset<Byte>(groupNameStandard, 0x123F);
                canopyOpenOffset = new Offset<double>(groupNameStandard, 0x2A70);
                realismCrashDetectionOffset = new Offset<Byte>(groupNameStandard, 0x832);
                realismCrashWithOthersOffset = new Offset<Byte>(groupNameStandard, 0x833);
                brakeParkingIndicatorOffset = new Offset<short>(groupNameStandard, 0xBC8);
                isGearRetractableOffset = new Offset<Byte>(groupNameStandard, 0x60C);
                ambientInCloudOffset = new Offset<int>(groupNameStandard, 0x2DF8);
                engineTypeOffset = new Offset<byte>(groupNameStandard, 0x0609);
                timeOfDayOffset = new Offset<Byte>(groupNameStandard, 0x115E);
                // The text and its duration sit in the message group, which only SendMessage
                // processes, so the reads in fillFlightData never resend them.
                messageOffset = new Offset<byte[]>(groupNameMessage, 0x3380, 128);
                messageDurationOffset = new Offset<short>(groupNameMessage, 0x32FA);


                // There are 61 payload stations, each 0x30 bytes apart starting at 0x1400. For
                // example, station 2 is at 0x1400 + 0x60 = 0x1460. getPayloadStationWeight reads
                // only the first totalPayloadOffset.Value of them.
                payloads = new List<Offset<double>>();
                for (int i = 0; i < 61; i++)
                {
                    // Station i sits at 0x1400 + 0x30 * i; the last one, i = 60, is at 0x1400 +
                    // 0xB40 = 0x1F40.
                    Offset<Double> o = new Offset<double>(groupNamePayload, 0x1400 + 0x30 * i);
                    payloads.Add(o);
                }

                // Reached only when Open and every offset construction succeeded.
                Connected = true;
            }
            catch (Exception)
            {
                Connected = false;
            }
        }

        /// <summary>
        /// Goes through the same closeConnection path as Dispose and the failure branch of
        /// RequestData.
        /// </summary>
        public void Disconnect()
        {
            closeConnection();
        }

        /// <summary>
        /// Must run once before the first RequestData: fillFlightData writes through the indexer to
        /// existing keys and throws KeyNotFoundException for a missing one, which RequestData turns
        /// into a close. A second call throws ArgumentException from Dictionary.Add because the
        /// keys already exist.
        /// </summary>
        public void InitDataRequest()
        {
            // The seeded values fix each entry's starting type: double for measured quantities,
            // bool for flags, int for codes and the local time, and string for the aircraft name
            // and simulator.
            CurrentFlightData.Add("AircraftName", new FlightRequestData { Value = String.Empty });           //0
            CurrentFlightData.Add("Latitude", new FlightRequestData { Value = (double)0 });                                //1
            CurrentFlightData.Add("Longitude", new FlightRequestData { Value = (double)0 });                                    //2
            CurrentFlightData.Add("Altitude", new FlightRequestData { Value = (double)0 });                                          //3
            CurrentFlightData.Add("StallWarning", new FlightRequestData { Value = false });      //4
            CurrentFlightData.Add("SurfaceType", new FlightRequestData { Value = 0 });                           //5
            CurrentFlightData.Add("GroundVelocity", new FlightRequestData { Value = (double)0 });                                 //6
            CurrentFlightData.Add("AltitudeAboveGround", new FlightRequestData { Value = (double)0 });                               //7
            CurrentFlightData.Add("SimOnGround", new FlightRequestData { Value = false });            //8
            CurrentFlightData.Add("VerticalSpeed", new FlightRequestData { Value = (double)0 });                                  //9
            CurrentFlightData.Add("FlapsPercent", new FlightRequestData { Value = (double)0 });                                       //10
            CurrentFlightData.Add("AirspeedTrue", new FlightRequestData { Value = (double)0 });                                   //11
            CurrentFlightData.Add("AirspeedIndicated", new FlightRequestData { Value = (double)0 });                                   //12
            CurrentFlightData.Add("Heading", new FlightRequestData { Value = (double)0 });                                        //13
            CurrentFlightData.Add("PlaneBankDegrees", new FlightRequestData { Value = (double)0 });                                           //14
            CurrentFlightData.Add("RpmEngine1", new FlightRequestData { Value = (double)0 });                                   //15
            CurrentFlightData.Add("RpmEngine2", new FlightRequestData { Value = (double)0 });                                   //16
            CurrentFlightData.Add("RpmEngine3", new FlightRequestData { Value = (double)0 });                                   //17
            CurrentFlightData.Add("RpmEngine4", new FlightRequestData { Value = (double)0 });                                   //18
            CurrentFlightData.Add("FuelTotalQuantityWeight", new FlightRequestData { Value = (double)0 });                            //19
            CurrentFlightData.Add("TotalWeight", new FlightRequestData { Value = (double)0 });                                        //20
            CurrentFlightData.Add("EngineFuelFlow1", new FlightRequestData { Value = (double)0 });                            //21
            CurrentFlightData.Add("EngineFuelFlow2", new FlightRequestData { Value = (double)0 });                            //22
            CurrentFlightData.Add("EngineFuelFlow3", new FlightRequestData { Value = (double)0 });                            //23
            CurrentFlightData.Add("EngineFuelFlow4", new FlightRequestData { Value = (double)0 });                            //24
            CurrentFlightData.Add("LightOnStates", new FlightRequestData { Value = 0 });                                        //25
            CurrentFlightData.Add("KohlsmanSettingHg", new FlightRequestData { Value = (double)0 });                                  //26
            CurrentFlightData.Add("SimulationRate", new FlightRequestData { Value = (double)0 });                             //27
            CurrentFlightData.Add("Simulator", new FlightRequestData { Value = String.Empty });                                 //28
            CurrentFlightData.Add("LocalTime", new FlightRequestData { Value = 0 });                                      //29
            CurrentFlightData.Add("GeneralEngineThrottleLeverPosition1", new FlightRequestData { Value = (double)0 });          //30
            CurrentFlightData.Add("GeneralEngineThrottleLeverPosition2", new FlightRequestData { Value = (double)0 });          //31
            CurrentFlightData.Add("GeneralEngineThrottleLeverPosition3", new FlightRequestData { Value = (double)0 });          //32
            CurrentFlightData.Add("GeneralEngineThrottleLeverPosition4", new FlightRequestData { Value = (double)0 });          //33
            CurrentFlightData.Add("GearExtendedPercent", new FlightRequestData { Value = (double)0 });                        //34
            CurrentFlightData.Add("AutopilotMaster", new FlightRequestData { Value = false });        //35
            CurrentFlightData.Add("OverspeedWarning", new FlightRequestData { Value = false });       //36
            CurrentFlightData.Add("IsSlewActive", new FlightRequestData { Value = false });           //37
            CurrentFlightData.Add("Realism", new FlightRequestData { Value = (double)0 });                                       //38
            CurrentFlightData.Add("UnlimitedFuel", new FlightRequestData { Value = false });          //39
            CurrentFlightData.Add("CanopyOpen", new FlightRequestData { Value = (double)0 });                            //40
            CurrentFlightData.Add("RealismCrashDetection", new FlightRequestData { Value = false });  //41
            CurrentFlightData.Add("RealismCrashWithOthers", new FlightRequestData { Value = false });  //42
            CurrentFlightData.Add("BrakeParkingIndicator", new FlightRequestData { Value = false });  //43
            CurrentFlightData.Add("IsGearRetractable", new FlightRequestData { Value = false });      //44
            CurrentFlightData.Add("AmbientInCloud", new FlightRequestData { Value = false });          //45
            CurrentFlightData.Add("EngineType", new FlightRequestData { Value = 0 });                                     //46
            CurrentFlightData.Add("TimeOfDay", new FlightRequestData { Value = 0 });                                     //47

        }

        /// <summary>
        /// Closes through closeConnection, so disposing also raises Disconnected to any subscribers
        /// still attached.
        /// </summary>
        public void Dispose()
        {
            closeConnection();
        }

        /// <summary>
        /// Disconnected is raised in two cases: when the connector is not connected, and when any
        /// exception escapes reading or converting, which also closes the connection so that
        /// Connect can open it again. A parse failure in GetLocalTime is treated the same as a
        /// lost link. FlightDataUpdated is raised after every successful read.
        /// </summary>
        public void RequestData()
        {
            // Set only in the not-connected branch, so Disconnected below fires once for each call
            // that finds the link down.
            bool connectionLost = false;

            try
            {
                if (Connected)
                {
                    // Processes both read groups and converts every value before the event fires,
                    // so handlers see one complete update.
                    fillFlightData();
                    FlightDataUpdated?.Invoke(this, new EventArgs());
                }
                else
                {
                    connectionLost = true;
                }
                if (connectionLost && Disconnected != null)
                {
                    Disconnected(this, new EventArgs());
                }
            }
            catch (Exception)
            {
                // Closes and raises Disconnected; the exception is not rethrown, so callers of
                // RequestData learn of it only through the event.
                closeConnection();
            }
        }

        /// <summary>
        /// Passes 0 for altitude and airspeed, so this form also writes an altitude of 0 and a true
        /// airspeed of 0 along with the new position and heading.
        /// </summary>
        public void SetAircraftPosition(double Latitude, double Longitude, double Heading)
        {
            SetAircraftPosition(0, Latitude, Longitude, Heading, 0);
        }

        /// <summary>
        /// Scales each argument to its raw offset format and assigns it. The Process call at the
        /// end sends the writes together and also reads the rest of the standard group. Requires a
        /// successful Connect, since the offset fields are null before it.
        /// </summary>
        public void SetAircraftPosition(double Altitude, double Latitude, double Longitude, double Heading, uint Airspeed)
        {
            Int64 tmpRes;
            Int32 tmpAirspeed = -1;

            // Inverse of Helper.GetAltitude: dividing by 3.28084 / 2^32 turns an Altitude of
            // 3.28084 into 2^32 = 4294967296, which GetAltitude maps back to 3.28084.
            tmpRes = (Int64)(Altitude / (3.28084 / (Math.Pow(2, 16) * Math.Pow(2, 16))));
            altitudeOffset.Value = tmpRes;

            // Scales by 10001750 * 2^32 / 90; for example, a Latitude of 90 gives 10001750 * 2^32.
            tmpRes = (Int64)(Latitude / (90d / (10001750 * Math.Pow(2, 16) * Math.Pow(2, 16))));
            latitudeOffset.Value = tmpRes;

            // Scales by 2^64 / 360; a Longitude of 90 gives 2^62 = 4611686018427387904.
            tmpRes = (Int64)(Longitude / (360d / (Math.Pow(2, 32) * Math.Pow(2, 32))));
            longitudeOffset.Value = tmpRes;


            Helper.SetHeading(headingOffset, Heading);

            // Uses the same 128-per-unit scale that GetAirspeed divides by: an Airspeed of 100
            // becomes 12800.
            tmpAirspeed = (Int32)Airspeed * 128;
            airspeedTrueOffset.Value = tmpAirspeed;


            // Setting an offset's Value marks it for writing; this Process sends those writes for
            // the standard group in one exchange.
            FSUIPCConnection.Process(groupNameStandard);
        }

        /// <summary>
        /// Always throws, so every call gets NotSupportedException.
        /// </summary>
        public void SetDateTime(DateTime datetime)
        {
            throw new NotSupportedException();
        }

        public void SendMessage(string Message, float Duration)
        {
            // ASCII encoding turns any character outside the ASCII range into '?'.
            byte[] messageBytes = System.Text.Encoding.ASCII.GetBytes(Message);
            // The text takes up to 128 bytes, zero-ended; the display time is in seconds.
            Array.Resize(ref messageBytes, 128);
            // Resize pads a short text with zero bytes or cuts a long one at 128, and forcing the
            // last byte to 0 leaves at most 127 visible characters; "Hello" becomes 5 text bytes
            // followed by 123 zeros.
            messageBytes[127] = 0;
            messageOffset.Value = messageBytes;
            // The cast drops the fraction, so a Duration of 2.9 becomes 2.
            messageDurationOffset.Value = (short)Duration;
            // Only the two message offsets are in this group, so this call sends the text and time
            // without touching the flight data offsets.
            FSUIPCConnection.Process(groupNameMessage);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Clears Connected so that a later Connect opens the link again instead of returning
        /// early.
        /// </summary>
        private void closeConnection()
        {
            FSUIPCConnection.Close();
            Connected = false;
            if (Disconnected != null)
            {
                Disconnected(this, new EventArgs());
            }
        }

        private void fillFlightData()
        {
            // Both groups are processed before any Value is read, the standard group first, so
            // every converted value comes from the same pair of exchanges and the payload count is
            // current.
            FSUIPCConnection.Process(groupNameStandard);
            FSUIPCConnection.Process(groupNamePayload);

            CurrentFlightData["AircraftName"].Value = aircraftNameOffset.Value;
            // FsLatitude and FsLongitude from the FSUIPC library turn the raw 64-bit values into
            // decimal degrees.
            CurrentFlightData["Latitude"].Value = new FsLatitude(latitudeOffset.Value).DecimalDegrees;
            CurrentFlightData["Longitude"].Value = new FsLongitude(longitudeOffset.Value).DecimalDegrees;
            CurrentFlightData["Altitude"].Value = Helper.GetAltitude(altitudeOffset);
            // This flag and the others below map 0 to false and any other value to true.
            CurrentFlightData["StallWarning"].Value = (stallWarningOffset.Value == 0) ? false : true;
            CurrentFlightData["SurfaceType"].Value = (Int32)surfaceTypeOffset.Value;
            CurrentFlightData["GroundVelocity"].Value = Helper.GetGroundVelocity(groundVelocityOffset);
            // Takes the altitude offset as well, because the helper subtracts this scaled ground
            // value from the aircraft altitude.
            CurrentFlightData["AltitudeAboveGround"].Value = Helper.GetAltitudeAboveGround(altitudeOffset, altitudeAboveGroundOffset);
            CurrentFlightData["SimOnGround"].Value = (simOnGroundOffset.Value == 0) ? false : true;
            CurrentFlightData["VerticalSpeed"].Value = Helper.GetVerticalSpeed(verticalSpeedOffset);
            CurrentFlightData["FlapsPercent"].Value = Helper.GetFlapsPercent(flapsPercentOffset);
            CurrentFlightData["AirspeedTrue"].Value = Helper.GetAirspeed(airspeedTrueOffset);
            CurrentFlightData["AirspeedIndicated"].Value = Helper.GetAirspeed(airspeedIndicatedOffset);
            CurrentFlightData["Heading"].Value = Helper.GetHeading(headingOffset, magneticVariationOffset);
            CurrentFlightData["PlaneBankDegrees"].Value = Helper.GetBanking(planeBankOffset);
            CurrentFlightData["RpmEngine1"].Value = Helper.GetEngineRpm(engine1RpmOffset, engine1ScalerOffset);
            CurrentFlightData["RpmEngine2"].Value = Helper.GetEngineRpm(engine2RpmOffset, engine2ScalerOffset);
            CurrentFlightData["RpmEngine3"].Value = Helper.GetEngineRpm(engine3RpmOffset, engine3ScalerOffset);
            CurrentFlightData["RpmEngine4"].Value = Helper.GetEngineRpm(engine4RpmOffset, engine4ScalerOffset);
            CurrentFlightData["FuelTotalQuantityWeight"].Value = Helper.GetFuelQuantity(fuelTotalQuantityWeightOffset);
            // Receives the payload total already multiplied by POUNDS_TO_KG in
            // getPayloadStationWeight, so the helper adds it unscaled.
            CurrentFlightData["TotalWeight"].Value = Helper.GetTotalWeight(totalWeightOffset, fuelTotalQuantityWeightOffset, getPayloadStationWeight());
            CurrentFlightData["EngineFuelFlow1"].Value = Helper.GetEngineFuelFlow(engineFuelFlow1Offset);
            CurrentFlightData["EngineFuelFlow2"].Value = Helper.GetEngineFuelFlow(engineFuelFlow2Offset);
            CurrentFlightData["EngineFuelFlow3"].Value = Helper.GetEngineFuelFlow(engineFuelFlow3Offset);
            CurrentFlightData["EngineFuelFlow4"].Value = Helper.GetEngineFuelFlow(engineFuelFlow4Offset);
            CurrentFlightData["LightOnStates"].Value = (Int32)lightOnStatesOffset.Value;
            CurrentFlightData["KohlsmanSettingHg"].Value = Helper.GetKohlsmannSettingHg(kohlsmannSettingHgOffset);
            CurrentFlightData["SimulationRate"].Value = Helper.GetSimulationRate(simulationRateOffset);
            // Stores the raw ushort as read, with no conversion.
            CurrentFlightData["Simulator"].Value = simulatorOffset.Value;
            // Throws FormatException if the time text is not exactly HH:mm:ss.
            CurrentFlightData["LocalTime"].Value = Helper.GetLocalTime(localTimeOffset);
            CurrentFlightData["GeneralEngineThrottleLeverPosition1"].Value = Helper.GetGeneralEngineThrottleLeverPosition(generalEngineThrottleLevelPosition1Offset);
            CurrentFlightData["GeneralEngineThrottleLeverPosition2"].Value = Helper.GetGeneralEngineThrottleLeverPosition(generalEngineThrottleLevelPosition2Offset);
            CurrentFlightData["GeneralEngineThrottleLeverPosition3"].Value = Helper.GetGeneralEngineThrottleLeverPosition(generalEngineThrottleLevelPosition3Offset);
            CurrentFlightData["GeneralEngineThrottleLeverPosition4"].Value = Helper.GetGeneralEngineThrottleLeverPosition(generalEngineThrottleLevelPosition4Offset);
            CurrentFlightData["GearExtendedPercent"].Value = Helper.GetGearExtendedPercent(gearExtendedOffset);
            CurrentFlightData["AutopilotMaster"].Value = (autopilotMasterOffset.Value == 0) ? false : true;
            CurrentFlightData["OverspeedWarning"].Value = (overspeedWarningOffset.Value == 0) ? false : true;
            CurrentFlightData["IsSlewActive"].Value = (slewModeActiveOffset.Value == 0) ? false : true;
            CurrentFlightData["Realism"].Value = Helper.GetRealism(realismOffset);
            CurrentFlightData["UnlimitedFuel"].Value = (unlimitedFuelOffset.Value == 0) ? false : true;
            // Stored as the raw double with no scaling.
            CurrentFlightData["CanopyOpen"].Value = canopyOpenOffset.Value;
            CurrentFlightData["RealismCrashDetection"].Value = (realismCrashDetectionOffset.Value == 0) ? false : true;
            CurrentFlightData["RealismCrashWithOthers"].Value = (realismCrashWithOthersOffset.Value == 0) ? false : true;
            // True only when the raw value is exactly 32767.
            CurrentFlightData["BrakeParkingIndicator"].Value = Helper.GetParkingBrakes(brakeParkingIndicatorOffset);
            CurrentFlightData["IsGearRetractable"].Value = Helper.GetIsGearRetractable(isGearRetractableOffset);
            CurrentFlightData["AmbientInCloud"].Value = (ambientInCloudOffset.Value == 0) ? false : true;
            // Engine type and time of day are stored as int codes without mapping.
            CurrentFlightData["EngineType"].Value = (int)engineTypeOffset.Value;
            CurrentFlightData["TimeOfDay"].Value = (int)timeOfDayOffset.Value;
        }

        /// <summary>
        /// Sums the first totalPayloadOffset.Value stations, multiplying each by POUNDS_TO_KG: a
        /// count of 0 returns 0, and stations of 100 and 50 return 150 * POUNDS_TO_KG. A count
        /// above 61 throws ArgumentOutOfRangeException once i reaches 61, which RequestData handles
        /// as a lost link.
        /// </summary>
        private double getPayloadStationWeight()
        {
            double payloadWeight = 0;
            for (int i = 0; i < totalPayloadOffset.Value; i++)
            {
                payloadWeight += payloads[i].Value * Constants.POUNDS_TO_KG;
            }
            return payloadWeight;
        }
        #endregion
    }

    /// <summary>
    /// Stateless conversions from raw offset values to the numbers stored in CurrentFlightData.
    /// Each reads Value from the offset passed in, so it has to run after that offset's group has
    /// been processed. SetHeading is the only one that writes.
    /// </summary>
    public static class Helper
    {
        public static double GetAltitude(Offset<Int64> altitudeOffset)
        {
            // Multiplies by 3.28084 / 2^32: a raw 2^32 gives 3.28084, and 0 gives 0.
            return altitudeOffset.Value * (3.28084 / (Math.Pow(2, 16) * Math.Pow(2, 16)));
        }

        public static double GetGroundVelocity(Offset<int> groundVelocityOffset)
        {
            // Multiplies by 3600, then divides by 65536 and by 1852: a raw 65536 gives 3600 / 1852
            // ≈ 1.944.
            return groundVelocityOffset.Value * 3600d / 65536d / 1852d;
        }

        public static double GetAltitudeAboveGround(Offset<Int64> altitudeOffset, Offset<int> altitudeAboveGroundOffset)
        {
            // Subtracts the ground value, scaled by 3.28084 / 256, from GetAltitude: an altitude
            // of 1000 and a raw ground value of 25600 give 1000 − 328.084 = 671.916.
            return GetAltitude(altitudeOffset) - altitudeAboveGroundOffset.Value * 3.28084 / 256;
        }

        public static double GetVerticalSpeed(Offset<int> verticalSpeedOffset)
        {
            // Divides by 256 and multiplies by 3.28084, so a raw 256 gives 3.28084 and negative
            // raw values stay negative.
            return verticalSpeedOffset.Value / 256d * 3.28084;
        }

        public static double GetFlapsPercent(Offset<int> flapsPercentOffset)
        {
            // Treats 16383 as full scale: 16383 gives 100, and 8192 gives about 50.003.
            return (double)flapsPercentOffset.Value / 16383d * 100d;
        }

        public static double GetAirspeed(Offset<int> airspeedTrueOffset)
        {
            // Divides by 128: a raw 12800 gives 100. Used for both true and indicated airspeed.
            return airspeedTrueOffset.Value / 128d;
        }

        public static double GetHeading(Offset<int> headingOffset, Offset<short> magneticVariationOffset)
        {
            // Scales the raw value by 360 / 2^32, subtracts the variation scaled by 360 / 65536,
            // and wraps a negative result once by adding 360. Raw 1073741824 with variation 1820
            // gives 90 − 9.998 ≈ 80.002; raw −1073741824 with variation 0 gives −90 + 360 = 270.
            double realHeading = headingOffset.Value * (360d / (Math.Pow(2, 16) * Math.Pow(2, 16)));
            realHeading = realHeading - magneticVariationOffset.Value * (360d / 65536d);
            if (realHeading < 0)
            {
                realHeading = 360 + realHeading;
            }
            return realHeading;
        }

        /// <summary>
        /// Moves headings above 180 into the negative range before scaling by 2^32 / 360, so 270 is
        /// written as −90, giving −1073741824, and 90 as 1073741824. With a variation of 0,
        /// GetHeading's wrap turns the negative value back into 270. No magnetic variation is
        /// applied here.
        /// </summary>
        public static void SetHeading(Offset<int> headingOffset, double value)
        {
            if (value > 180d)
            {
                value -= 360d;
            }
            int tmpHeading = (int)(value * (Math.Pow(2, 16) * Math.Pow(2, 16)) / 360d);
            headingOffset.Value = tmpHeading;
        }

        public static double GetBanking(Offset<int> planeBankOffset)
        {
            // Same 360 / 2^32 scale as the heading, without variation or wrapping, so the result
            // keeps its sign: raw −1073741824 gives −90.
            return planeBankOffset.Value * (360d / (Math.Pow(2, 16) * Math.Pow(2, 16)));
        }

        public static double GetEngineRpm(Offset<short> engineRpmOffset, Offset<ushort> engineScalerOffset)
        {
            // The short and ushort product is computed in int, and even 32767 × 65535 = 2147385345
            // stays below int.MaxValue. Raw 16384 with scaler 8192 gives 2048.
            return engineRpmOffset.Value * engineScalerOffset.Value / 65536d;
        }

        public static double GetFuelQuantity(Offset<uint> fuelTotalQuantityWeightOffset)
        {
            // Multiplies the raw value by POUNDS_TO_KG with no further scaling, unlike the
            // division by 256 applied to total weight.
            return fuelTotalQuantityWeightOffset.Value * Constants.POUNDS_TO_KG;
        }

        public static double GetTotalWeight(Offset<uint> totalWeightOffset, Offset<uint> fuelTotalQuantityWeightOffset, double totalWeightPayload)
        {
            // Total weight is divided by 256 before conversion, fuel is converted unscaled and the
            // payload is added as given: raw weight 25600, fuel 10 and payload 0 give (100 + 10) ×
            // POUNDS_TO_KG.
            double weight = totalWeightOffset.Value / 256d * Constants.POUNDS_TO_KG;
            double fuel = fuelTotalQuantityWeightOffset.Value * Constants.POUNDS_TO_KG;
            return weight + fuel + totalWeightPayload;
        }

        public static double GetEngineFuelFlow(Offset<double> engineFuelFlowOffset)
        {
            // Multiplies the raw double by POUNDS_TO_GALLON with no other scaling.
            return engineFuelFlowOffset.Value * Constants.POUNDS_TO_GALLON;
        }

        public static double GetKohlsmannSettingHg(Offset<ushort> kohlsmannSettingHgOffset)
        {
            // Divides by 16, then multiplies by MILLIBARS_TO_HG: a raw 16208 gives 1013 before
            // that multiplication.
            return kohlsmannSettingHgOffset.Value / 16d * Constants.MILLIBARS_TO_HG;
        }

        public static double GetSimulationRate(Offset<Int16> simulationRateOffset)
        {
            // Divides by 256: raw 256 gives 1.0, 512 gives 2.0 and 128 gives 0.5.
            return simulationRateOffset.Value / 256d;
        }

        public static int GetLocalTime(Offset<string> localTimeOffset)
        {
            // Parses in the invariant culture with the exact HH:mm:ss format and returns seconds
            // since midnight: 13:45:30 gives 13 × 3600 + 45 × 60 + 30 = 49530. Text in any other
            // form throws FormatException.
            DateTime t = DateTime.ParseExact(localTimeOffset.Value, "HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
            return t.Hour * 3600 + t.Minute * 60 + t.Second;
        }

        public static double GetGeneralEngineThrottleLeverPosition(Offset<double> generalEngineThrottleLevelPositionOffset)
        {
            // Multiplies by 100: 0.75 gives 75.
            return generalEngineThrottleLevelPositionOffset.Value * 100;
        }

        public static double GetGearExtendedPercent(Offset<int> gearExtendedOffset)
        {
            // Same 16383 full scale as the flaps: 16383 gives 100 and 0 gives 0.
            return (double)gearExtendedOffset.Value / 16383d * 100d;
        }

        public static double GetRealism(Offset<UInt16> realismOffset)
        {
            // The product is computed in int before widening to double: a raw 1 gives 100.
            return realismOffset.Value * 100;
        }

        public static bool GetParkingBrakes(Offset<short> brakeParkingIndicatorOffset)
        {
            // Every value other than exactly 32767 gives false, for example 16384.
            return (brakeParkingIndicatorOffset.Value == 32767) ? true : false;
        }

        public static bool GetIsGearRetractable(Offset<Byte> isGearRetractableOffset)
        {
            // Any nonzero byte counts as retractable.
            return (isGearRetractableOffset.Value == 0) ? false : true;
        }
    }
}
