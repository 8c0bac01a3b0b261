public static class Constants
{
    /// <summary>
    /// Constants for the timers
    /// </summary>
    public const string READ_DATA_TIMER = "READ_DATA";
    /// <summary>
    /// The timer names are string keys, so they must stay unique. Two timers sharing a name would
    /// collide.
    /// </summary>
    public const string TAKEOFF_TIMER = "TAKEOFF";
    public const string LANDING_TIMER = "LANDING";
    public const string POSITION_TIMER = "POSITION";

    /// <summary>
    /// Constants for unit conversion
    /// </summary>
    public const double POUNDS_TO_KG = 0.45359236001968384;
    /// <summary>
    /// Equals one sixth, the factor for fuel weighed at six pounds per gallon. For example, 60 lb ×
    /// 0.1667 ≈ 10 gal.
    /// </summary>
    public const double POUNDS_TO_GALLON = 0.1666666567325592;
    /// <summary>
    /// For example, 1013.25 mbar × 0.02953 ≈ 29.92 inHg.
    /// </summary>
    public const double MILLIBARS_TO_HG = 0.029530100524425507;
    
    /// <summary>
    /// Constants for Lights system (used on IsXXX method or process byte XXX)
    /// </summary>
    public const int LIGHT_NAVIGATION_MASK = 0x01;
    /// <summary>
    /// Each light mask is a distinct single bit. Test a light with (state &amp; MASK) != 0, and
    /// combine several with |.
    /// </summary>
    public const int LIGHT_BEACON_MASK = 0x02;
    public const int LIGHT_LANDING_MASK = 0x04;
    public const int LIGHT_TAXI_MASK = 0x08;
    public const int LIGHT_STROBE_MASK = 0x10;
    public const int LIGHT_PANEL_MASK = 0x20;
    public const int LIGHT_RECOGNITION_MASK = 0x40;
    public const int LIGHT_WING_MASK = 0x80;
    public const int LIGHT_LOGO_MASK = 0x100;
    public const int LIGHT_CABIN_MASK = 0x200;

}
