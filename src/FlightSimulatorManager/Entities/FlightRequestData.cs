namespace Entities
{
    /// <summary>
    ///     This class allow to define flight request data
    /// </summary>
    public class FlightRequestData : IFlightRequestData
    {
        private string _VariableName;
        private string _Caption;
        private string _MeasureUnit;
        private string _DataType;
        private object _value;

        /// <summary>
        ///     This property identify name of variable to wait for
        /// </summary>
        public string VariableName
        {
            get
            {
                return _VariableName;
            }
            set
            {
                _VariableName = value;
            }
        }

        /// <summary>
        ///     This property identify user caption of variable
        /// </summary>
        public string Caption
        {
            get
            {
                return _Caption;
            }
            set
            {
                _Caption = value;
            }
        }

        /// <summary>
        ///     This property identify measure unit of requested variable
        /// </summary>
        public string MeasureUnit
        {
            get
            {
                return _MeasureUnit;
            }
            set
            {
                _MeasureUnit = value;
            }
        }

        /// <summary>
        ///     This property identify datatype to manage for convesion of values coming from external environment
        /// </summary>
        public string DataType
        {
            get
            {
                return _DataType;
            }
            set
            {
                _DataType = value;
            }
        }

        /// <summary>
        ///     This property identify old and new value of variable
        /// </summary>
        public object Value
        {
            get
            {
                double dbl;
                // The getter only rewrites values whose text parses as a double under the current
                // culture; anything else, including null, is returned as stored.
                if (_value != null && double.TryParse(_value.ToString(), out dbl))
                {
                    //FIX un problema riscontrato su alcuni sistemi che prendono il separatore
                    //decimale se ci sono degli zero di troppo dopo il separatore
                    //il problema è nato con la x-plane, alt = 1000.00000, l'errore lo ha dato x-plane 
                    var valStr = _value.ToString();
                    // A dot is read as the decimal separator whatever the current culture, so
                    // "1000.00000" becomes 1000 and "1000.5" becomes 1000.5 on every system.
                    if (valStr.Contains("."))
                    {
                        dbl = double.Parse(valStr, System.Globalization.CultureInfo.InvariantCulture);
                        return dbl;
                    }
                }

                // Values without a dot come back unchanged, so callers may get either a double or
                // the original object.
                return _value;
            }
            set
            {
                // The raw value is kept; any conversion happens on each read, never on write.
                _value = value;
            }
        }

        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the FlightRequestData class.
        /// </summary>
        public FlightRequestData(string variableName, string caption, string measureUnit, string dataType)
        {
            VariableName = variableName;
            Caption = caption;
            MeasureUnit = measureUnit;
            DataType = dataType;
        }
        #endregion
    }
}
