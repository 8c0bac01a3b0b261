/*
 * Holds the event-argument classes that every flight event delivers, and a static locator that
 * hands out services from a dependency-injection container. Every argument class derives from an
 * abstract base holding latitude and longitude in protected fields, which each derived constructor
 * assigns itself; some add extra read-only state. ServiceLocator builds one Unity container, once,
 * from the "unity" configuration section. Every GetService call then resolves against that same
 * container.
 */
using System;
using System.Configuration;
using Microsoft.Practices.Unity;
using Microsoft.Practices.Unity.Configuration;

namespace FlightSimulatorManager.Services
{
    public class AircraftPositionEventArgs : FlightSimulatorEventArgs
    {
        /// <summary>
        /// No derived constructor here calls base(Latitude, Longitude), so the parameterless base
        /// constructor runs first and the coordinates are set directly on the inherited fields.
        /// </summary>
        public AircraftPositionEventArgs(double Latitude, double Longitude)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;
        }
    }

    public class AltitudeEventArgs : FlightSimulatorEventArgs
    {
        public AltitudeEventArgs(double Latitude, double Longitude)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;
        }
    }

    public class MovementChangedEventArgs : FlightSimulatorEventArgs
    {
        #region Attributes
        private bool mInMovement;
        #endregion

        #region Properties
        public bool InMovement
        {
            get { return mInMovement; }
        }
        #endregion

        /// <summary>
        /// Carries the new movement state together with the position where it was observed.
        /// </summary>
        public MovementChangedEventArgs(double Latitude, double Longitude, bool inMovement)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;

            mInMovement = inMovement;
        }
    }

    public class CountryChangedEventArgs : FlightSimulatorEventArgs
    {
        #region Attributes
        private string mOldCountryName;
        private string mNewCountryName;
        #endregion

        #region Properties
        public string OldCountryName
        {
            get { return mOldCountryName; }
        }

        public string NewCountryName
        {
            get { return mNewCountryName; }
        }
        #endregion

        /// <summary>
        /// Both names are stored exactly as passed, with no check that they differ or are non-null.
        /// </summary>
        public CountryChangedEventArgs(double Latitude, double Longitude, string oldCountryName, string newCountryName)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;

            mOldCountryName = oldCountryName;
            mNewCountryName = newCountryName;
        }
    }

    /// <summary>
    /// The fields are protected so derived constructors can set them, while the public properties
    /// are getters only, so callers cannot change an argument object after it is built.
    /// </summary>
    public abstract class FlightSimulatorEventArgs : EventArgs
    {
        #region Attributes
        protected double mLatitude;
        protected double mLongitude;
        #endregion 

        #region Properties
        public double Latitude
        {
            get { return mLatitude; }
        }

        public double Longitude
        {
            get { return mLongitude; }
        }
        #endregion

        /// <summary>
        /// Leaves both coordinates at 0.0; every derived class shown depends on this constructor
        /// implicitly.
        /// </summary>
        public FlightSimulatorEventArgs()
        {
        }

        public FlightSimulatorEventArgs(double Latitude, double Longitude)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;
        }
    }

    public class LandingEventArgs : FlightSimulatorEventArgs
    {
        public LandingEventArgs(double Latitude, double Longitude)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;
        }
    }

    public class DataAvailableEventArgs : FlightSimulatorEventArgs
    {
        public DataAvailableEventArgs(double Latitude, double Longitude)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;
        }
    }

    public class StallWarningEventArgs : FlightSimulatorEventArgs
    {
        #region Attributes
        /// <summary>
        /// Old and new values are stored separately so a handler can tell whether the warning
        /// started or ended.
        /// </summary>
        private bool mOldStallStatus;
        private bool mNewStallStatus;
        #endregion

        #region Properties
        public bool OldStallStatus
        {
            get { return mOldStallStatus; }
        }

        public bool NewStallStatus
        {
            get { return mNewStallStatus; }
        }
        #endregion

        public StallWarningEventArgs(double Latitude, double Longitude, bool OldStallStatus, bool NewStallStatus)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;

            mOldStallStatus = OldStallStatus;
            mNewStallStatus = NewStallStatus;
        }
    }

    public class TakeOffEventArgs : FlightSimulatorEventArgs
    {
        private string mAircraftName;

        public string AircraftName
        {
            get { return mAircraftName; }
        }

        /// <summary>
        /// The aircraft name is stored alongside the takeoff position.
        /// </summary>
        public TakeOffEventArgs(double Latitude, double Longitude, string AircraftName)
        {
            mLatitude = Latitude;
            mLongitude = Longitude;

            mAircraftName = AircraftName;
        }
    }

    public static class ServiceLocator
    {
        #region Attributes
        /// <summary>
        /// Shared by all callers for the process lifetime, since the static constructor assigns it
        /// only once.
        /// </summary>
        private static IUnityContainer container;
        #endregion
        
        /// <summary>
        /// Initialize a ServiceLocator class
        /// </summary>
        static ServiceLocator()
        {
            // The container must exist before Configure can register the configured mappings into
            // it.
            container = new UnityContainer();
            
            // If the "unity" section is absent, GetSection returns null and this constructor
            // throws; every later use of ServiceLocator then fails with
            // TypeInitializationException.
            UnityConfigurationSection section = (UnityConfigurationSection)ConfigurationManager.GetSection("unity");
            section.Containers.Default.Configure(container);
        }

        /// <summary>
        /// Get a service
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public static T GetService<T>()
        {
            // Resolution uses whatever type mappings the configuration registered.
            return container.Resolve<T>();
        }
    }
}
