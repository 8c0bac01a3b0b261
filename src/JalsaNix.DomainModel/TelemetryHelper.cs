/*
 * Sends usage events, page views, traces and exceptions to Application Insights through one static
 * client. Reporting stays off until SetTelemetry(true) is called. Every Track method checks that
 * flag first, so calls made while it is off do nothing. After each item is queued, Flush pushes it
 * out on a background task.
 */
using Microsoft.ApplicationInsights;
using Microsoft.ApplicationInsights.DataContracts;
using Microsoft.ApplicationInsights.Extensibility;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JalsaNix.DomainModel
{
    public static class TelemetryHelper
    {
        static TelemetryConfiguration configuration;
        static TelemetryClient client;

        static bool telemetryActivated;
        /// <summary>
        /// Can be called at any time; later Track calls follow the newest value.
        /// </summary>
        public static void SetTelemetry(bool value)
        {
            telemetryActivated = value;
        }

        /// <summary>
        /// Runs once before the class is first used, creating the configuration and the shared
        /// client with the instrumentation key; the flag starts false.
        /// </summary>
        static TelemetryHelper()
        {
            configuration = TelemetryConfiguration.CreateDefault();
            telemetryActivated = false;

            configuration.InstrumentationKey = "YOUR_INSTRUMENTATION_KEY";

            client = new TelemetryClient(configuration);
            client.InstrumentationKey = configuration.InstrumentationKey;
        }

        public static void TrackEvent(string eventName)
        {
            if (telemetryActivated)
            {
                client.TrackEvent(eventName, null, null);
                Flush();
            }
        }

        public static void TrackEvent(string eventName, string propName, string propValue)
        {
            if (telemetryActivated)
            {
                // Dictionary.Add throws ArgumentNullException when propName is null, so that case
                // fails only while telemetry is on.
                Dictionary<string, string> dic = new Dictionary<string, string>();
                dic.Add(propName, propValue);
                client.TrackEvent(eventName, dic, null);
                Flush();
            }
        }

        public static void TrackPageView(string pageName)
        {
            if (telemetryActivated)
            {
                client.TrackPageView(pageName);
                Flush();
            }
        }

        public static void TrackTrace(string message)
        {
            if (telemetryActivated)
            {
                client.TrackTrace(message);
                Flush();
            }
        }

        public static void TrackTrace(string message, SeverityLevel level)
        {
            if (telemetryActivated)
            {
                client.TrackTrace(message, level);
                Flush();
            }
        }

        public static void TrackException(ExceptionTelemetry ex)
        {
            if (telemetryActivated)
            {
                client.TrackException(ex);
                Flush();
            }
        }

        public static void TrackException(Exception ex)
        {
            if (telemetryActivated)
            {
                client.TrackException(ex);
                Flush();
            }
        }

        /// <summary>
        /// The properties are attached to the exception record; the metrics argument is passed as
        /// null.
        /// </summary>
        public static void TrackException(Exception ex, IDictionary<string, string> properties)
        {
            if (telemetryActivated)
            {
                client.TrackException(ex, properties, null);
                Flush();
            }
        }

        static void Flush()
        {
            try
            {
                // Flushing on a thread-pool task keeps the caller from blocking on the network
                // send; the task is not awaited.
                Task.Run(() =>
                {
                    client.Flush();
                });
            }
            catch (Exception)
            {
                // Hushed, telemetry is unimportant
                telemetryActivated = false;
            }
        }
    }
}
