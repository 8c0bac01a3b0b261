using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace JalsaNix.Tests
{
    /// <summary>
    /// Tests that run a simulator stand-in share the process-wide FLIGHTSIM_SCENARIO, so they run
    /// one at a time.
    /// </summary>
    [CollectionDefinition("Simulator", DisableParallelization = true)]
    public class SimulatorCollection
    {
    }

    /// <summary>
    /// A scenario file for the stand-ins, named by FLIGHTSIM_SCENARIO while it lives.
    /// </summary>
    internal sealed class SimulatorScenario : IDisposable
    {
        private readonly string path = Path.GetTempFileName();

        public SimulatorScenario(string header, IEnumerable<string> lines)
        {
            var all = new List<string> { header };
            all.AddRange(lines);
            File.WriteAllLines(path, all);
            Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", path);
        }

        public static IEnumerable<string> Repeat(string line, int count)
        {
            for (int i = 0; i < count; i++)
            {
                yield return line;
            }
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", null);
            File.Delete(path);
        }
    }
}
