using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using System.Reflection;
using Entities;
using FlightSimulatorManager.Services;

namespace FlightSimulatorManager.XPlaneImplementation
{
    /// <summary>
    ///     Model for X-Plane from Laminar Research
    /// </summary>
    internal class Connector: IConnector
    {
        #region Private variables

        private frmCommunicator communicator = null;
        private Boolean prConnected;
        Dictionary<string,IFlightRequestData> currentFlightData;
        #endregion

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the Connector class.
        /// </summary>
        public Connector()
        {
            communicator = new frmCommunicator();
            // A new GUID makes the window title and name distinct for every Connector instance.
            communicator.Text = "XPlaneReceiver" + Guid.NewGuid().ToString();
            communicator.Name = communicator.Text;
            communicator.FlightDataReady += new EventHandler(communicator_FlightDataReady);
            // Reading Handle forces the form's window to be created, so the communicator can
            // receive messages before it is ever shown.
            var handle = communicator.Handle;
            currentFlightData = new Dictionary<string, IFlightRequestData>();
        }
        #endregion

        #region Private methods
        private void communicator_FlightDataReady(object sender, EventArgs e)
        {
            // The payload must be XML holding at least one "struttura" element, otherwise First
            // throws inside the event handler.
            XDocument xdoc = XDocument.Parse(communicator.FlightData);
            var returnData = xdoc.Descendants("struttura").First()
                .Descendants().ToList();
            returnData.ForEach(x =>
            {
                // Each child element name must already be a key of CurrentFlightData; an unknown
                // name throws and the update event is not raised.
                CurrentFlightData[x.Name.ToString()].Value = x.Value;
            });
            if (FlightDataUpdated != null)
                FlightDataUpdated(this, new EventArgs());
        }
        #endregion

        #region Public methods

        /// <summary>
        ///     Open a connection with selected flight simulator
        /// </summary>
        public void Connect()
        {
            communicator.Connect();
        }

        /// <summary>
        ///     Close a connection with selected flight simulator
        /// </summary>
        public void Disconnect()
        {
            communicator.Disconnect();
            if (Disconnected != null)
                Disconnected(this, new EventArgs());
        }

        /// <summary>
        ///     This properties get a value that indicates connection status
        /// </summary>
        /// <returns>True if flight simulator was connected, otherwise False</returns>
        public bool Connected { get { return prConnected; } }


        /// <summary>
        ///     This event fired when connection was closed.
        /// </summary>
        public event EventHandler Disconnected;

        public void Dispose()
        {
            // Clears the flag and releases the communicator form and its window.
            prConnected = false;
            communicator.FlightDataReady -= new EventHandler(communicator_FlightDataReady);
            communicator.Dispose();
        }

        /// <summary>
        ///     This event fired when flight data was received.
        /// </summary>
        public event EventHandler FlightDataUpdated;

        public Dictionary<string,IFlightRequestData> CurrentFlightData
        {
            get { return currentFlightData; }
        }
        /// <summary>
        ///     Method that initialize flight data request interface selecting the simulator type
        /// </summary>
        public void InitDataRequest()
        {
            XmlDocument doc = new XmlDocument();
            int i;
            XmlNodeList frdNodeList;
            FlightRequestData fd;

            Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("FlightSimulatorManager.XPlaneImplementation.FlightRequestDataList.xml");
            try
            {
                doc.Load(stream);

                frdNodeList = doc.SelectNodes(@"//FlightRequestData");

                // Calling this twice adds the same captions again and fails on the first
                // duplicate.
                for (i = 0; i < frdNodeList.Count; i++)
                {
                    // Every node needs all four attributes; a missing one throws and stops the
                    // loading loop.
                    fd = new FlightRequestData(frdNodeList[i].Attributes["VariableName"].Value,
                                               frdNodeList[i].Attributes["Caption"].Value,
                                               frdNodeList[i].Attributes["MeasureUnit"].Value,
                                               frdNodeList[i].Attributes["DataType"].Value);

                    // The dictionary is keyed by Caption, not VariableName, so incoming element
                    // names must match captions, and a repeated caption makes Add throw, leaving
                    // later entries unloaded.
                    CurrentFlightData.Add(fd.Caption,fd);

                }

                // Connected becomes true only once every entry is loaded.
                prConnected = true;
            }
            catch (Exception)
            {
                prConnected = false;
            }
            finally
            {
                stream?.Dispose();
            }
        }

