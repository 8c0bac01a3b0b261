' Reads the user aircraft's state from a flight simulator over SimConnect and can move the
' aircraft or show text in the simulator. Connect opens a session bound to this window's handle,
' and InitDataRequest must follow it: InitDataRequest loads an embedded XML list of variables,
' registers each one in a data definition, and maps that definition onto the FlightData structure.
' RequestData asks for one snapshot. The simulator then posts a window message, and DefWndProc
' pumps it into the data handler. The handler copies each structure field into CurrentFlightData
' and raises FlightDataUpdated. A quit notice, an exception, a failed request or a close raises
' Disconnected.
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Runtime.InteropServices
Imports System.Reflection
''' <summary>
''' Definition ID 0, kept apart from DataFSX so the INITPOSITION entry is written on its own by
''' SetAircraftPosition.
''' </summary>
Friend Enum USER_AIRCRAFT
    POSITION = 0
End Enum
Friend Enum DataRequests
    Request_1 = 1
End Enum

Friend Enum StructDefinitions
    DataFSX = 1
End Enum

''' <summary>
''' Sequential with Pack=1, so the field order must match the order in which InitDataRequest adds
''' the XML entries to the DataFSX definition.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
Public Structure FlightData
    ''' <summary>
    ''' Marshalled as an inline ANSI buffer of 256 characters.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> _
    Public AircraftName As String
    Public Latitude As Double
    Public Longitude As Double
    Public Altitude As Double
    ''' <summary>
    ''' By default a Boolean field is marshalled as a 4-byte value, so the matching definition entry
    ''' must supply 4 bytes.
    ''' </summary>
    Public StallWarning As Boolean
    Public SurfaceType As Integer
    Public GroundVelocity As Double
    Public AltitudeAboveGround As Double
    Public SimOnGround As Boolean
    Public VerticalSpeed As Double
    Public FlapsPercent As Double
    Public AirspeedTrue As Double
    Public AirspeedIndicated As Double
    Public Heading As Double
    Public PlaneBankDegrees As Double
    Public RpmEngine1 As Double
    Public RpmEngine2 As Double
    Public RpmEngine3 As Double
    Public RpmEngine4 As Double
    Public FuelTotalQuantityWeight As Double
    Public TotalWeight As Double
    Public EngineFuelFlow1 As Double
    Public EngineFuelFlow2 As Double
    Public EngineFuelFlow3 As Double
    Public EngineFuelFlow4 As Double
    Public LightOnStates As Integer
    Public KohlsmanSettingHg As Double
    Public SimulationRate As Double
    Public LocalTime As Integer
    Public GeneralEngineThrottleLeverPosition1 As Double
    Public GeneralEngineThrottleLeverPosition2 As Double
    Public GeneralEngineThrottleLeverPosition3 As Double
    Public GeneralEngineThrottleLeverPosition4 As Double
    Public GearExtendedPercent As Double
    Public AutopilotMaster As Boolean
    Public OverspeedWarning As Boolean
    Public IsSlewActive As Boolean
    Public Realism As Double
    Public UnlimitedFuel As Boolean
    Public CanopyOpen As Double
    Public RealismCrashDetection As Boolean
    Public RealismCrashWithOthers As Boolean
    Public BrakeParkingIndicator As Boolean
    Public IsGearRetractable As Boolean
    Public AmbientInCloud As Boolean
    Public EngineType As Integer
    Public TimeOfDay As Integer
End Structure

Partial Friend Class FlightSimulatorConnector
    Implements FlightSimulatorManager.Services.IConnector

    ''' <summary>
    ''' Nothing until Connect succeeds. Connect and closeConnection both test it to decide whether a
    ''' session is open.
    ''' </summary>
    Private SimConnect As Microsoft.FlightSimulator.SimConnect.SimConnect = Nothing
    ''' <summary>
    ''' Set to True only at the end of a successful InitDataRequest, not by Connect.
    ''' </summary>
    Private prConnected As Boolean = False

    Public Event FlightDataUpdated(sender As Object, e As EventArgs) Implements FlightSimulatorManager.Services.IConnector.FlightDataUpdated
    Public Event Disconnected(sender As Object, e As EventArgs) Implements FlightSimulatorManager.Services.IConnector.Disconnected

    Public ReadOnly Property CurrentFlightData As Dictionary(Of String, IFlightRequestData) Implements FlightSimulatorManager.Services.IConnector.CurrentFlightData
        Get
            Return prCurrentFlightData
        End Get
    End Property
    ''' <summary>
    ''' Keyed by Caption. The data handler looks entries up by FlightData field name, so every
    ''' public field needs an entry whose Caption equals its name.
    ''' </summary>
    Private prCurrentFlightData As New Dictionary(Of String, IFlightRequestData)

    ''' <summary>
    ''' The same message number is given to the SimConnect constructor and matched in DefWndProc.
    ''' </summary>
    Private Const WM_USER_SIMCONNECT As Integer = &H402

    Public ReadOnly Property Connected As Boolean Implements FlightSimulatorManager.Services.IConnector.Connected
        Get
            Return prConnected
        End Get
    End Property

    ''' <summary>
    ''' Works as a toggle: while a session exists, a call closes it instead of opening a new one.
    ''' Construction errors are swallowed and leave SimConnect as Nothing.
    ''' </summary>
    Public Sub Connect() Implements FlightSimulatorManager.Services.IConnector.Connect
        If SimConnect Is Nothing Then
            Try
                SimConnect = New Microsoft.FlightSimulator.SimConnect.SimConnect("Flight Monitor", Handle, WM_USER_SIMCONNECT, Nothing, 0)
            Catch ex As Exception
            End Try
        Else
            closeConnection()
        End If
    End Sub

    Public Sub Disconnect() Implements FlightSimulatorManager.Services.IConnector.Disconnect
        closeConnection()
    End Sub

    ''' <summary>
    ''' Requires Connect to have succeeded, because every registration dereferences SimConnect. Any
    ''' failure (a missing attribute, an unknown DataType name, or Nothing for SimConnect) is caught
    ''' and leaves Connected False.
    ''' </summary>
    Public Sub InitDataRequest() Implements FlightSimulatorManager.Services.IConnector.InitDataRequest
        Dim xmlDoc As New Xml.XmlDocument()
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
        Dim xmlStream As System.IO.Stream = asm.GetManifestResourceStream("FlightSimulatorManager.SimConnect62615.FlightRequestDataList.xml")
        Dim Flightnodes As Xml.XmlNodeList
        Dim FlightDataElement As Entities.FlightRequestData
        Dim cont As Integer
        Try


            xmlDoc.Load(xmlStream)
            Flightnodes = xmlDoc.SelectNodes("//FlightRequestData")
            For cont = 0 To Flightnodes.Count - 1

                ' DataType must spell a SIMCONNECT_DATATYPE member name, which Enum.Parse turns
                ' into the value.
                FlightDataElement = New Entities.FlightRequestData(Flightnodes(cont).Attributes("VariableName").Value, Flightnodes(cont).Attributes("Caption").Value, Flightnodes(cont).Attributes("MeasureUnit").Value, [Enum].Parse(GetType(SIMCONNECT_DATATYPE), Flightnodes(cont).Attributes("DataType").Value))
                ' Set by Caption, so a call after a reconnect registers the same entries again.
                CurrentFlightData(FlightDataElement.Caption) = FlightDataElement

                ' Uses the loop index as the datum ID, so the entries keep the XML order.
                SimConnect.AddToDataDefinition(StructDefinitions.DataFSX, FlightDataElement.VariableName, FlightDataElement.MeasureUnit, FlightDataElement.DataType, 0.0F, cont)

            Next

            ' Uses the next ID after the last loop index, under the separate POSITION definition.
            SimConnect.AddToDataDefinition(USER_AIRCRAFT.POSITION, "Initial Position", "", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INITPOSITION, 0.0F, cont + 1)

            AddHandler SimConnect.OnRecvQuit, AddressOf fsx_simconnect_OnRecvQuit
            AddHandler SimConnect.OnRecvException, AddressOf fsx_simconnect_OnRecvException

            SimConnect.RegisterDataDefineStruct(Of FlightData)(StructDefinitions.DataFSX)


            AddHandler SimConnect.OnRecvSimobjectDataBytype, AddressOf fsx_simconnect_OnRecvSimobjectDataBytype
        Catch ex As Exception
            ' Exit Sub still runs the Finally block, but it skips setting Connected to True.
            prConnected = False
            Exit Sub

        Finally
            If xmlStream IsNot Nothing Then xmlStream.Dispose()
        End Try
        prConnected = True
    End Sub

    ''' <summary>
    ''' Disposing here clears SimConnect, so a later Connect opens a fresh session.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        closeConnection()
        RaiseEvent Disconnected(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Keeps the SimConnect object, so the next Connect call closes it rather than reconnecting.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        prConnected = False
        RaiseEvent Disconnected(Me, New EventArgs)
    End Sub

    Public Sub Dispose() Implements FlightSimulatorManager.Services.IConnector.Dispose
        closeConnection()
        MyBase.Dispose()
    End Sub

    Private Sub closeConnection()
        ' The guard makes repeated calls harmless, and Disconnected is raised only when a session
        ' is actually closed.
        If SimConnect IsNot Nothing Then
            SimConnect.Dispose()
            SimConnect = Nothing
            prConnected = False
            RaiseEvent Disconnected(Me, New EventArgs)
        End If
    End Sub


    ''' <summary>
    ''' The answer arrives later as a window message, handled through DefWndProc and
    ''' fsx_simconnect_OnRecvSimobjectDataBytype. A radius of 0 with type USER selects only the user
    ''' aircraft.
    ''' </summary>
    Public Sub RequestData() Implements FlightSimulatorManager.Services.IConnector.RequestData
        Try
            If SimConnect IsNot Nothing Then
                If Connected Then
                    SimConnect.RequestDataOnSimObjectType(DataRequests.Request_1, StructDefinitions.DataFSX, 0, SIMCONNECT_SIMOBJECT_TYPE.USER)
                Else
                    RaiseEvent Disconnected(Me, New EventArgs) 'semplicemente non è connesso
                End If
            Else
                RaiseEvent Disconnected(Me, New EventArgs) 'semplicemente non è connesso
            End If
        Catch ex As Exception
            RaiseEvent Disconnected(Me, New EventArgs) 'errore in connessione
        End Try

    End Sub

    Public Sub SetAircraftPosition(Latitude As Double, Longitude As Double, Heading As Double) Implements FlightSimulatorManager.Services.IConnector.SetAircraftPosition
        ' Altitude 0 makes the longer overload mark the aircraft as on the ground, with airspeed
        ' 0.
        SetAircraftPosition(0, Latitude, Longitude, Heading, 0)
    End Sub

    ''' <summary>
    ''' Needs an open session and the POSITION definition from InitDataRequest. Nothing here catches
    ''' a null SimConnect.
    ''' </summary>
    Public Sub SetAircraftPosition(Altitude As Double, Latitude As Double, Longitude As Double, Heading As Double, Airspeed As UInteger) Implements FlightSimulatorManager.Services.IConnector.SetAircraftPosition
        Dim data As New SIMCONNECT_DATA_INITPOSITION()
        data.Altitude = Altitude
        data.Latitude = Latitude
        data.Longitude = Longitude
        data.Heading = Heading
        data.Airspeed = Airspeed
        data.Bank = 0
        ' The value is non-zero only when Altitude is exactly 0. For example, 0 places the
        ' aircraft on the ground, while 1500 gives 0 for OnGround.
        data.OnGround = CUInt(Altitude = 0)
        data.Pitch = 0
        SimConnect.SetDataOnSimObject(USER_AIRCRAFT.POSITION, SimConnect.SIMCONNECT_OBJECT_ID_USER, 0, data)
    End Sub

    Public Sub SetDateTime(datetime As Date) Implements FlightSimulatorManager.Services.IConnector.SetDateTime
    End Sub

    Public Sub SendMessage(Message As String, Duration As Single) Implements FlightSimulatorManager.Services.IConnector.SendMessage
        ' Shows the message in white for Duration seconds. Like SetAircraftPosition, it needs a
        ' non-null SimConnect.
        SimConnect.[Text](SIMCONNECT_TEXT_TYPE.PRINT_WHITE, Duration, SIMCONNECT_EVENT_FLAG.DEFAULT, Message)
    End Sub

    Private Sub fsx_simconnect_OnRecvSimobjectDataBytype(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
        ' The first element holds a FlightData value because RegisterDataDefineStruct tied that
        ' structure to DataFSX.
        Dim aFD As FlightData = DirectCast(data.dwData(0), FlightData)
        For Each [property] As FieldInfo In GetType(FlightData).GetFields()
            ' A field with no matching Caption key makes the dictionary indexer throw. That
            ' exception surfaces in DefWndProc and becomes a Disconnected event.
            CurrentFlightData([property].Name).Value = [property].GetValue(aFD)
        Next

        RaiseEvent FlightDataUpdated(Me, New EventArgs)
    End Sub


    ''' <summary>
    ''' SimConnect signals new data by posting its message to this window. ReceiveMessage then
    ''' dispatches it to the registered handlers on the window's thread.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If m.Msg = WM_USER_SIMCONNECT Then
                If SimConnect IsNot Nothing Then
                    SimConnect.ReceiveMessage()
                End If
            Else
                ' Any other message goes to the base window procedure unchanged.
                MyBase.DefWndProc(m)
            End If
        Catch ex As Exception
            RaiseEvent Disconnected(Me, New EventArgs)
        End Try
    End Sub
End Class
