Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports FlightSimulatorManager.Services

''' <summary>
''' The SimConnect world read through the SimConnect stand-in, which plays a scenario written here.
''' Its replies reach the world's window on this thread, so the tests pump its messages.
''' </summary>
Public Class FlightSimulatorWorldTests

    Private Const Header As String = "AircraftName;Latitude;Longitude;Altitude;SimOnGround;GroundVelocity;StallWarning;LightOnStates"

    ''' <summary>
    ''' Builds one scenario row in Header's column order, using the invariant culture so numbers
    ''' always use a dot; ground speed is 0 on the ground and 80 in the air, stall warning is always
    ''' False, and latitude and longitude are fixed. For example, Line(250, False) gives "Cessna 172
    ''' Paint1;45.5;9.2;250;False;80;False;0".
    ''' </summary>
    Private Shared Function Line(altitude As Double, onGround As Boolean, Optional name As String = "Cessna 172 Paint1", Optional lights As Integer = 0) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0};45.5;9.2;{1};{2};{3};False;{4}", name, altitude, onGround, If(onGround, 0, 80), lights)
    End Function

    Private Shared Function Repeat(text As String, count As Integer) As IEnumerable(Of String)
        Return Enumerable.Repeat(text, count)
    End Function

    ''' <summary>
    ''' Starts a world on the scenario and pumps its messages until the scenario ends.
    ''' </summary>
    Private Shared Function Fly(lines As IEnumerable(Of String), prepare As Action(Of FlightSimulatorWorld, List(Of String))) As List(Of String)
        ' The scenario path is handed over through FLIGHTSIM_SCENARIO, which is set before the
        ' world is created; the Finally clears it and deletes the file even when the run throws,
        ' so no later test reads this scenario.
        Dim scenario = Path.GetTempFileName()
        File.WriteAllLines(scenario, {Header}.Concat(lines))
        Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", scenario)
        Dim events As New List(Of String)
        Dim ended As Boolean = False
        Try
            Dim world As New FlightSimulatorWorld()
            ' Disconnected is what marks the scenario as run out, so it is the only condition Pump
            ' waits on here.
            AddHandler world.Disconnected, Sub(s, e) ended = True
            world.TimerReadData = 40
            ' The prepare callback runs after the read interval is set and before the timer
            ' starts, so it can attach handlers and set window lengths before any row is read.
            prepare(world, events)
            world.StartTimer()
            Pump(Function() ended)
            world.StopTimer()
            Thread.Sleep(100)
        Finally
            Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", Nothing)
            File.Delete(scenario)
        End Try
        Return events
    End Function

    ''' <summary>
    ''' Pumps the world's window messages until done says so, 20 seconds at most.
    ''' </summary>
    Private Shared Sub Pump(done As Func(Of Boolean))
        ' Application.DoEvents dispatches the window messages that carry the world's replies on
        ' this thread; the deadline keeps a run that never finishes from hanging, and Pump then
        ' just returns so the test's assertion fails instead.
        Dim deadline = DateTime.Now.AddSeconds(20)
        While Not done() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(5)
        End While
    End Sub

    Private Shared Sub Record(events As List(Of String), name As String)
        ' Handlers may add from more than one place at a time, so each add is taken under the
        ' list's lock.
        SyncLock events
            events.Add(name)
        End SyncLock
    End Sub

    <Fact>
    Public Sub TakeOffsLandingsAndGoAroundFollowTheGround()
        ' Trace: the first climb to 250 starts a take-off that is interrupted by the touchdown
        ' three rows later; the 600 climb starts one that finishes on its 20 window; the next
        ' touchdown starts a landing, the 300 rows interrupt it, and the final ground rows start
        ' and finish a landing.
        Dim lines = Repeat(Line(200, True), 3).Concat(Repeat(Line(250, False), 3)).Concat(Repeat(Line(200, True), 3)) _
            .Concat(Repeat(Line(600, False), 10)).Concat(Repeat(Line(200, True), 3)).Concat(Repeat(Line(300, False), 5)) _
            .Concat(Repeat(Line(200, True), 10))

        Dim events = Fly(lines,
            Sub(world, recorded)
                ' Both windows start at 60000, far longer than the scenario, so the first take-off
                ' and the first landing can only end by being interrupted.
                world.TimerTakeOff = 60000
                world.TimerLanding = 60000
                AddHandler world.TakeOffStart, Sub(s, e) Record(recorded, "TakeOffStart")
                ' A window length set after a window has elapsed opens no window of its own.
                AddHandler world.TakeOffFinish, Sub(s, e)
                                                    world.TimerTakeOff = 20
                                                    Record(recorded, "TakeOffFinish")
                                                End Sub
                ' The next take-off and landing windows close at once, so they finish.
                AddHandler world.TakeOffInterrupted, Sub(s, e)
                                                         world.TimerTakeOff = 20
                                                         Record(recorded, "TakeOffInterrupted")
                                                     End Sub
                AddHandler world.LandingStart, Sub(s, e) Record(recorded, "LandingStart")
                AddHandler world.LandingFinish, Sub(s, e)
                                                    world.TimerLanding = 20
                                                    Record(recorded, "LandingFinish")
                                                End Sub
                AddHandler world.LandingInterrupted, Sub(s, e)
                                                         world.TimerLanding = 20
                                                         Record(recorded, "LandingInterrupted")
                                                     End Sub
            End Sub)

        Assert.Equal({"TakeOffStart", "TakeOffInterrupted", "TakeOffStart", "TakeOffFinish",
                      "LandingStart", "LandingInterrupted", "LandingStart", "LandingFinish"}, events)
    End Sub

    <Fact>
    Public Sub AdviceAltitudeFiresInTheNarrowBandAndRearmsOutsideTheWideOne()
        ' 390 fires; 310 and 395 stay inside the 300..500 band; 290 rearms; 405 fires; 520 rearms; 400 fires.
        Dim lines = {100, 390, 410, 310, 395, 290, 405, 520, 400, 400}.SelectMany(Function(a) Repeat(Line(a, True), 2))
        Dim events = Fly(lines, Sub(world, recorded) AddHandler world.AdviceAltitudeReached, Sub(s, e) Record(recorded, "AdviceAltitudeReached"))

        ' Only 390, 405 and the first of the 400 rows fire; each altitude is given twice, and the
        ' second row of a pair never fires again because nothing has rearmed in between.
        Assert.Equal(3, events.Count)
    End Sub

    <Fact>
    Public Sub AircraftNameDropsThePaintAndLightsAreReadFromTheirBits()
        Dim name As String = Nothing
        Dim lights As Boolean() = Nothing
        ' The lights value 1 + 4 + 512 = 517 sets bits 0, 2 and 9, which the assertion below reads
        ' as navigation, landing and cabin on, with beacon and taxi off.
        Fly(Repeat(Line(200, True, "Piper Cub Paint3", 1 + 4 + 512), 2),
            Sub(world, recorded)
                AddHandler world.NewDataAvailable, Sub(s, e)
                                                       name = world.AircraftName
                                                       lights = {world.LightNavigationOn, world.LightBeaconOn, world.LightLandingOn, world.LightTaxiOn, world.LightCabinOn}
                                                   End Sub
            End Sub)

        ' The trailing " Paint3" is dropped from "Piper Cub Paint3".
        Assert.Equal("Piper Cub", name)
        Assert.Equal({True, False, True, False, True}, lights)
    End Sub

    <Fact>
    Public Sub ConnectAfterTheSimulatorQuitReadsTheSimulatorAgain()
        Dim scenario = Path.GetTempFileName()
        Dim quit As Boolean = False
        Dim position As Double() = Nothing
        Try
            File.WriteAllLines(scenario, {Header, Line(200, True)})
            Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", scenario)
            Dim world As New FlightSimulatorWorld()
            AddHandler world.Disconnected, Sub(s, e) quit = True
            ' Positions are recorded only after the first Disconnected, so only rows read after
            ' Connect can fill position.
            AddHandler world.NewDataAvailable, Sub(s, e) If quit Then position = {e.Latitude, e.Longitude}
            world.TimerReadData = 40
            world.StartTimer()
            Pump(Function() quit)

            ' The file is rewritten before Connect with new coordinates swapped into Line's fixed
            ' 45.5 and 9.2, so the expected 46.25 and 7.5 can come only from reading the scenario
            ' again.
            File.WriteAllLines(scenario, {Header, Line(3000, False).Replace("45.5;9.2", "46.25;7.5")})
            world.Connect()
            Pump(Function() position IsNot Nothing)
            world.StopTimer()
        Finally
            Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", Nothing)
            File.Delete(scenario)
        End Try

        Assert.Equal({46.25, 7.5}, position)
    End Sub

    <Fact>
    Public Sub WithoutASimulatorTheWorldIsNotConnected()
        ' With no scenario set, the world is expected to report itself disconnected and raise
        ' Disconnected within 200 milliseconds without any message pumping.
        Environment.SetEnvironmentVariable("FLIGHTSIM_SCENARIO", Nothing)
        Dim world As New FlightSimulatorWorld()
        Dim disconnected As Boolean = False
        AddHandler world.Disconnected, Sub(s, e) disconnected = True
        world.TimerReadData = 10
        world.StartTimer()
        Thread.Sleep(200)
        world.StopTimer()

        Assert.False(world.IsConnected)
        Assert.True(disconnected)
    End Sub
End Class