        /// <summary>
        ///     This methos request an update of data
        /// </summary>
        public void RequestData()
        {
            try
            {
                if (communicator != null)
                {
                    // Connected only turns true after InitDataRequest, so requests before it raise
                    // Disconnected instead of querying.
                    if (!this.Connected)
                    {
                        if (Disconnected != null)
                            Disconnected(this, new EventArgs());
                        return;
                    }
                    communicator.RequestData();
                }
                else
                {
                    if (Disconnected != null)
                        Disconnected(this, new EventArgs());
                }
            }
            catch (Exception)
            {
                if (Disconnected != null)
                    Disconnected(this, new EventArgs());
            }

        }


        /// <summary>
        ///	Sends text to the simulator, which it will display on screen as if it were in-game.
        /// </summary>
        /// <param name="Message">Message to send to simulator</param>
        /// <param name="Duration">How long to display the message</param>
        public void SendMessage(string Message, float Duration)
        {
            // Duration is not passed on to the communicator.
            communicator.SetMessage(Message);
        }

        /// <summary>
        ///     Set position of simulator's user aircraft
        /// </summary>
        /// <param name="Altitude">Altitude in meters</param>
        /// <param name="Latitude">Latitude in degrees</param>
        /// <param name="Longitude">Longitude in degrees</param>
        /// <param name="Heading">Heading in degrees</param>
        /// <param name="Airspeed">Air speed in knots</param>
        /// <remarks>Lat/Lon/Hdg will place the aircraft on the ground at the specified location.
        ///             Alt will suspend the aircraft in the air at the specified altitude. Currently for X-plane, the data should contain a string of
        ///             the form position altitude;latitude;longitude;heading;airspeed where all values are double and atitude is expressed in meters (not ft),
        ///             airspeed in knots.</remarks>
        public void SetAircraftPosition(double Altitude, double Latitude, double Longitude, double Heading, uint Airspeed)
        {
            StringBuilder data = new StringBuilder();
            data.Append(String.Format("Altitude##{0};Latitude##{1};Longitude##{2};Heading##{3};Airspeed##{4};",
                                                    Altitude.ToString(),
                                                    Latitude.ToString(),
                                                    Longitude.ToString(),
                                                    Heading.ToString(),
                                                    Airspeed.ToString()));
            // Commas are turned into dots so decimals use a dot whatever the current culture; with
            // a comma culture 12,5 is sent as 12.5.
            data.Replace(",", ".");

            communicator.SetData(data.ToString());
        }

        /// <summary>
        ///     Set position of simulator's user aircraft
        /// </summary>
        /// <param name="Latitude">Latitude in degrees</param>
        /// <param name="Longitude">Longitude in degrees</param>
        /// <param name="Heading">Heading in degrees</param>
        /// <remarks>Aircraft will be put on the ground at the defined position.
        ///             Currently for X-plane, the data should contain a string of
        ///             the form position latitudine;longitude;heading and the parameters are double or uint
        /// </remarks>
        public void SetAircraftPosition(double Latitude, double Longitude, double Heading)
        {
            // Zero altitude and zero airspeed stand for placing the aircraft on the ground.
            SetAircraftPosition(0, Latitude, Longitude, Heading, 0);
        }
        /// <summary>
        ///     Set simulator's date and time
        /// </summary>
        /// <param name="datetime">Date and time to set</param>
        public void SetDateTime(DateTime datetime)
        {
        }
        /// <summary>
        ///     get aircraft data 
        /// </summary>
        public void GetData(string data)
        {
            communicator.GetData(data);
        }
        #endregion
    }
}
