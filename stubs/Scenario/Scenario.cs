// Part of the simulator stand-ins (no real library): a running simulator is the scenario file named by
// the environment variable FLIGHTSIM_SCENARIO. It is ';'-separated: the first line names the values
// (the captions the backends use), then one line per data request, in the simulator's own units.
// Writes from the project change the state; past the last line the state stays as it is.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

internal sealed class Scenario
{
    private readonly string[] names;
    private readonly List<string[]> rows;
    private int next;
    private readonly Dictionary<string, string> state = new Dictionary<string, string>();

    private Scenario(List<string> lines)
    {
        names = lines[0].Split(';').Select(n => n.Trim()).ToArray();
        rows = lines.Skip(1).Select(l => l.Split(';')).ToList();
    }

    /// <summary>
    /// Whether a simulator runs: FLIGHTSIM_SCENARIO names a file that exists.
    /// </summary>
    public static bool Running
    {
        get
        {
            var path = Environment.GetEnvironmentVariable("FLIGHTSIM_SCENARIO");
            return !string.IsNullOrEmpty(path) && File.Exists(path);
        }
    }

    /// <summary>
    /// The running simulator, or null when none runs (no file named, or the file is missing).
    /// </summary>
    public static Scenario Open()
    {
        if (!Running)
        {
            return null;
        }
        return new Scenario(File.ReadAllLines(Environment.GetEnvironmentVariable("FLIGHTSIM_SCENARIO")).Where(l => l.Trim().Length > 0).ToList());
    }

    /// <summary>
    /// Applies the next line to the state; false when every line has been served already.
    /// </summary>
    public bool Advance()
    {
        lock (state)
        {
            if (next >= rows.Count)
            {
                return false;
            }
            var row = rows[next++];
            for (int i = 0; i < names.Length && i < row.Length; i++)
            {
                state[names[i]] = row[i].Trim();
            }
            return true;
        }
    }

    public string GetText(string name)
    {
        lock (state)
        {
            string value;
            return state.TryGetValue(name, out value) ? value : null;
        }
    }

    /// <summary>
    /// A number, or 1/0 for True/False; a missing or unreadable value is 0.
    /// </summary>
    public double GetNumber(string name)
    {
        var text = GetText(name);
        bool flag;
        double number;
        if (bool.TryParse(text, out flag))
        {
            return flag ? 1 : 0;
        }
        return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number) ? number : 0;
    }

    public void Set(string name, object value)
    {
        lock (state)
        {
            state[name] = Convert.ToString(value, CultureInfo.InvariantCulture);
        }
    }
}
