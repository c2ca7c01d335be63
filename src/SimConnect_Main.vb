' Wraps one SimConnect client connection and turns its traffic into .NET events. connect opens the
' connection, and initDataRequest registers data definitions, system-event subscriptions, reply
' handlers and three 4-byte client data areas. The later open reply starts polling, registers the
' menu and hotkey, maps client events and marks the class connected. Messages are pumped by
' Recieve, either from a 500 ms Windows Forms timer or by the caller through MaualReceive, and
' each reply handler converts what arrives into a public event. Outgoing methods send failure
' toggles, text, attitude writes, client data, thermals, position and time, and hand weather work
' to a helper object.
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading


Public Class SimConnect_Main

    ''' <summary>
    ''' Status and notification events, raised from the SimConnect reply handlers below on whichever
    ''' thread calls Recieve. With the timer that is the UI thread, because a Windows Forms timer
    ''' ticks on the message loop.
    ''' </summary>
    Public Event simConnected(ByVal value As Boolean)
    Public Event simCrashed()
    Public Event LocationChanged()
    Public Event MenuRequest()
    Public Event MenuPress(ByVal value As Integer)
    Public Event FlightPlanLoaded(ByVal fpFileName As String)
    Public Event SimIsRunning(ByVal Value As Boolean)
    Public Event SimIsPaused(ByVal Value As Boolean)
    Public Event sendSimconnectMessage(ByVal value As String)
    Public Event sendWeatherData(ByVal value As SimConnectStructs.StructWeather)
    Public Event sendCloudState(ByVal value() As Object)

    ''' <summary>
    ''' Data events each carry one marshalled struct taken from the first element of a reply's
    ''' dwData, with the struct type fixed per request ID in the handlers below.
    ''' </summary>
    Public Event sendControlData(ByVal value As SimConnectStructs.Struct6)
    Public Event sendEnvironmentData(ByVal value As SimConnectStructs.Struct5)
    Public Event sendEngineData(ByVal value As SimConnectStructs.Struct4)
    Public Event sendInstrumentData(ByVal value As SimConnectStructs.Struct3)
    Public Event sendLightingData(ByVal value As SimConnectStructs.Struct2)
    Public Event sendGeneralData(ByVal value As SimConnectStructs.Struct1)
    Public Event sendPayloadData(ByVal value As SimConnectStructs.Struct7)
    Public Event sendCofGData(ByVal value As SimConnectStructs.Struct8)
    Public Event sendCommsData(ByVal value As SimConnectStructs.Struct9)
    Public Event sendLocalAC(ByVal value As SimConnectStructs.Struct11)
    Public Event sendAmbient(ByVal value As SimConnectStructs.Struct12)

    ''' <summary>
    ''' Polls for SimConnect messages every 500 ms once started. It is started only in the open
    ''' handler, and only when manual receive was not asked for, and it is stopped by
    ''' closeConnection.
    ''' </summary>
    Private WithEvents mTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' The live connection, or Nothing when none is open. connect refuses to build a second one
    ''' while this is set, so it must be cleared through DisposeConnection before reconnecting.
    ''' </summary>
    Public fsx_simconnect As SimConnect = Nothing
    Private Const WM_USER_SIMCONNECT As Integer = 1042

    ''' <summary>
    ''' Helper objects that register and request their own data definitions on the shared
    ''' connection. Their sendData text is rebroadcast by mSimconnectComponents_sendData at the end
    ''' of the class.
    ''' </summary>
    Private WithEvents mSimconnectBaseData As New SimConnect_BaseData
    Private WithEvents mSimconnectInstruments As New SimConnect_Instruments
    Private WithEvents mSimconnectEnvironment As New SimConnect_Environment
    Private WithEvents mSimconnectWx As New SimConnect_Wx_Main
    Private WithEvents mSimconnectComms As New SimConnect_Comms
    Private WithEvents mSimconnectOtherAircraft As New SimConnect_OtherAircraft

    ''' <summary>
    ''' Last position and indicated altitude cached from the environment and instrument replies,
    ''' stored as Single after conversion.
    ''' </summary>
    Dim mLat As Single = 0
    Dim mLong As Single = 0
    Dim mAlt As Single = 0
    Dim mPaused As Boolean = False
    Dim mJetwayOpen As Boolean = False

    Dim stationsRegistered As Boolean
    ''' <summary>
    ''' True from the open reply, or from the first general-data reply that has a title, until
    ''' closeConnection clears it. RequestConnectedStatus returns it.
    ''' </summary>
    Dim mConnected As Boolean

    Dim mSimConnectVersion As String

    Private mSimConnectContextHelper As SimConnect_ActivationContextHelper

    ''' <summary>
    ''' Stores the logging path on SimConnectStructs through the type rather than the instance, so
    ''' one path is shared by everything that reads it there. The connection itself is not opened
    ''' until connect.
    ''' </summary>
    Public Sub New(ByVal loggingPath As String)
        fsx_simconnect = Nothing
        SimConnectStructs.mLoggingPath = loggingPath
        mTimer.Interval = 500

    End Sub


    ''' <summary>
    ''' Each tick drains pending SimConnect messages, which dispatches them synchronously to the
    ''' handlers registered in initDataRequest.
    ''' </summary>
    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
        Recieve()
    End Sub

    ''' <summary>
    ''' Scans the Windows side-by-side manifests folder for directories whose name contains
    ''' SimConnect, ignoring case, and reads the file version of the SimConnect.dll inside each one.
    ''' </summary>
    Private Sub getSimConnectVersion()
        Dim CurDir As String = Nothing
        Dim dir As DirectoryInfo = New DirectoryInfo(Environment.GetEnvironmentVariable("windir") & "\WinSxS\Manifests")

        Dim dirName As String
        Dim strArr As String()
        Dim curMaxVersion As Integer
        Dim newVersion As Integer

        For Each foundDir As DirectoryInfo In dir.GetDirectories
            dirName = foundDir.FullName
            If InStr(dirName, "SimConnect", CompareMethod.Text) > 0 Then
                strArr = System.Diagnostics.FileVersionInfo.GetVersionInfo(dirName & "\SimConnect.dll").FileVersion.Split("("c)
                mSimConnectVersion = strArr(0).Trim
                strArr = mSimConnectVersion.Split("."c)
                newVersion = CInt(strArr(2))
                ' curMaxVersion starts at 0, so the first match with a positive third field is
                ' always taken. CurDir ends on the directory with the highest third field seen.
                If curMaxVersion < newVersion Then
                    curMaxVersion = newVersion
                    CurDir = dirName
                End If
            End If
        Next
        ' The activation context helper is created only when at least one matching directory was
        ' found.
        If CurDir IsNot Nothing Then
            mSimConnectContextHelper = New SimConnect_ActivationContextHelper
        End If
    End Sub

    Dim LastThermID As Integer = 500
    ''' <summary>
    ''' Opens a connection when none exists. The three flags are stored here and read later in the
    ''' open handler, which cannot run before the next Recieve call, so storing them after
    ''' initDataRequest is early enough.
    ''' </summary>
    Public Sub connect(ByVal CustomModeReq As Boolean, ByVal manualReceive As Boolean, ByVal mapAircraftEvents As Boolean)
        Try

            If fsx_simconnect Is Nothing Then
                RaiseEvent sendSimconnectMessage("Sim Msg: fsx_simconnect is NOTHING ...")
            Else
                RaiseEvent sendSimconnectMessage("Sim Msg: fsx_simconnect is NOT NOTHING ...")
            End If

            ' A non-Nothing connection means an earlier connect is still waiting for its open
            ' reply. The throw sends control to the Catch, which tears that pending connection
            ' down and reports a failure, so a second call cancels the first rather than waiting.
            If fsx_simconnect Is Nothing Then

                ' The window handle is IntPtr.Zero, so replies are not posted to a window. They
                ' reach the handlers only when ReceiveMessage is called, from the timer or from
                ' MaualReceive.
                fsx_simconnect = New SimConnect("AS16_FSX Managed Data Request", IntPtr.Zero, WM_USER_SIMCONNECT, Nothing, 0)
                RaiseEvent sendSimconnectMessage("Sim Msg: Connection request sent ...")

                initDataRequest()
                mCustomModeReq = CustomModeReq
                mManualReceive = manualReceive
                mMapAircraftEvents = mapAircraftEvents

            Else
                Throw New Exception("Connection Instantiated but Connected event has not yet been recevied..")
            End If

        Catch ex As Exception
            ' Any failure, including the constructor throwing when no simulator is listening, ends
            ' with the connection both closed and disposed, so connect can be called again.
            RaiseEvent sendSimconnectMessage("Sim Msg: Failed to connect - Please ensure FS is running: " & ex.Message)
            Call closeConnection()
            Me.DisposeConnection()
        End Try

    End Sub

    Private mCustomModeReq As Boolean = False
    Private mManualReceive As Boolean = False
    Private mMapAircraftEvents As Boolean = False

    ''' <summary>
    ''' Marks the class disconnected and stops polling, but keeps fsx_simconnect.
    ''' simConnected(False) is raised only if the class had been connected, so repeated calls raise
    ''' it at most once.
    ''' </summary>
    Public Sub closeConnection()
        If fsx_simconnect Is Nothing = False Then
            RaiseEvent sendSimconnectMessage("Sim Msg: Connection closed")
            If mConnected = True Then
                mConnected = False
                RaiseEvent simConnected(mConnected)
            End If
        End If

        If mTimer Is Nothing = False Then
            mTimer.Stop()
        End If

    End Sub

    ''' <summary>
    ''' Releases the SimConnect object and clears the field. This is the only place in the class
    ''' that resets fsx_simconnect to Nothing after a connection was made.
    ''' </summary>
    Public Sub DisposeConnection()

        If fsx_simconnect Is Nothing = False Then
            fsx_simconnect.Dispose()
            fsx_simconnect = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Runs right after the constructor, before the open reply. The open, quit and exception
    ''' handlers are attached first, each helper registers its definitions before its requestData
    ''' call uses them, and the data handlers are attached afterwards. Replies that arrive before
    ''' their handler is attached are only delivered on a later ReceiveMessage call, so they are not
    ''' lost.
    ''' </summary>
    Private Sub initDataRequest()

        '## INITIALISE DATA REQUEST

        ' listen to connect and quit msgs
        AddHandler fsx_simconnect.OnRecvOpen, AddressOf fsx_simconnect_OnRecvOpen
        AddHandler fsx_simconnect.OnRecvQuit, AddressOf fsx_simconnect_OnRecvQuit
        AddHandler fsx_simconnect.OnRecvException, AddressOf fsx_simconnect_OnRecvException

        'NOTE: INITIALISE AND DEFINE DATA STRUCTURES HERE

        'Base Data Structure Mapping ...
        mSimconnectBaseData.RegisterBaseDataDefs(fsx_simconnect)

        'Instrument Data Structure Mapping ...
        mSimconnectInstruments.RegisterInstrumentDefs(fsx_simconnect)

        'Environment Data Structure Mapping ...
        mSimconnectEnvironment.RegisterEnvironmentDefs(fsx_simconnect)

        'Comm Data Structure Mapping ...
        mSimconnectComms.RegisterCommDataDefs(fsx_simconnect)

        'Other Aircraft Mapping ...
        mSimconnectOtherAircraft.RegisterOtherAircraft(fsx_simconnect)

        ' System events subscribed here come back through fsx_simconnect_OnReceiveEvent or, for
        ' file-carrying events, fsx_simconnect_OnReceiveEventFilename. SimStart, CrashReset and
        ' FlightLoaded have no case there, so they are received but ignored.
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_PAUSED, "Paused")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_UNPAUSED, "Unpaused")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_SIMSTART, "SimStart")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_LOCATIONCHANGED, "PositionChanged")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_SIM, "Sim")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_CRASHRESET, "CrashReset")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_SIMSTOP, "SimStop")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_FLIGHTLOADED, "FlightLoaded")
        fsx_simconnect.SubscribeToSystemEvent(SimConnectEnums.EVENT_ID.EVENT_FLIGHTPLANLOADED, "FlightPlanActivated")

        mSimconnectBaseData.requestData(fsx_simconnect)
        mSimconnectInstruments.RequestData(fsx_simconnect)
        mSimconnectEnvironment.RequestData(fsx_simconnect)
        mSimconnectComms.requestData(fsx_simconnect)

        'register handler ...
        AddHandler fsx_simconnect.OnRecvSimobjectDataBytype, AddressOf fsx_simconnect_OnRecvSimobjectDataBytype
        AddHandler fsx_simconnect.OnRecvSimobjectData, AddressOf fsx_simconnect_OnRecvSimobjectData
        AddHandler fsx_simconnect.OnRecvWeatherObservation, AddressOf fsx_simconnect_OnRecvWxObs
        AddHandler fsx_simconnect.OnRecvCloudState, AddressOf fsx_simconnect_OnRecvWxCloudState

        AddHandler fsx_simconnect.OnRecvEvent, AddressOf fsx_simconnect_OnReceiveEvent
        AddHandler fsx_simconnect.OnRecvEventFilename, AddressOf fsx_simconnect_OnReceiveEventFilename
        AddHandler fsx_simconnect.OnRecvAssignedObjectId, AddressOf fsx_simconnect_OnRecvObjectID

        ' Each named client data area is mapped to an ID, then created with 4 bytes and the
        ' READ_ONLY flag. SendExternalData writes one Integer into each of them.
        fsx_simconnect.MapClientDataNameToID("ASADWCWindDirection", SimConnectEnums.CLIENT_DATA_IDS.DWCWINDDIR)
        fsx_simconnect.CreateClientData(SimConnectEnums.CLIENT_DATA_IDS.DWCWINDDIR, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)
        fsx_simconnect.MapClientDataNameToID("ASADWCWindSpeed", SimConnectEnums.CLIENT_DATA_IDS.DWCWINDSPEED)
        fsx_simconnect.CreateClientData(SimConnectEnums.CLIENT_DATA_IDS.DWCWINDSPEED, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)
        fsx_simconnect.MapClientDataNameToID("ASAPREDICTIVEWINDSHEAR", SimConnectEnums.CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR)
        fsx_simconnect.CreateClientData(SimConnectEnums.CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)


        ' Each client data definition is one 4-byte field at an automatic offset. That matches the
        ' 4-byte areas above and the Integer values SendExternalData passes.
        fsx_simconnect.AddToClientDataDefinition(SimConnectEnums.DEFINITIONS.Struct13, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)
        fsx_simconnect.AddToClientDataDefinition(SimConnectEnums.DEFINITIONS.Struct14, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)
        fsx_simconnect.AddToClientDataDefinition(SimConnectEnums.DEFINITIONS.Struct17, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)

    End Sub

    ''' <summary>
    ''' Called from the open handler. It maps the client event IDs that SendTime and SetLocation
    ''' transmit, so those methods depend on an open reply having been received first.
    ''' </summary>
    Private Sub MapClientEvents()
        If Me.fsx_simconnect IsNot Nothing Then

            Me.fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.GENERAL_EVENTS.KEY_REFRESH_SCENERY, "REFRESH_SCENERY")
            Me.fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_TIME_YEAR_SET, "ZULU_YEAR_SET")
            Me.fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_TIME_DAY_SET, "ZULU_DAY_SET")
            Me.fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_TIME_HOUR_SET, "ZULU_HOURS_SET")
            Me.fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_TIME_MINUTE_SET, "ZULU_MINUTES_SET")

        End If

    End Sub

    ''' <summary>
    ''' Runs only when connect was called with mapAircraftEvents True. SendEvents transmits these
    ''' IDs, so failure toggles rely on this mapping having been done.
    ''' </summary>
    Private Sub MapAircraftClientEvents()
        If Me.fsx_simconnect IsNot Nothing Then

            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE1_FAILURE, "TOGGLE_ENGINE1_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE2_FAILURE, "TOGGLE_ENGINE2_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE3_FAILURE, "TOGGLE_ENGINE3_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE4_FAILURE, "TOGGLE_ENGINE4_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_STATIC_PORT_BLOCKAGE, "TOGGLE_STATIC_PORT_BLOCKAGE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_PITOT_BLOCKAGE, "TOGGLE_PITOT_BLOCKAGE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ELECTRICAL_FAILURE, "TOGGLE_ELECTRICAL_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_VACUUM_FAILURE, "TOGGLE_VACUUM_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_HYDRAULIC_FAILURE, "TOGGLE_HYDRAULIC_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_TOTAL_BRAKE_FAILURE, "TOGGLE_TOTAL_BRAKE_FAILURE")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_AIRCRAFT_EXIT, "TOGGLE_AIRCRAFT_EXIT")
            fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_JETWAY, "TOGGLE_JETWAY")

        End If

    End Sub

    ''' <summary>
    ''' Turns a SimConnect_Failures value into a toggle event on the user aircraft. Values with no
    ''' matching Case do nothing, and SimConnect errors thrown while sending are reported as text
    ''' rather than rethrown.
    ''' </summary>
    Public Sub SendEvents(ByVal eventID As Integer)

        If Me.fsx_simconnect IsNot Nothing Then
            Try
                Select Case eventID
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE1
                        ' With GROUPID_IS_PRIORITY, the group argument is read as a priority
                        ' rather than a notification group.
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE1_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE2
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE2_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE3
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE3_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE4
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE4_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ELECTRICAL
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_ELECTRICAL_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_HYDRAULIC
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_HYDRAULIC_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_BRAKES
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_TOTAL_BRAKE_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_PITOT
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_PITOT_BLOCKAGE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_STATIC
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_STATIC_PORT_BLOCKAGE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_VACUUM
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_VACUUM_FAILURE, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    ' This failure value sends the aircraft-exit toggle, the mapping as it stands
                    ' in this Select.
                    Case SimConnect_Failures.enFailures.FAILURE_MISC_SIM_FAILURE_LEDWARNINGPANEL
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_AIRCRAFT_EXIT, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case SimConnect_Failures.enFailures.FAILURE_MISC_SIM_FAILURE_TOGGLE_JETWAY
                        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.AIRCRAFT_EVENTS.KEY_TOGGLE_JETWAY, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                        ' mJetwayOpen flips on every jetway toggle sent from here. It is never
                        ' read back from the simulator, so it reflects only how many toggles this
                        ' class has sent.
                        If mJetwayOpen = True Then
                            mJetwayOpen = False
                        Else
                            mJetwayOpen = True
                        End If
                End Select
            Catch ex As Exception
                RaiseEvent sendSimconnectMessage("Sim Error: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The connection is usable only from this point. Polling starts here unless receive is manual,
    ''' then the menu and hotkey are registered, custom weather mode is set if requested, client
    ''' events are mapped, and only after all of that is the class marked connected and
    ''' simConnected(True) raised.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvOpen(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_OPEN)
        'connection available
        RaiseEvent sendSimconnectMessage("Sim Msg: Connected to FS")
        If mManualReceive = False Then
            mTimer.Start()
        End If
        Register_Menu_Events()
        If mCustomModeReq Then mSimconnectWx.SetModeCustom(fsx_simconnect)
        MapClientEvents()
        If mMapAircraftEvents Then MapAircraftClientEvents()
        mConnected = True
        RaiseEvent simConnected(mConnected)
    End Sub

    ''' <summary>
    ''' A quit from the simulator closes the connection without disposing it, so fsx_simconnect
    ''' stays set. DisposeConnection must run before connect can open a fresh connection; otherwise
    ''' connect takes its throw path.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvQuit(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV)
        Me.closeConnection()
    End Sub

    ''' <summary>
    ''' Turns the exception code into its enum name for the message event. Codes outside the listed
    ''' values fall to Case Else. The exception is only reported and does not close the connection.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvException(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EXCEPTION)

        Dim msg As String = "Sim Msg: Exception received: "

        Select Case data.dwException
            Case SIMCONNECT_EXCEPTION.NONE
                msg &= "SIMCONNECT_EXCEPTION_NONE"
            Case SIMCONNECT_EXCEPTION.ERROR
                msg &= "SIMCONNECT_EXCEPTION_ERROR"
            Case SIMCONNECT_EXCEPTION.SIZE_MISMATCH
                msg &= "SIMCONNECT_EXCEPTION_SIZE_MISMATCH"
            Case SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID
                msg &= "SIMCONNECT_EXCEPTION_UNRECOGNIZED_ID"
            Case SIMCONNECT_EXCEPTION.UNOPENED
                msg &= "SIMCONNECT_EXCEPTION_UNOPENED"
            Case SIMCONNECT_EXCEPTION.VERSION_MISMATCH
                msg &= "SIMCONNECT_EXCEPTION_VERSION_MISMATCH"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_GROUPS
                msg &= "SIMCONNECT_EXCEPTION_TOO_MANY_GROUPS"
            Case SIMCONNECT_EXCEPTION.NAME_UNRECOGNIZED
                msg &= "SIMCONNECT_EXCEPTION_NAME_UNRECOGNIZED"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_EVENT_NAMES
                msg &= "SIMCONNECT_EXCEPTION_TOO_MANY_EVENT_NAMES"
            Case SIMCONNECT_EXCEPTION.EVENT_ID_DUPLICATE
                msg &= "SIMCONNECT_EXCEPTION_EVENT_ID_DUPLICATE"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_MAPS
                msg &= "SIMCONNECT_EXCEPTION_TOO_MANY_MAPS"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_OBJECTS
                msg &= "SIMCONNECT_EXCEPTION_TOO_MANY_OBJECTS"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_REQUESTS
                msg &= "SIMCONNECT_EXCEPTION_TOO_MANY_REQUESTS"
            Case SIMCONNECT_EXCEPTION.WEATHER_INVALID_PORT
                msg &= "SIMCONNECT_EXCEPTION_WEATHER_INVALID_PORT"
            Case SIMCONNECT_EXCEPTION.WEATHER_INVALID_METAR
                msg &= "SIMCONNECT_EXCEPTION_WEATHER_INVALID_METAR"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_GET_OBSERVATION
                msg &= "SIMCONNECT_EXCEPTION_WEATHER_UNABLE_TO_GET_OBSERVATION"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_CREATE_STATION
                msg &= "SIMCONNECT_EXCEPTION_WEATHER_UNABLE_TO_CREATE_STATION"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_REMOVE_STATION
                msg &= "SIMCONNECT_EXCEPTION_WEATHER_UNABLE_TO_REMOVE_STATION"
            Case SIMCONNECT_EXCEPTION.INVALID_DATA_TYPE
                msg &= "SIMCONNECT_EXCEPTION_INVALID_DATA_TYPE"
            Case SIMCONNECT_EXCEPTION.INVALID_DATA_SIZE
                msg &= "SIMCONNECT_EXCEPTION_INVALID_DATA_SIZE"
            Case SIMCONNECT_EXCEPTION.DATA_ERROR
                msg &= "SIMCONNECT_EXCEPTION_DATA_ERROR"
            Case SIMCONNECT_EXCEPTION.INVALID_ARRAY
                msg &= "SIMCONNECT_EXCEPTION_INVALID_ARRAY"
            Case SIMCONNECT_EXCEPTION.CREATE_OBJECT_FAILED
                msg &= "SIMCONNECT_EXCEPTION_CREATE_OBJECT_FAILED"
            Case SIMCONNECT_EXCEPTION.LOAD_FLIGHTPLAN_FAILED
                msg &= "SIMCONNECT_EXCEPTION_LOAD_FLIGHTPLAN_FAILED"
            Case SIMCONNECT_EXCEPTION.OPERATION_INVALID_FOR_OJBECT_TYPE
                msg &= "SIMCONNECT_EXCEPTION_OPERATION_INVALID_FOR_OJBECT_TYPE"
            Case SIMCONNECT_EXCEPTION.ILLEGAL_OPERATION
                msg &= "SIMCONNECT_EXCEPTION_ILLEGAL_OPERATION"
            Case SIMCONNECT_EXCEPTION.ALREADY_SUBSCRIBED
                msg &= "SIMCONNECT_EXCEPTION_ALREADY_SUBSCRIBED"
            Case SIMCONNECT_EXCEPTION.INVALID_ENUM
                msg &= "SIMCONNECT_EXCEPTION_INVALID_ENUM"
            Case SIMCONNECT_EXCEPTION.DEFINITION_ERROR
                msg &= "SIMCONNECT_EXCEPTION_DEFINITION_ERROR"
            Case SIMCONNECT_EXCEPTION.DUPLICATE_ID
                msg &= "SIMCONNECT_EXCEPTION_DUPLICATE_ID"
            Case SIMCONNECT_EXCEPTION.DATUM_ID
                msg &= "SIMCONNECT_EXCEPTION_DATUM_ID"
            Case SIMCONNECT_EXCEPTION.OUT_OF_BOUNDS
                msg &= "SIMCONNECT_EXCEPTION_OUT_OF_BOUNDS"
            Case SIMCONNECT_EXCEPTION.ALREADY_CREATED
                msg &= "SIMCONNECT_EXCEPTION_ALREADY_CREATED"
            Case SIMCONNECT_EXCEPTION.OBJECT_OUTSIDE_REALITY_BUBBLE
                msg &= "SIMCONNECT_EXCEPTION_OBJECT_OUTSIDE_REALITY_BUBBLE"
            Case SIMCONNECT_EXCEPTION.OBJECT_CONTAINER
                msg &= "SIMCONNECT_EXCEPTION_OBJECT_CONTAINER"
            Case SIMCONNECT_EXCEPTION.OBJECT_AI
                msg &= "SIMCONNECT_EXCEPTION_OBJECT_AI"
            Case SIMCONNECT_EXCEPTION.OBJECT_ATC
                msg &= "SIMCONNECT_EXCEPTION_OBJECT_ATC"
            Case SIMCONNECT_EXCEPTION.OBJECT_SCHEDULE
                msg &= "SIMCONNECT_EXCEPTION_OBJECT_SCHEDULE"
            Case Else
                msg &= "UNKOWN ERROR"
        End Select

        RaiseEvent sendSimconnectMessage(msg)

    End Sub
    Dim LastThermalID As Integer = -1

    ''' <summary>
    ''' Receives the object ID SimConnect assigns to a created object. Only the thermal request is
    ''' kept, so SendThermaltoFS can remove that thermal next time. CInt throws OverflowException
    ''' for an ID above Integer.MaxValue.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvObjectID(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)

        Select Case data.dwRequestID
            Case SimConnectEnums.DATA_REQUESTS.REQUEST_SENDTHERMAL
                LastThermalID = CInt(data.dwObjectID)

        End Select

    End Sub

    ''' <summary>
    ''' Dispatches per-object data replies by request ID. Each case casts the first element of
    ''' dwData to the struct type registered for that request, so a definition change in a helper
    ''' must keep the matching struct here in step.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSimobjectData(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)

        Select Case data.dwRequestID
            Case SimConnectEnums.DATA_REQUESTS.REQUEST_GENERAL
                Dim objstruct As SimConnectStructs.Struct1 = CType(data.dwData(0), SimConnectStructs.Struct1)
                RaiseEvent sendGeneralData(objstruct)
                ' A general-data reply with a title also marks the class connected, in case that
                ' reply is processed while mConnected is still False.
                If mConnected = False AndAlso objstruct.title Is Nothing = False Then
                    mConnected = True
                    RaiseEvent simConnected(mConnected)
                End If

            Case SimConnectEnums.DATA_REQUESTS.REQUEST_INSTRUMENTS
                Dim objstruct As SimConnectStructs.Struct3 = CType(data.dwData(0), SimConnectStructs.Struct3)
                RaiseEvent sendInstrumentData(objstruct)
                mAlt = CSng(objstruct.indicatedAltitude)

            Case SimConnectEnums.DATA_REQUESTS.REQUEST_ENVIRONMENT
                Dim objstruct As SimConnectStructs.Struct5 = CType(data.dwData(0), SimConnectStructs.Struct5)
                RaiseEvent sendEnvironmentData(objstruct)
                mLat = CSng(objstruct.latitude)
                mLong = CSng(objstruct.longitude)


            Case SimConnectEnums.DATA_REQUESTS.REQUEST_COMMS
                Dim objstruct As SimConnectStructs.Struct9 = CType(data.dwData(0), SimConnectStructs.Struct9)
                RaiseEvent sendCommsData(objstruct)


            Case SimConnectEnums.DATA_REQUESTS.REQUEST_CONTROLS
                ' The controls reply is only cached, not raised as an event. The SendRotation
                ' methods read this cache to decide whether the pilot is holding the controls.
                Me.SimpleControls = CType(data.dwData(0), SimConnectStructs.Struct18)


            ' Request IDs with no case here, including those of the other SimObject reply types,
            ' are reported as text and otherwise dropped.
            Case Else
                RaiseEvent sendSimconnectMessage("Sim Msg: Unknown request ID: " & data.dwRequestID.ToString)
        End Select

    End Sub

    ''' <summary>
    ''' By-type replies carry data for requests covering more than one object. Only the aircraft and
    ''' ambient request IDs are handled, and any other ID is ignored without a message.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSimobjectDataBytype(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)

        Select Case CType(data.dwRequestID, SimConnectEnums.DATA_REQUESTS)
            Case SimConnectEnums.DATA_REQUESTS.REQUEST_AIRCRAFT
                Dim objStruct As SimConnectStructs.Struct11 = CType(data.dwData(0), SimConnectStructs.Struct11)
                RaiseEvent sendLocalAC(objStruct)

            Case SimConnectEnums.DATA_REQUESTS.REQUEST_AMBIENT
                Dim pStruct As SimConnectStructs.Struct12 = CType(data.dwData(0), SimConnectStructs.Struct12)
                RaiseEvent sendAmbient(pStruct)

        End Select

    End Sub

    Private Sub fsx_simconnect_OnRecvWxCloudState(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_CLOUD_STATE)

        Select Case CType(data.dwRequestID, SimConnectEnums.DATA_REQUESTS)
            Case SimConnectEnums.DATA_REQUESTS.REQUEST_CLOUD_STATE
                ' The cloud state grid is passed on as its raw data array, and it is not decoded
                ' here.
                RaiseEvent sendCloudState(data.rgbData)

        End Select

    End Sub
    ''' <summary>
    ''' Only replies to REQUEST_WEATHER are turned into a StructWeather, with just its METAR string
    ''' filled in from szMetar.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvWxObs(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_WEATHER_OBSERVATION)

        Dim oWx As SimConnectStructs.StructWeather

        Select Case CType(data.dwRequestID, SimConnectEnums.DATA_REQUESTS)
            Case SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER
                oWx = New SimConnectStructs.StructWeather
                oWx.METAR_Str = data.szMetar
                RaiseEvent sendWeatherData(oWx)
        End Select

    End Sub

    ''' <summary>
    ''' Set_HotKey must run first so that simHotKey holds the configured key before
    ''' MapInputEventToClientEvent binds it. The key's down and up both send EVENT_MENUHOTKEY, with
    ''' data 1 and 2. The menu item sends EVENT_MENUREQUEST with UserMenuID as its data.
    ''' </summary>
    Private Sub Register_Menu_Events()

        Dim UserMenuID As Integer = 1

        Set_HotKey()

        fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_MENUHOTKEY, "My.MenuRequest")
        fsx_simconnect.AddClientEventToNotificationGroup(SimConnectEnums.GROUP_ID.GROUP0, SimConnectEnums.EVENT_ID.EVENT_MENUHOTKEY, True)
        fsx_simconnect.SetNotificationGroupPriority(SimConnectEnums.GROUP_ID.GROUP0, SimConnect.SIMCONNECT_GROUP_PRIORITY_STANDARD)
        fsx_simconnect.MapInputEventToClientEvent(SimConnectEnums.INPUT_ID.INPUT0, simHotKey, SimConnectEnums.EVENT_ID.EVENT_MENUHOTKEY, 1, SimConnectEnums.EVENT_ID.EVENT_MENUHOTKEY, 2, True)
        fsx_simconnect.SetInputGroupState(SimConnectEnums.INPUT_ID.INPUT0, 1)
        fsx_simconnect.MenuAddItem("AS16 Weather Request", SimConnectEnums.EVENT_ID.EVENT_MENUREQUEST, UserMenuID)
        fsx_simconnect.SetInputGroupPriority(SimConnectEnums.INPUT_ID.INPUT0, SimConnect.SIMCONNECT_GROUP_PRIORITY_HIGHEST)

    End Sub
    ''' <summary>
    ''' Default menu hotkey, kept when the options file is missing, unreadable or has no usable
    ''' SimMenuHotKey line.
    ''' </summary>
    Dim simHotKey As String = "ctrl+F11"
    ''' <summary>
    ''' Scans the options file under the user's application data folder, one line at a time, and
    ''' stops at the first usable hotkey line.
    ''' </summary>
    Private Sub Set_HotKey()

        Dim strENVariable As String
        Dim FileName As String

        'read the menu hotkey from the options .cfg file
        strENVariable = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        strENVariable = System.IO.Path.Combine(strENVariable, "DraroFen\AS16_FSX\Options\FSXOptions.cfg")
        FileName = strENVariable

        ' FreeFile gives an unused legacy file number for the VB FileOpen, LineInput and EOF calls
        ' below.
        Dim FileNum As Integer = FreeFile()

        Dim lineStr As String

        If File.Exists(FileName) Then
            Try
                FileOpen(FileNum, FileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

                Do Until EOF(FileNum) ' Loop until end of file.

                    lineStr = LineInput(FileNum) ' read in a line of input
                    If lineStr IsNot Nothing Then
                        ' Lines of one character or less are skipped. Contains matches the key
                        ' anywhere in the line, not only at its start.
                        If lineStr.Length > 1 Then
                            If lineStr.Contains("SimMenuHotKey=") Then
                                Dim hotKeyArr() As String
                                hotKeyArr = lineStr.Split("="c)
                                ' Only a line that splits into exactly two parts is accepted. For
                                ' example, "SimMenuHotKey=shift+F10" gives "shift+F10", while a
                                ' value that itself contains "=" splits into three parts and is
                                ' skipped, and the search goes on. The value is not trimmed.
                                If hotKeyArr.Length = 2 Then
                                    simHotKey = hotKeyArr(1)
                                    Exit Do

                                End If

                            End If

                        End If
                    End If

                Loop
                FileClose(FileNum)
            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Dispatches subscribed system events and menu events by event ID. Pause state is cached in
    ''' mPaused before it is raised. IDs with no case are ignored.
    ''' </summary>
    Private Sub fsx_simconnect_OnReceiveEvent(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EVENT)

        Select Case data.uEventID
            Case SimConnectEnums.EVENT_ID.EVENT_SIMSTOP
                RaiseEvent simCrashed()

            Case SimConnectEnums.EVENT_ID.EVENT_LOCATIONCHANGED
                RaiseEvent LocationChanged()

            Case SimConnectEnums.EVENT_ID.EVENT_PAUSED  ' It's a pause event.
                mPaused = True
                RaiseEvent SimIsPaused(mPaused)

            Case SimConnectEnums.EVENT_ID.EVENT_UNPAUSED   ' It's an un-pause event.
                mPaused = False
                RaiseEvent SimIsPaused(mPaused)

            Case SimConnectEnums.EVENT_ID.EVENT_SIM
                ' This is the response to the subscribe to system state on Sim

                If data.dwData = 1 Then
                    RaiseEvent SimIsRunning(True)
                Else
                    RaiseEvent SimIsRunning(False)
                End If

            Case SimConnectEnums.EVENT_ID.EVENT_MENUREQUEST
                RaiseEvent MenuRequest()

            Case SimConnectEnums.EVENT_ID.EVENT_MENUPRESS
                ' The menu shown by SendTextMenu reports the user's choice through
                ' EVENT_MENUPRESS, and dwData carries the selection that is raised to the caller.
                RaiseEvent MenuPress(CInt(data.dwData))

            Case SimConnectEnums.EVENT_ID.EVENT_MENUHOTKEY
                RaiseEvent MenuRequest()

        End Select
    End Sub

    ''' <summary>
    ''' Filename-carrying system events. A flight plan activation passes the plan's file name to
    ''' FlightPlanLoaded.
    ''' </summary>
    Private Sub fsx_simconnect_OnReceiveEventFilename(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EVENT_FILENAME)

        Select Case CType(data.uEventID, SimConnectEnums.EVENT_ID)

            Case SimConnectEnums.EVENT_ID.EVENT_LOCATIONCHANGED

                RaiseEvent LocationChanged()

            Case SimConnectEnums.EVENT_ID.EVENT_FLIGHTPLANLOADED
                RaiseEvent FlightPlanLoaded(data.szFileName)

        End Select

    End Sub


    '-------------------- REQUEST / SEND METHODS --------------------'

    Public Sub SendTextMenu(ByVal menutext As String)
        ' Shows a text menu that stays open with no timeout (0). The user's choice comes back as
        ' EVENT_MENUPRESS through fsx_simconnect_OnReceiveEvent.
        If Me.fsx_simconnect Is Nothing = False Then
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.MENU, 0, SimConnectEnums.EVENT_ID.EVENT_MENUPRESS, menutext)
        End If
    End Sub

    Public Sub SendScrollMessage(ByVal messagestr As String)
        If Me.fsx_simconnect Is Nothing = False Then
            ' Prints white text on screen for 60 seconds.
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.PRINT_WHITE, 60, SimConnectEnums.EVENT_ID.EVENT_TEXT, messagestr)
        End If
    End Sub

    Public Sub SendPrintMessage(ByVal messagestr As String)
        If Me.fsx_simconnect Is Nothing = False Then
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.PRINT_WHITE, 60, SimConnectEnums.EVENT_ID.EVENT_TEXT, messagestr)
        End If
    End Sub

    ''' <summary>
    ''' Pumps messages once on demand. Callers that passed manualReceive True to connect must call
    ''' this regularly, because the timer is never started for them.
    ''' </summary>
    Public Sub MaualReceive()
        If fsx_simconnect Is Nothing = False Then
            Recieve()
        End If
    End Sub

    ''' <summary>
    ''' ReceiveMessage runs the registered handlers synchronously on this thread for each queued
    ''' message. A SimConnect failure, for example after the simulator has gone, is reported as text
    ''' and not rethrown.
    ''' </summary>
    Public Sub Recieve()

        If fsx_simconnect Is Nothing = False Then
            Try
                fsx_simconnect.ReceiveMessage()
            Catch ex As Exception
                RaiseEvent sendSimconnectMessage("Sim Error: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Decodes the lightsStates bit field into ten booleans on the caller's struct, which is passed
    ''' ByRef. Bit n goes to mLights(n), so a value of 5 (bits 0 and 2) turns on nav and landing
    ''' only.
    ''' </summary>
    Private Sub SetLights(ByRef value As SimConnectStructs.Struct2)
        '************************************************************************************************************************
        'FSX Aircraft Lights
        '************************************************************************************************************************
        Dim mCount As Integer
        Dim mLights(9) As Integer

        resetStruct(value)
        Dim x As Long = value.lightsStates
        For mCount = 0 To mLights.Length - 1
            ' Masking with 2^n and dividing by 2^n gives 0 or 1 for bit n. Bits above bit 9 are
            ' not examined.
            mLights(mCount) = CInt((x And CLng(Math.Pow(2, mCount))) / (Math.Pow(2, mCount)))
        Next

        value.navOn = mLights(0) <> 0
        value.beaconOn = mLights(1) <> 0
        value.landingOn = mLights(2) <> 0
        value.taxiOn = mLights(3) <> 0
        value.strobeOn = mLights(4) <> 0
        value.panelOn = mLights(5) <> 0
        value.recognitionOn = mLights(6) <> 0
        value.wingOn = mLights(7) <> 0
        value.logoOn = mLights(8) <> 0
        value.cabinOn = mLights(9) <> 0


    End Sub

    ''' <summary>
    ''' Clears all ten light flags on the caller's struct, which is passed ByRef.
    ''' </summary>
    Private Sub resetStruct(ByRef value As SimConnectStructs.Struct2)
        value.beaconOn = False
        value.cabinOn = False
        value.landingOn = False
        value.logoOn = False
        value.navOn = False
        value.panelOn = False
        value.recognitionOn = False
        value.strobeOn = False
        value.taxiOn = False
        value.wingOn = False
    End Sub

    ''' <summary>
    ''' Last REQUEST_CONTROLS reply. It is read by SendRotationZ, SendRotationX and SendRotationY to
    ''' hold back their writes while the pilot has the matching control deflected.
    ''' </summary>
    Private SimpleControls As SimConnectStructs.Struct18

    Public Sub SendRotationZ(ByVal s10 As SimConnectStructs.Struct10, ByVal wakeTurbulence As Boolean)

        ' Roll is only written when both ailerons are within 0.001 of neutral, so the pilot's own
        ' roll input is not overridden. A wakeTurbulence value of True forces the write.
        ' SimpleControls comes from REQUEST_CONTROLS replies and stays all zero until the first
        ' one arrives.
        If (Math.Abs(Me.SimpleControls.aileronLeftDeflection) <= 0.001 And Math.Abs(Me.SimpleControls.aileronRightDeflection) <= 0.001) Or wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(SimConnectEnums.DEFINITIONS.Struct10, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, s10)
        End If


    End Sub

    ''' <summary>
    ''' Pitch is written only when the elevator deflection is zero to within Double.Epsilon, in
    ''' effect exactly zero, which is far tighter than the 0.001 used for roll. A wakeTurbulence
    ''' value of True forces the write. There is no Nothing check, so a call without a connection
    ''' throws.
    ''' </summary>
    Public Sub SendRotationX(ByVal s10 As SimConnectStructs.Struct15, ByVal wakeTurbulence As Boolean)

        If Math.Abs(Me.SimpleControls.elevatorDeflection - 0) <= Double.Epsilon Or wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(SimConnectEnums.DEFINITIONS.Struct15, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, s10)
        End If


    End Sub

    Public Sub SendRotationY(ByVal s10 As SimConnectStructs.Struct16, ByVal wakeTurbulence As Boolean)

        ' Yaw is gated in the same way on rudder deflection being zero to within Double.Epsilon,
        ' unless wakeTurbulence is True.
        If Math.Abs(Me.SimpleControls.rudderDeflection - 0) <= Double.Epsilon Or wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(SimConnectEnums.DEFINITIONS.Struct16, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, s10)
        End If

    End Sub

    Public Sub SendCameraMove(ByVal s10 As SimConnectStructs.Struct17)

        ' Moves the camera by the given deltas and rotations relative to its current view. There
        ' is no Nothing check, so a call without a connection throws.
        fsx_simconnect.CameraSetRelative6DOF(s10.DeltaX, s10.DeltaY, s10.DeltaZ, s10.RotationX, s10.RotationY, s10.RotationZ)

    End Sub

    Public Sub SendTime(ByVal seconds As Integer)
        Try
            ' Transmits the scenery-refresh event mapped in MapClientEvents. The event data sent
            ' is 0, and errors are reported as text.
            fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.GENERAL_EVENTS.KEY_REFRESH_SCENERY, 0, SimConnectEnums.GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

        Catch ex As Exception
            RaiseEvent sendSimconnectMessage("Sim Error: " & ex.Message)
        End Try
    End Sub

    Public Sub SendExternalData(ByVal dir As Integer, ByVal speed As Integer, ByVal pws As Integer)
        ' Writes each Integer into its 4-byte client data area from initDataRequest, so other
        ' SimConnect clients reading those names see the new direction, speed and windshear
        ' values.
        fsx_simconnect.SetClientData(SimConnectEnums.CLIENT_DATA_IDS.DWCWINDDIR, SimConnectEnums.DEFINITIONS.Struct13, _
            SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, 0, dir)

        fsx_simconnect.SetClientData(SimConnectEnums.CLIENT_DATA_IDS.DWCWINDSPEED, SimConnectEnums.DEFINITIONS.Struct14, _
            SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, 0, speed)

        fsx_simconnect.SetClientData(SimConnectEnums.CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR, SimConnectEnums.DEFINITIONS.Struct17, _
            SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, 0, pws)

    End Sub

    Public Sub SendThermaltoFS(ByVal fpm As Integer, ByVal basealt As Integer, ByVal upperalt As Integer, ByVal range As Single, ByVal decay As Single, ByVal lat As Single, ByVal lon As Single)

        ' The previous thermal is removed first. LastThermalID is set only when the assigned-ID
        ' reply for REQUEST_SENDTHERMAL is received, so a second call made before that reply has
        ' been pumped cannot remove the first thermal.
        If LastThermalID <> -1 Then
            fsx_simconnect.WeatherRemoveThermal(CUInt(LastThermalID))
            LastThermalID = -1
        End If

        ' Height is upperalt minus basealt, for example 5000 - 1000 = 4000. The fpm value is
        ' converted from feet per minute to metres per second, so 600 fpm gives 600/60*0.3048 =
        ' 3.048, used for both the core and the sink rates. A range of 1000 gives 800 for the core
        ' size and 100 for the sink layer size.
        fsx_simconnect.WeatherCreateThermal(SimConnectEnums.DATA_REQUESTS.REQUEST_SENDTHERMAL, lat, lon, basealt, range, upperalt - basealt, CSng(fpm / 60 * 0.3048F), 0.1F, CSng(fpm / 60 * 0.3048F), 0.3F, range * 0.8F, 0.1F, range * 0.1F, 0.1F)

    End Sub

    ''' <summary>
    ''' Moves the user aircraft to a position with pitch and bank zeroed, optionally setting the
    ''' time first, and then sends the pause-on event.
    ''' </summary>
    Public Sub SetLocation(ByVal lat As Double, ByVal lon As Double, ByVal alt As Double, ByVal hdg As Double, ByVal spd As Double, ByVal year As Integer, ByVal day As Integer, ByVal hour As Integer)

        Dim locStruct As New SimConnectStructs.LocationStruct

        locStruct.latitude = lat
        locStruct.longitude = lon
        locStruct.altitude = alt
        locStruct.heading = hdg



        locStruct.speed = spd
        locStruct.pitch = 0
        locStruct.bank = 0

        Dim minute As Integer = 0

        ' A year of 1 means the time is left unchanged. Otherwise year, day and hour are sent and
        ' the minute is always set to 0. These events are transmitted before the position is
        ' written.
        If year <> 1 Then
            fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.EVENT_ID.EVENT_TIME_YEAR_SET, CUInt(year), SimConnectEnums.GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.EVENT_ID.EVENT_TIME_DAY_SET, CUInt(day), SimConnectEnums.GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.EVENT_ID.EVENT_TIME_HOUR_SET, CUInt(hour), SimConnectEnums.GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.EVENT_ID.EVENT_TIME_MINUTE_SET, CUInt(minute), SimConnectEnums.GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

        End If



        ' The position and speed are written in one SetDataOnSimObject call, using the location
        ' definition.
        fsx_simconnect.SetDataOnSimObject(SimConnectEnums.DEFINITIONS.LocationStuct, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, locStruct)

        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, SimConnectEnums.EVENT_ID.EVENT_PAUSE_ON, &HFFFFFFFFUI, SimConnectEnums.GROUP_ID.GROUP3, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

    End Sub

    '**************** Other Weather Before ***************
    Public Sub Request_LocalAC()
        ' Asks the helper for data on the surrounding aircraft. REQUEST_AIRCRAFT by-type replies
        ' are raised as sendLocalAC.
        mSimconnectOtherAircraft.requestData(fsx_simconnect)
    End Sub

    Public Sub Request_Ambient()
        ' The ambient definition is registered again on every call, immediately before the
        ' request. REQUEST_AMBIENT by-type replies are raised as sendAmbient.
        mSimconnectWx.RegisterAmbient(fsx_simconnect)
        mSimconnectWx.RequestAmbient(fsx_simconnect)
    End Sub

    ''' <summary>
    ''' Weather station calls are passed to the weather helper together with the current connection,
    ''' which may be Nothing.
    ''' </summary>
    Public Sub CreateStation(ByVal icaoid As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single)
        mSimconnectWx.CreateStation(Me.fsx_simconnect, icaoid, name, lat, lon, alt)
    End Sub

    Public Sub DeleteStation(ByVal icaoid As String)
        mSimconnectWx.DeleteStation(Me.fsx_simconnect, icaoid)
    End Sub


    Public Sub ClearWx(ByVal StationList As String(), ByVal dynrate As Integer)

        mSimconnectWx.ClearWx(Me.fsx_simconnect, StationList, dynrate)

    End Sub

    Public Sub RequestWx(ByVal ICAO As String)
        ' Unlike GetMETAR below, this first checks for a helper and a connection and does nothing
        ' if either is missing. Replies to REQUEST_WEATHER arrive through
        ' fsx_simconnect_OnRecvWxObs.
        If Me.mSimconnectWx IsNot Nothing And Me.fsx_simconnect IsNot Nothing Then
            mSimconnectWx.GetMETAR(fsx_simconnect, ICAO)
        End If
    End Sub

    Public Sub RequestWx(ByVal lat As Single, ByVal lon As Single)
        If Me.mSimconnectWx IsNot Nothing And Me.fsx_simconnect IsNot Nothing Then
            mSimconnectWx.GetMETAR(fsx_simconnect, lat, lon)
        End If

    End Sub

    ''' <summary>
    ''' Asks for the cloud state inside the given latitude, longitude and altitude box. A
    ''' REQUEST_CLOUD_STATE reply is raised as sendCloudState.
    ''' </summary>
    Public Sub RequestCloudState(ByVal minLat As Single, minLon As Single, minAlt As Single, maxLat As Single, maxLon As Single, maxAlt As Single)
        If Me.mSimconnectWx IsNot Nothing And Me.fsx_simconnect IsNot Nothing Then
            mSimconnectWx.GetCloudState(fsx_simconnect, minLat, minLon, minAlt, maxLat, maxLon, maxAlt)
        End If
    End Sub


    ''' <summary>
    ''' Passes a METAR and an optional seconds value to the weather helper. The default is 0.
    ''' </summary>
    Public Sub SendWeather(ByVal szMETAR As String, Optional ByVal Seconds As Integer = 0)
        mSimconnectWx.SendWeather(fsx_simconnect, szMETAR, Seconds)
    End Sub

    ''' <summary>
    ''' Same request as RequestWx without its checks, so the helper receives fsx_simconnect even
    ''' when it is Nothing.
    ''' </summary>
    Public Sub GetMETAR(ByVal ICAO As String)
        mSimconnectWx.GetMETAR(fsx_simconnect, ICAO)
    End Sub

    Public Sub GetMETAR(ByVal latitude As Single, ByVal longitude As Single)
        mSimconnectWx.GetMETAR(fsx_simconnect, latitude, longitude)
    End Sub

    ''' <summary>
    ''' Weather mode and dynamic-rate setters are passed straight to the weather helper with the
    ''' current connection.
    ''' </summary>
    Public Sub SetModeCustom()
        mSimconnectWx.SetModeCustom(fsx_simconnect)
    End Sub
    Public Sub SetModeTheme(ByVal name As String)
        mSimconnectWx.SetModeTheme(fsx_simconnect, name)
    End Sub
    Public Sub SetModeGlobal()
        mSimconnectWx.SetModeGlobal(fsx_simconnect)
    End Sub
    Public Sub SetModeServer()
        mSimconnectWx.SetModeServer(fsx_simconnect)
    End Sub
    Public Sub SetDynamicRate(ByVal dynrate As Integer)
        mSimconnectWx.SetDynamicRate(fsx_simconnect, dynrate)
    End Sub
    ''' <summary>
    ''' Returns the cached flag, not a live query. It becomes True on the open reply or the first
    ''' general-data reply with a title, and False in closeConnection.
    ''' </summary>
    Public Function RequestConnectedStatus() As Boolean
        Return mConnected
    End Function

    ''' <summary>
    ''' One handler for every helper's sendData event, so all their text reaches callers through
    ''' sendSimconnectMessage.
    ''' </summary>
    Private Sub mSimconnectComponents_sendData(ByVal value As String) Handles mSimconnectBaseData.sendData, mSimconnectEnvironment.sendData, mSimconnectInstruments.sendData, mSimconnectComms.sendData, mSimconnectWx.sendData, mSimconnectOtherAircraft.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

End Class
