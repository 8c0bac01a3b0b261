namespace FlightSimulatorManager.Services
{
    //Your plane location is sended
    public delegate void AircraftRelocatedEventHandler(object sender, AircraftPositionEventArgs e);

    //Use your plane to know when an advice altitude is reached (optionnally you can set FSManager
    //with the drift).
    public delegate void AdviceAltitudeReachedEventHandler(object sender, AltitudeEventArgs e);

    //Your aircraft is before a landing
    public delegate void BeforeLandingEventHandler(object sender, LandingEventArgs e);

    //Your aircraft is after a landing (you get a true gforce)
    public delegate void AfterLandingEventHandler(object sender, LandingEventArgs e);

    //Your aircraft abort a landing
    public delegate void GoAroundEventHandler(object sender, LandingEventArgs e);

    //You enter in a new country
    public delegate void CountryChangedEventHandler(object sender, CountryChangedEventArgs e);

    //New data Available for the aircraft
    public delegate void NewDataAvailableEventHandler(object sender, DataAvailableEventArgs e);

    //The stall status changed
    public delegate void StallWarningEventHandler(object sender, StallWarningEventArgs e);

    //Your aircraft start to takeoff
    public delegate void TakeOffStartEventHandler(object sender, TakeOffEventArgs e);

    //Your aircraft is takeoff
    public delegate void TakeOffFinishEventHandler(object sender, TakeOffEventArgs e);

    //Your aircraft abort a takeoff
    public delegate void TakeOffInterruptedEventHandler(object sender, TakeOffEventArgs e);

    /// <summary>
    /// The args carry the new InMovement value and the position where the change was detected.
    /// </summary>
    public delegate void MovementChangedEventHandler(object sender, MovementChangedEventArgs e);
}
