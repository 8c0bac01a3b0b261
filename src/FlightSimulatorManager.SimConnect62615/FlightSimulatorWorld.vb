' Tracks one simulator session through an IConnector and turns changes between successive readings
' into events. The constructor connects and requests data. After StartTimer, a repeating read
' timer compares ground/air state, altitude, stall warning, movement and aircraft name with the
' values kept from earlier ticks. Take-off and landing each open a one-shot window timer, and the
' flags takeOffBegin and landingBegin decide what a ground/air change means; the read tick sets
' them, and expiry or interruption clears them. A separate repeating timer looks up the country
' for the current position through ILookupCountry. Most read-only properties parse a fresh value
' out of fsm.CurrentFlightData on each access.
Imports FlightSimulatorManager.Services
Imports FlightSimulatorManager.Services.Helpers
Imports System.Timers

Public Class FlightSimulatorWorld
    Implements IManager

    ''' <summary>
    ''' Created in the constructor; every read, send and connection check goes through it.
    ''' </summary>
    Private fsm As IConnector
    ''' <summary>
    ''' Keyed by the Constants timer names; InitTimers must have filled it before StartTimer,
    ''' StopTimer or any Timer* property indexes into it.
    ''' </summary>
    Private timers As Dictionary(Of String, Timer)
    ''' <summary>
    ''' Ground state seen on the previous read tick. It starts True, so a session that is already
    ''' airborne on its first tick raises TakeOffStart.
    ''' </summary>
    Private oldStateSimOnGround As Boolean = True
    ''' <summary>
    ''' True while a take-off window runs. TakeOffStart sets it; the window's expiry or a touchdown
    ''' inside the window clears it.
    ''' </summary>
    Private takeOffBegin As Boolean = False
    ''' <summary>
    ''' True while a landing window runs. LandingStart sets it; the window's expiry or a lift-off
    ''' inside the window clears it.
    ''' </summary>
    Private landingBegin As Boolean = False
    ''' <summary>
    ''' Latched when Altitude enters the narrow band around AdviceAltitude, so AdviceAltitudeReached
    ''' fires once per entry rather than on every tick.
    ''' </summary>
    Private altitudeReached As Boolean = False
    ''' <summary>
    ''' Half-width of the band that arms altitudeReached, in the same units as Altitude. With the
    ''' default advice of 400 it gives 385 to 415, exclusive.
    ''' </summary>
    Private internalAltitudeTolerance As Double = 15
    ''' <summary>
    ''' Nothing until the first position tick, which only records a name; CountryChanged needs a
    ''' previous non-empty name to compare against.
    ''' </summary>
    Private oldCountryName As String
    ''' <summary>
    ''' Stall warning value from the previous read tick, passed as the old value in
    ''' StallWarningChanged.
    ''' </summary>
    Private oldStallStatus As Boolean = False
    Private lookupCountryService As ILookupCountry
    ''' <summary>
    ''' Backing value for InMovement; only the read tick changes it.
    ''' </summary>
    Private oldMovementState As Boolean = False
    ''' <summary>
    ''' Nothing until the first read tick stores a name, so the first aircraft seen never raises
    ''' AircraftChanged.
    ''' </summary>
    Private oldAircraftName As String
    Private mAdviceAltitude As Double
    Private mAdviceAltitudeTolerance As Double

    ''' <summary>
    ''' Order matters here. The handler is attached before Connect so that a disconnect raised by
    ''' the connector is forwarded. InitDataRequest registers the data request before RequestData
    ''' asks for it. The timers are created disabled, so no events fire until StartTimer.
    ''' </summary>
    Public Sub New()
        fsm = New FlightSimulatorConnector
        AddHandler fsm.Disconnected, AddressOf IConnector_Disconnected
        fsm.Connect()
        fsm.InitDataRequest()
        fsm.RequestData()

        InitTimers()

        ' Defaults: the advisory is armed strictly between 385 and 415. It is released once
        ' Altitude leaves the range from 300 to 500, exclusive.
        AdviceAltitude = 400
        AdviceAltitudeTolerance = 100

        lookupCountryService = New GoogleMapLookupContry
    End Sub

    ''' <summary>
    ''' Builds four timers with intervals in milliseconds. Read data repeats every 1 s and position
    ''' repeats every 30 s. Take-off and landing are 30 s one-shot windows that only the read tick
    ''' starts.
    ''' </summary>
    Public Sub InitTimers()
        timers = New Dictionary(Of String, Timer)
        timers.Add(Constants.READ_DATA_TIMER, New Timer(1000))
        timers(Constants.READ_DATA_TIMER).AutoReset = True
        timers(Constants.READ_DATA_TIMER).Enabled = False
        AddHandler timers(Constants.READ_DATA_TIMER).Elapsed, AddressOf readDataTimer_Elapsed

        timers.Add(Constants.POSITION_TIMER, New Timer(30000))
        timers(Constants.POSITION_TIMER).AutoReset = True
        timers(Constants.POSITION_TIMER).Enabled = False
        AddHandler timers(Constants.POSITION_TIMER).Elapsed, AddressOf aircraftPositionTimer_Elapsed

        timers.Add(Constants.TAKEOFF_TIMER, New Timer(30000))
        ' AutoReset False makes each take-off window fire its Finish event once; Start on the next
        ' take-off opens a new window.
        timers(Constants.TAKEOFF_TIMER).AutoReset = False
        timers(Constants.TAKEOFF_TIMER).Enabled = False
        AddHandler timers(Constants.TAKEOFF_TIMER).Elapsed, AddressOf takeOffTimer_Elapsed

        timers.Add(Constants.LANDING_TIMER, New Timer(30000))
        timers(Constants.LANDING_TIMER).AutoReset = False
        timers(Constants.LANDING_TIMER).Enabled = False
        AddHandler timers(Constants.LANDING_TIMER).Elapsed, AddressOf landingTimer_Elapsed
    End Sub

    ''' <summary>
    ''' RequestData is not issued here; the read timer issues it on each tick.
    ''' </summary>
    Public Sub Connect() Implements IManager.Connect
        ' A new connection needs its data request registered again.
        fsm.Connect()
        fsm.InitDataRequest()
    End Sub

    Public Sub Disconnect() Implements IManager.Disconnect
        fsm.Disconnect()
    End Sub

    ''' <summary>
    ''' The take-off and landing windows are left alone here; they start only from the read tick
    ''' when a ground/air change is seen.
    ''' </summary>
    Public Sub StartTimer() Implements IManager.StartTimer
        timers(Constants.READ_DATA_TIMER).Enabled = True
        timers(Constants.POSITION_TIMER).Enabled = True
    End Sub

    ''' <summary>
    ''' An open take-off or landing window is not stopped here, so it still elapses and raises its
    ''' Finish event.
    ''' </summary>
    Public Sub StopTimer() Implements IManager.StopTimer
        timers(Constants.READ_DATA_TIMER).Enabled = False
        timers(Constants.POSITION_TIMER).Enabled = False
    End Sub

    Public Sub SetAircraftPosition(Latitude As Double, Longitude As Double, Heading As Double) Implements IManager.SetAircraftPosition
        ' The short overload passes 0 for both altitude and airspeed.
        SetAircraftPosition(Latitude, Longitude, Heading, 0, 0)
    End Sub

    Public Sub SetAircraftPosition(Latitude As Double, Longitude As Double, Heading As Double, Altitude As Double, Airspeed As UInteger) Implements IManager.SetAircraftPosition
        ' While the connector reports no connection, the call is dropped without error.
        ' SetDateTime and SendMessage behave the same way.
        If fsm.Connected Then
            ' The connector takes altitude first, then latitude, longitude, heading and airspeed,
            ' which is a different order from this method's parameters.
            fsm.SetAircraftPosition(Altitude, Latitude, Longitude, Heading, Airspeed)
        End If
    End Sub

    Public Sub SetDateTime(datetime As DateTime) Implements IManager.SetDateTime
        If fsm.Connected Then
            fsm.SetDateTime(datetime)
        End If
    End Sub

    Public Sub SendMessage(Message As String, Duration As Double) Implements IManager.SendMessage
        If fsm.Connected Then
            fsm.SendMessage(Message, Duration)
        End If
    End Sub

    ''' <summary>
    ''' Runs on every read tick. After the data request, it compares current values with the state
    ''' kept from earlier ticks and raises an event for each change. NewDataAvailable always comes
    ''' last.
    ''' </summary>
    Private Sub readDataTimer_Elapsed(sender As Object, e As ElapsedEventArgs)

        ' The read timer keeps running while disconnected, so Disconnected is raised on every tick
        ' until StopTimer is called or the connection returns.
        If Not fsm.Connected Then
            RaiseEvent Disconnected(Me, New EventArgs)
            Exit Sub
        End If

        ' Every property read below takes its value from fsm.CurrentFlightData.
        fsm.RequestData()

        ' Four ground/air cases follow. Each needs the current ground state to differ from
        ' oldStateSimOnGround, and the first two are split by landingBegin while the last two are
        ' split by takeOffBegin. At most one of them fires per tick. Here, leaving the ground with
        ' no landing window open starts a take-off window.
        If Not IsAircraftOnGround And oldStateSimOnGround And Not landingBegin Then
            oldStateSimOnGround = False
            timers(Constants.TAKEOFF_TIMER).Start()
            takeOffBegin = True

            RaiseEvent TakeOffStart(Me, New TakeOffEventArgs(Latitude, Longitude, AircraftName))
        End If

        ' Touching down while the take-off window is still open cancels it. Stopping the one-shot
        ' timer keeps TakeOffFinish from firing.
        If IsAircraftOnGround And Not oldStateSimOnGround And takeOffBegin Then
            oldStateSimOnGround = True
            timers(Constants.TAKEOFF_TIMER).Stop()
            takeOffBegin = False

            RaiseEvent TakeOffInterrupted(Me, New TakeOffEventArgs(Latitude, Longitude, AircraftName))
        End If

        ' Touching down with no take-off window open starts a landing window. This also covers the
        ' case where a take-off window has already expired and cleared takeOffBegin.
        If IsAircraftOnGround And Not oldStateSimOnGround And Not takeOffBegin Then
            oldStateSimOnGround = True
            timers(Constants.LANDING_TIMER).Start()
            landingBegin = True

            RaiseEvent LandingStart(Me, New LandingEventArgs(Latitude, Longitude))
        End If

        ' Lifting off again inside the landing window cancels it. oldStateSimOnGround becomes
        ' False, so the next tick does not also report TakeOffStart.
        If Not IsAircraftOnGround And oldStateSimOnGround And landingBegin Then
            oldStateSimOnGround = False
            timers(Constants.LANDING_TIMER).Stop()
            landingBegin = False

            RaiseEvent LandingInterrupted(Me, New LandingEventArgs(Latitude, Longitude))
        End If

        ' Arms the advisory on entering the narrow band. With advice 400, an altitude of 400.5
        ' lies between 385 and 415, so the event fires and altitudeReached latches.
        If Not altitudeReached Then
            Dim altitudeMin As Double = AdviceAltitude - internalAltitudeTolerance
            Dim altitudeMax As Double = AdviceAltitude + internalAltitudeTolerance

            If Altitude > altitudeMin And Altitude < altitudeMax Then
                altitudeReached = True

                RaiseEvent AdviceAltitudeReached(Me, New AltitudeEventArgs(Latitude, Longitude))
            End If
        End If

        ' The advisory is released only outside the wider user band, which gives hysteresis. With
        ' advice 400 and tolerance 100, an altitude of 480 keeps the latch and 500 releases it.
        ' The event fires once per entry only if AdviceAltitudeTolerance is at least 15; a
        ' narrower band would release the latch on the same tick that armed it.
        If altitudeReached Then
            Dim UseraltitudeMin As Double = AdviceAltitude - AdviceAltitudeTolerance
            Dim UseraltitudeMax As Double = AdviceAltitude + AdviceAltitudeTolerance

            If Not (Altitude > UseraltitudeMin And Altitude < UseraltitudeMax) Then
                altitudeReached = False
            End If
        End If

        ' The event carries the previous and the new value, and oldStallStatus is updated only
        ' after it is raised.
        If StallWarning <> oldStallStatus Then
            RaiseEvent StallWarningChanged(Me, New StallWarningEventArgs(Latitude, Longitude, oldStallStatus, StallWarning))
            oldStallStatus = StallWarning
        End If

        ' A ground velocity of 1 or less counts as stopped, and anything above 1 counts as moving.
        ' oldMovementState is set before the event, so the InMovement value passed in the args is
        ' already the new state.
        If InMovement Then
            If GroundVelocity <= 1 Then
                oldMovementState = False
                RaiseEvent MovementChanged(Me, New MovementChangedEventArgs(Latitude, Longitude, InMovement))
            End If
        Else
            If GroundVelocity > 1 Then
                oldMovementState = True
                RaiseEvent MovementChanged(Me, New MovementChangedEventArgs(Latitude, Longitude, InMovement))
            End If
        End If

        ' A comparison with Nothing treats it as an empty string, so the first tick stores the
        ' name without raising AircraftChanged. Later name changes raise the event and store the
        ' new name.
        If AircraftName <> oldAircraftName Then
            If Not String.IsNullOrEmpty(oldAircraftName) Then
                RaiseEvent AircraftChanged(Me, New EventArgs)
            End If
            oldAircraftName = AircraftName
        End If

        RaiseEvent NewDataAvailable(Me, New DataAvailableEventArgs(Latitude, Longitude))
    End Sub

    ''' <summary>
    ''' The args are built from the position at expiry. The window is left closed, so a later
    ''' touchdown counts as LandingStart instead of TakeOffInterrupted.
    ''' </summary>
    Private Sub takeOffTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Dim args = New TakeOffEventArgs(Latitude, Longitude, AircraftName)
        takeOffBegin = False
        RaiseEvent TakeOffFinish(Me, args)
    End Sub

    ''' <summary>
    ''' The window is left closed, so the next lift-off counts as TakeOffStart instead of
    ''' LandingInterrupted.
    ''' </summary>
    Private Sub landingTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Dim args = New LandingEventArgs(Latitude, Longitude)
        landingBegin = False
        RaiseEvent LandingFinish(Me, args)
    End Sub

    ''' <summary>
    ''' Each read of Country performs a new lookup for the current latitude and longitude, so one
    ''' tick can query the service up to three times.
    ''' </summary>
    Private Sub aircraftPositionTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Dim args As New AircraftPositionEventArgs(Latitude, Longitude)
        If Not String.IsNullOrEmpty(oldCountryName) Then
            If Not oldCountryName = Country Then
                Dim iea As New CountryChangedEventArgs(Latitude, Longitude, oldCountryName, Country)
                RaiseEvent CountryChanged(Me, iea)
            End If
        End If
        ' The name is stored even when the lookup returns an empty name, and the next tick then
        ' skips the comparison.
        oldCountryName = Country
        RaiseEvent NewAircraftPositionAvailable(Me, args)
    End Sub

    ''' <summary>
    ''' The connector's own sender and args are passed through unchanged.
    ''' </summary>
    Private Sub IConnector_Disconnected(sender As Object, e As EventArgs)
        RaiseEvent Disconnected(sender, e)
    End Sub

    ''' <summary>
    ''' The interval is in milliseconds, as with every System.Timers.Timer Interval; the default is
    ''' 30000.
    ''' </summary>
    Public Property TimerAircraftPosition As Double Implements IManager.TimerAircraftPosition
        Get
            Return timers(Constants.POSITION_TIMER).Interval
        End Get
        Set(value As Double)
            timers(Constants.POSITION_TIMER).Interval = value
        End Set
    End Property

    Public Property TimerTakeOff As Double Implements IManager.TimerTakeOff
        Get
            Return timers(Constants.TAKEOFF_TIMER).Interval
        End Get
        Set(value As Double)
            ' This length takes effect the next time a take-off window opens. It also restarts
            ' a window that is already running. A one-shot timer that has elapsed starts again
            ' when its Interval is set, so a closed window is started and stopped once first.
            If Not timers(Constants.TAKEOFF_TIMER).Enabled Then
                timers(Constants.TAKEOFF_TIMER).Start()
                timers(Constants.TAKEOFF_TIMER).Stop()
            End If
            timers(Constants.TAKEOFF_TIMER).Interval = value
        End Set
    End Property

    Public Property TimerLanding As Double Implements IManager.TimerLanding
        Get
            Return timers(Constants.LANDING_TIMER).Interval
        End Get
        Set(value As Double)
            ' As for TAKEOFF, a closed landing window is released before the new length is set.
            If Not timers(Constants.LANDING_TIMER).Enabled Then
                timers(Constants.LANDING_TIMER).Start()
                timers(Constants.LANDING_TIMER).Stop()
            End If
            timers(Constants.LANDING_TIMER).Interval = value
        End Set
    End Property

    ''' <summary>
    ''' The interval is in milliseconds; the default is 1000.
    ''' </summary>
    Public Property TimerReadData As Double Implements IManager.TimerReadData
        Get
            Return timers(Constants.READ_DATA_TIMER).Interval
        End Get
        Set(value As Double)
            timers(Constants.READ_DATA_TIMER).Interval = value
        End Set
    End Property

    ''' <summary>
    ''' These events are raised from the Elapsed handlers of System.Timers.Timer, which run on
    ''' thread-pool threads rather than on the thread that created this object.
    ''' </summary>
    Public Event TakeOffFinish As TakeOffFinishEventHandler Implements IManager.TakeOffFinish
    Public Event TakeOffStart As TakeOffStartEventHandler Implements IManager.TakeOffStart
    Public Event TakeOffInterrupted As TakeOffInterruptedEventHandler Implements IManager.TakeOffInterrupted
    Public Event LandingFinish As AfterLandingEventHandler Implements IManager.LandingFinish
    Public Event LandingStart As BeforeLandingEventHandler Implements IManager.LandingStart
    Public Event LandingInterrupted As GoAroundEventHandler Implements IManager.LandingInterrupted
    Public Event AdviceAltitudeReached As AdviceAltitudeReachedEventHandler Implements IManager.AdviceAltitudeReached
    Public Event NewDataAvailable As NewDataAvailableEventHandler Implements IManager.NewDataAvailable
    Public Event NewAircraftPositionAvailable As AircraftRelocatedEventHandler Implements IManager.NewAircraftPositionAvailable
    Public Event CountryChanged As CountryChangedEventHandler Implements IManager.CountryChanged
    Public Event StallWarningChanged As StallWarningEventHandler Implements IManager.StallWarningChanged
    Public Event MovementChanged As MovementChangedEventHandler Implements IManager.MovementChanged
    Public Event AircraftChanged As EventHandler Implements IManager.AircraftChanged
    Public Event Disconnected As EventHandler Implements IManager.Disconnected

    ''' <summary>
    ''' The Boolean properties parse the connector value's text with Boolean.Parse, which accepts
    ''' only "True" or "False" in any letter case.
    ''' </summary>
    Public ReadOnly Property IsGearRetractable As Boolean Implements IManager.IsGearRetractable
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("IsGearRetractable").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property AmbientInCloud As Boolean Implements IManager.AmbientInCloud
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("AmbientInCloud").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property EngineType As Integer Implements IManager.EngineType
        Get
            Return Integer.Parse(fsm.CurrentFlightData("EngineType").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property [TimeOfDay] As Integer Implements IManager.TimeOfDay
        Get
            Return Integer.Parse(fsm.CurrentFlightData("TimeOfDay").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Returns the state kept by the read tick, not a fresh reading, so it lags by up to one read
    ''' interval.
    ''' </summary>
    Public ReadOnly Property InMovement As Boolean Implements IManager.InMovement
        Get
            Return oldMovementState
        End Get
    End Property

    ''' <summary>
    ''' Changing the advice does not clear altitudeReached; the next read tick re-checks the latch
    ''' against the new user band.
    ''' </summary>
    Public Property AdviceAltitude As Double Implements IManager.AdviceAltitude
        Get
            Return mAdviceAltitude
        End Get
        Set(value As Double)
            mAdviceAltitude = value
        End Set
    End Property

    Public Property AdviceAltitudeTolerance As Double Implements IManager.AdviceAltitudeTolerance
        Get
            Return mAdviceAltitudeTolerance
        End Get
        Set(value As Double)
            mAdviceAltitudeTolerance = value
        End Set
    End Property

    ''' <summary>
    ''' Cuts the name one character before "Paint" to drop the separator as well; for example,
    ''' "Cessna 172 Paint2" becomes "Cessna 172".
    ''' </summary>
    Public ReadOnly Property AircraftName As String Implements IManager.AircraftName
        Get
            Dim model As String = fsm.CurrentFlightData("AircraftName").Value.ToString()

            If model.Contains("Paint") Then model = model.Substring(0, model.IndexOf("Paint") - 1)
            Return model
        End Get
    End Property

    Public ReadOnly Property Latitude As Double Implements IManager.Latitude
        Get
            Return Double.Parse(fsm.CurrentFlightData("Latitude").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property Longitude As Double Implements IManager.Longitude
        Get
            Return Double.Parse(fsm.CurrentFlightData("Longitude").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property Altitude As Double Implements IManager.Altitude
        Get
            Return Double.Parse(fsm.CurrentFlightData("Altitude").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property SurfaceType As Integer Implements IManager.SurfaceType
        Get
            Return Integer.Parse(fsm.CurrentFlightData("SurfaceType").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property GroundVelocity As Double Implements IManager.GroundVelocity
        Get
            Return Double.Parse(fsm.CurrentFlightData("GroundVelocity").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property AltitudeAboveGround As Double Implements IManager.AltitudeAboveGround
        Get
            Return Double.Parse(fsm.CurrentFlightData("AltitudeAboveGround").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Reads the "SimOnGround" key; the read tick bases all take-off and landing transitions on
    ''' this property.
    ''' </summary>
    Public ReadOnly Property IsAircraftOnGround As Boolean Implements IManager.IsAircraftOnGround
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("SimOnGround").Value.ToString)
        End Get
    End Property

    ''' <summary>
    ''' The raw value is multiplied by 60; for example, 5 becomes 300.
    ''' </summary>
    Public ReadOnly Property VerticalSpeed As Double Implements IManager.VerticalSpeed
        Get
            Return Double.Parse(CDbl(fsm.CurrentFlightData("VerticalSpeed").Value.ToString()) * 60)
        End Get
    End Property

    Public ReadOnly Property FlapsPercent As Double Implements IManager.FlapsPercent
        Get
            Return Double.Parse(fsm.CurrentFlightData("FlapsPercent").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property AirspeedTrue As Double Implements IManager.AirspeedTrue
        Get
            Return Double.Parse(fsm.CurrentFlightData("AirspeedTrue").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property AirspeedIndicated As Double Implements IManager.AirspeedIndicated
        Get
            Return Double.Parse(fsm.CurrentFlightData("AirspeedIndicated").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property Heading As Double Implements IManager.Heading
        Get
            Return Double.Parse(fsm.CurrentFlightData("Heading").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property Banking As Double Implements IManager.Banking
        Get
            Return Double.Parse(fsm.CurrentFlightData("PlaneBankDegrees").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property RpmEngine1 As Double Implements IManager.RpmEngine1
        Get
            Return Double.Parse(fsm.CurrentFlightData("RpmEngine1").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property RpmEngine2 As Double Implements IManager.RpmEngine2
        Get
            Return Double.Parse(fsm.CurrentFlightData("RpmEngine2").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property RpmEngine3 As Double Implements IManager.RpmEngine3
        Get
            Return Double.Parse(fsm.CurrentFlightData("RpmEngine3").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property RpmEngine4 As Double Implements IManager.RpmEngine4
        Get
            Return Double.Parse(fsm.CurrentFlightData("RpmEngine4").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property FuelTotalQuantityWeight As Double Implements IManager.FuelTotalQuantityWeight
        Get
            ' The raw value is multiplied by Constants.POUNDS_TO_KG; TotalWeight below uses the
            ' same conversion.
            Dim value As Double = Double.Parse(fsm.CurrentFlightData("FuelTotalQuantityWeight").Value)
            value = value * Constants.POUNDS_TO_KG
            Return value.ToString()
        End Get
    End Property

    Public ReadOnly Property TotalWeight As Double Implements IManager.TotalWeight
        Get
            Dim value As Double = Double.Parse(fsm.CurrentFlightData("TotalWeight").Value)
            value = value * Constants.POUNDS_TO_KG
            Return value.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The fuel flow values are passed through with no unit conversion.
    ''' </summary>
    Public ReadOnly Property EngineFuelFlow1 As Double Implements IManager.EngineFuelFlow1
        Get
            Return Double.Parse(fsm.CurrentFlightData("EngineFuelFlow1").Value).ToString()
        End Get
    End Property

    Public ReadOnly Property EngineFuelFlow2 As Double Implements IManager.EngineFuelFlow2
        Get
            Return Double.Parse(fsm.CurrentFlightData("EngineFuelFlow2").Value).ToString()
        End Get
    End Property

    Public ReadOnly Property EngineFuelFlow3 As Double Implements IManager.EngineFuelFlow3
        Get
            Return Double.Parse(fsm.CurrentFlightData("EngineFuelFlow3").Value).ToString()
        End Get
    End Property

    Public ReadOnly Property EngineFuelFlow4 As Double Implements IManager.EngineFuelFlow4
        Get
            Return Double.Parse(fsm.CurrentFlightData("EngineFuelFlow4").Value).ToString()
        End Get
    End Property

    ''' <summary>
    ''' Every light property tests its own mask against the same "LightOnStates" word. A property
    ''' returns True only when all bits of its mask are set.
    ''' </summary>
    Public ReadOnly Property LightNavigationOn As Boolean Implements IManager.LightNavigationOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_NAVIGATION_MASK) = Constants.LIGHT_NAVIGATION_MASK
        End Get
    End Property

    Public ReadOnly Property LightBeaconOn As Boolean Implements IManager.LightBeaconOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_BEACON_MASK) = Constants.LIGHT_BEACON_MASK
        End Get
    End Property

    Public ReadOnly Property LightLandingOn As Boolean Implements IManager.LightLandingOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_LANDING_MASK) = Constants.LIGHT_LANDING_MASK
        End Get
    End Property

    Public ReadOnly Property LightTaxiOn As Boolean Implements IManager.LightTaxiOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_TAXI_MASK) = Constants.LIGHT_TAXI_MASK
        End Get
    End Property

    Public ReadOnly Property LightStrobeOn As Boolean Implements IManager.LightStrobeOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_STROBE_MASK) = Constants.LIGHT_STROBE_MASK
        End Get
    End Property

    Public ReadOnly Property LightPanelOn As Boolean Implements IManager.LightPanelOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_PANEL_MASK) = Constants.LIGHT_PANEL_MASK
        End Get
    End Property

    Public ReadOnly Property LightRecognitionOn As Boolean Implements IManager.LightRecognitionOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_RECOGNITION_MASK) = Constants.LIGHT_RECOGNITION_MASK
        End Get
    End Property

    Public ReadOnly Property LightWingOn As Boolean Implements IManager.LightWingOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_WING_MASK) = Constants.LIGHT_WING_MASK
        End Get
    End Property

    Public ReadOnly Property LightLogoOn As Boolean Implements IManager.LightLogoOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_LOGO_MASK) = Constants.LIGHT_LOGO_MASK
        End Get
    End Property

    Public ReadOnly Property LightCabinOn As Boolean Implements IManager.LightCabinOn
        Get
            Return (CInt(fsm.CurrentFlightData("LightOnStates").Value) And Constants.LIGHT_CABIN_MASK) = Constants.LIGHT_CABIN_MASK
        End Get
    End Property

    Public ReadOnly Property KohlsmanSettingHg As Double Implements IManager.KohlsmanSettingHg
        Get
            Return Double.Parse(fsm.CurrentFlightData("KohlsmanSettingHg").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property SimulationRate As Double Implements IManager.SimulationRate
        Get
            Return Double.Parse(fsm.CurrentFlightData("SimulationRate").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Always returns the fixed name "FSX".
    ''' </summary>
    Public ReadOnly Property Simulator As String Implements IManager.Simulator
        Get
            Return "FSX"
        End Get
    End Property

    Public ReadOnly Property GeneralEngineThrottleLeverPosition1 As Double Implements IManager.GeneralEngineThrottleLeverPosition1
        Get
            Return Double.Parse(fsm.CurrentFlightData("GeneralEngineThrottleLeverPosition1").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property GeneralEngineThrottleLeverPosition2 As Double Implements IManager.GeneralEngineThrottleLeverPosition2
        Get
            Return Double.Parse(fsm.CurrentFlightData("GeneralEngineThrottleLeverPosition2").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property GeneralEngineThrottleLeverPosition3 As Double Implements IManager.GeneralEngineThrottleLeverPosition3
        Get
            Return Double.Parse(fsm.CurrentFlightData("GeneralEngineThrottleLeverPosition3").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property GeneralEngineThrottleLeverPosition4 As Double Implements IManager.GeneralEngineThrottleLeverPosition4
        Get
            Return Double.Parse(fsm.CurrentFlightData("GeneralEngineThrottleLeverPosition4").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property GearExtendedPercent As Double Implements IManager.GearExtendedPercent
        Get
            ' The raw value is multiplied by 10000.
            Return CDbl(fsm.CurrentFlightData("GearExtendedPercent").Value.ToString()) * 10000
        End Get
    End Property

    Public ReadOnly Property AutopilotMaster As Boolean Implements IManager.AutopilotMaster
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("AutopilotMaster").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property OverspeedWarning As Boolean Implements IManager.OverspeedWarning
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("OverspeedWarning").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property IsSlewActive As Boolean Implements IManager.IsSlewActive
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("IsSlewActive").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' The raw value is multiplied by 100; for example, 0.75 becomes 75. CanopyOpen below uses the
    ''' same scaling.
    ''' </summary>
    Public ReadOnly Property Realism As Double Implements IManager.Realism
        Get
            Return CDbl(fsm.CurrentFlightData("Realism").Value.ToString()) * 100
        End Get
    End Property

    Public ReadOnly Property UnlimitedFuel As Boolean Implements IManager.UnlimitedFuel
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("UnlimitedFuel").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property CanopyOpen As Double Implements IManager.CanopyOpen
        Get
            Return CDbl(fsm.CurrentFlightData("CanopyOpen").Value.ToString()) * 100
        End Get
    End Property

    Public ReadOnly Property RealismCrashDetection As Boolean Implements IManager.RealismCrashDetection
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("RealismCrashDetection").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property RealismCrashWithOthers As Boolean Implements IManager.RealismCrashWithOthers
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("RealismCrashWithOthers").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property LocalTime As Integer Implements IManager.LocalTime
        Get
            Return Integer.Parse(fsm.CurrentFlightData("LocalTime").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public ReadOnly Property GpsApproachAirportID As String Implements IManager.GpsApproachAirportID
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean Implements IManager.IsConnected
        Get
            Return fsm.Connected
        End Get
    End Property

    ''' <summary>
    ''' Read twice per read tick, once in the comparison and once in the event args.
    ''' </summary>
    Public ReadOnly Property StallWarning As Boolean Implements IManager.StallWarning
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("StallWarning").Value.ToString())
        End Get
    End Property

    Public ReadOnly Property BrakeParking As Boolean Implements IManager.BrakeParking
        Get
            Return Boolean.Parse(fsm.CurrentFlightData("BrakeParkingIndicator").Value.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Each access calls the lookup service again for the current latitude and longitude; City and
    ''' Province below work the same way.
    ''' </summary>
    Public ReadOnly Property Country As String Implements IManager.Country
        Get
            Dim geoinfo As GeographicalInformation = lookupCountryService.GetGeographicalInformation(Latitude, Longitude)
            Return geoinfo.Country
        End Get
    End Property

    Public ReadOnly Property City As String Implements IManager.City
        Get
            Dim geoinfo As GeographicalInformation = lookupCountryService.GetGeographicalInformation(Latitude, Longitude)
            Return geoinfo.City
        End Get
    End Property

    Public ReadOnly Property Province As String Implements IManager.Province
        Get
            Dim geoinfo As GeographicalInformation = lookupCountryService.GetGeographicalInformation(Latitude, Longitude)
            Return geoinfo.Province
        End Get
    End Property
End Class
