/*
 * Gives a plugin class its position; PluginEngine copies Value into PluginMetadata.Order for
 * sorting.
 */
using System;

namespace ZalsaZa.PluginInterface {

    public class OrderAttribute : Attribute {

        public OrderAttribute(int value) {
            Value = value;
        }

        public int Value { get; private set; }
    }

}
