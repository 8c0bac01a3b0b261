/*
 * Checks the plugin events. EventBroker passes source, info and parameter to subscribers of its
 * static event. PluginEvent lets handlers add files to the list the caller passed in. Handlers are
 * removed in finally because static events outlive the test.
 */
using System.Collections.Generic;
using ZalsaZa.PluginInterface;
using Xunit;

namespace JalsaNix.Tests
{
    public class PluginInterfaceTests
    {
        [Fact]
        public void EventBrokerHandsSourceInfoAndParameterToSubscribers()
        {
            var received = new List<PluginEventArgs>();
            System.EventHandler<PluginEventArgs> handler = (s, e) => received.Add(e);
            EventBroker.PluginEventOccurred += handler;
            try
            {
                EventBroker.Fire("core", "started", 42);
                // Fire with only a source leaves Info null.
                EventBroker.Fire("plugin");
            }
            finally
            {
                EventBroker.PluginEventOccurred -= handler;
            }

            Assert.Equal(2, received.Count);
            Assert.Equal(new object[] { "core", "started", 42 }, new[] { received[0].Source, received[0].Info, received[0].Parameter });
            Assert.Equal("plugin", received[1].Source);
            Assert.Null(received[1].Info);
        }

        [Fact]
        public void FilesAddedByPluginsReachTheCallersList()
        {
            var files = new List<string> { "Log.csv" };
            System.EventHandler<FlightLogFileGeneratingEventArgs> handler = (s, e) => e.FilesInZip.Add("plugin.txt");
            PluginEvent.FlightLogFileGenerating += handler;
            try
            {
                // The assertion below needs FilesInZip to be the caller's own list, so the
                // handler's Add lands in files.
                PluginEvent.RaiseFlightLogFileGenerating(this, files);
            }
            finally
            {
                PluginEvent.FlightLogFileGenerating -= handler;
            }

            Assert.Equal(new[] { "Log.csv", "plugin.txt" }, files);
        }
    }
}
