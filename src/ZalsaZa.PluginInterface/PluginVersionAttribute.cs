using System;

namespace ZalsaZa.PluginInterface {

    /// <summary>
    /// Stored as free text; nothing checks the Major.Minor.Build.Revision format.
    /// </summary>
    public class PluginVersionAttribute : Attribute {

        public PluginVersionAttribute(string value) {
            Value = value;
        }

        public string Value { get; private set; }
    }

}
