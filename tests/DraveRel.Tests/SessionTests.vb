''' <summary>
''' Runs SimConnect_Main through whole sessions against World: connecting, system events, menus and
''' hotkeys, failures, moves, messages and disconnecting. Most tests connect through SimTest in
''' manual receive mode and call Recieve after each action so queued replies are handled. The tests
''' that pass False as connect's second argument rely instead on Pump turning the WinForms message
''' loop. World plays the simulator by firing events, pressing keys, answering menus or quitting.
''' The assertions read the events Sim raised, the state World recorded or the collected Messages.
''' </summary>
Public Class SessionTests
    Inherits SimTest

    ''' <summary>Runs the WinForms message loop until the condition holds or the time is up.</summary>
    Private Shared Sub Pump(condition As Func(Of Boolean), Optional seconds As Double = 5)
        ' Runs out of time silently, leaving the caller's assertion to report it; the 10 ms sleep
        ' keeps the loop from spinning.
        Dim endTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition() OrElse DateTime.Now > endTime
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub ConnectReceivesGeneralDataWithTheWorldsTitle()
        World.User("TITLE") = "Test Aircraft"
        ' Nullable, so if general data never arrives, .Value throws instead of comparing a default
        ' title.
        Dim general As SimConnectStructs.Struct1? = Nothing
        AddHandler Sim.sendGeneralData, Sub(data) general = data

        Connect()

        Assert.True(Sim.RequestConnectedStatus())
        Assert.Equal("Test Aircraft", general.Value.title)
    End Sub

    <Theory>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub OpeningAppliesTheConnectFlagsAndMapsTheGeneralEvents(customMode As Boolean, mapAircraftEvents As Boolean)
        Connect(customMode, mapAircraftEvents)

        ' Only these calls can reach World's sim events. Without the aircraft events mapped, the
        ' failure adds no TOGGLE_ entry. The last assertion checks that opening maps no event ID
        ' twice.
        Sim.SendTime(0)
        Sim.SendEvents(SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE1)
        Sim.Recieve()

        ' Without the custom flag the mode stays at the empty value Reset leaves.
        Assert.Equal(If(customMode, "custom", ""), World.WeatherMode)
        Assert.Equal(If(mapAircraftEvents, {"REFRESH_SCENERY", "TOGGLE_ENGINE1_FAILURE"}, {"REFRESH_SCENERY"}), World.SimEvents.Select(Function(e) e.Name))
        Assert.DoesNotContain("Sim Msg: Exception received: SIMCONNECT_EXCEPTION_EVENT_ID_DUPLICATE", Messages)
    End Sub

    <Fact>
    Public Sub AutomaticReceiveKeepsDataArrivingWhileTheMessageLoopRuns()
        Dim titles As New List(Of String)
        AddHandler Sim.sendGeneralData, Sub(data) titles.Add(data.title)
        World.User("TITLE") = "First"
        ' False as the second argument, unlike Connect's True, leaves receiving to the message
        ' loop; one manual Recieve still takes the first title.
        Sim.connect(False, False, False)
        Sim.Recieve()

        World.User("TITLE") = "Second"
        Pump(Function() titles.Contains("Second"))

        ' Distinct, since repeated data can carry the same title several times.
        Assert.Equal({"First", "Second"}, titles.Distinct())
    End Sub

    <Fact>
    Public Sub EachFailureTogglesItsOwnSimEvent()
        Connect(mapAircraftEvents:=True)

        ' Enum order fixes the order of the sim events, so the expected list follows the members
        ' one by one.
        For Each failure As Integer In [Enum].GetValues(GetType(SimConnect_Failures.enFailures))
            Sim.SendEvents(failure)
        Next

        Assert.Equal({"TOGGLE_ENGINE1_FAILURE", "TOGGLE_ENGINE2_FAILURE", "TOGGLE_ENGINE3_FAILURE", "TOGGLE_ENGINE4_FAILURE",
            "TOGGLE_ELECTRICAL_FAILURE", "TOGGLE_HYDRAULIC_FAILURE", "TOGGLE_TOTAL_BRAKE_FAILURE", "TOGGLE_PITOT_BLOCKAGE",
            "TOGGLE_STATIC_PORT_BLOCKAGE", "TOGGLE_VACUUM_FAILURE", "TOGGLE_AIRCRAFT_EXIT", "TOGGLE_JETWAY"}, World.SimEvents.Select(Function(e) e.Name))
        ' World turns a TOGGLE_ name from absent to True on its first event.
        Assert.True(World.Toggles("TOGGLE_JETWAY"))
    End Sub

    <Fact>
    Public Sub SetLocationMovesAndPausesAndSetsTheClockUnlessTheYearIsOne()
        World.Zulu = New DateTime(2026, 7, 4, 9, 45, 0)
        Dim paused As New List(Of Boolean)
        Dim general As SimConnectStructs.Struct1, environment As SimConnectStructs.Struct5
        AddHandler Sim.SimIsPaused, AddressOf paused.Add
        AddHandler Sim.sendGeneralData, Sub(data) general = data
        AddHandler Sim.sendEnvironmentData, Sub(data) environment = data
        Connect()

        ' Year 1 leaves the clock alone: 4 July 2026 09:45 reads back as day 4, month 7 and 9×3600
        ' + 45×60 = 35100 seconds.
        Sim.SetLocation(47.5, -122.25, 1200, 90, 0, 1, 32, 14)
        Sim.Recieve()
        Assert.Equal({47.5, -122.25, 1200, 90}, {environment.latitude, environment.longitude, environment.altitude, environment.heading})
        Assert.Equal({True}, paused)
        Assert.Equal({4, 7, 2026, 9 * 3600 + 45 * 60}, {general.simdatetime_day, general.simdatetime_month, general.simdatetime_year, general.simdatetime_time})

        ' Year 2025 moves the clock back one year, day 32 counts from 1 January to 1 February, and
        ' hour 14 with minutes at zero gives 14×3600 = 50400 seconds.
        Sim.SetLocation(47.5, -122.25, 1200, 90, 0, 2025, 32, 14)
        Sim.Recieve()
        Assert.Equal({1, 2, 2025, 14 * 3600}, {general.simdatetime_day, general.simdatetime_month, general.simdatetime_year, general.simdatetime_time})
    End Sub

    <Fact>
    Public Sub SystemEventsBecomeTheLibrarysEvents()
        Dim raised As New List(Of String)
        AddHandler Sim.SimIsPaused, Sub(value) raised.Add("paused " & value)
        AddHandler Sim.SimIsRunning, Sub(value) raised.Add("running " & value)
        AddHandler Sim.simCrashed, Sub() raised.Add("crashed")
        AddHandler Sim.LocationChanged, Sub() raised.Add("location")
        AddHandler Sim.FlightPlanLoaded, Sub(file) raised.Add("plan " & file)
        Connect()

        ' Each World action fires its system event at once, and the one Recieve below must yield
        ' one library event per system event in firing order.
        World.Paused = True
        World.Paused = False
        World.FireEvent("Sim", 1)
        World.FireEvent("Sim", 0)
        World.FireEvent("SimStop")
        World.FireEvent("PositionChanged")
        World.FireEvent("FlightPlanActivated", fileName:="KSEA-KPDX.pln")
        Sim.Recieve()

        Assert.Equal({"paused True", "paused False", "running True", "running False", "crashed", "location", "plan KSEA-KPDX.pln"}, raised)
    End Sub

    <Fact>
    Public Sub MenuItemHotkeyAndTextMenuReachTheCallerAndMessagesAreShown()
        Dim requests = 0
        Dim pressed As New List(Of Integer)
        AddHandler Sim.MenuRequest, Sub() requests += 1
        AddHandler Sim.MenuPress, AddressOf pressed.Add
        Connect()

        ' The menu item raises MenuRequest once, and the default hotkey ctrl+F11 raises it again,
        ' so requests only has to pass one.
        World.ChooseMenuItem("AS16 Weather Request")
        Sim.Recieve()
        Assert.Equal(1, requests)
        World.PressKeys("ctrl+F11")
        Sim.Recieve()
        Assert.True(requests > 1)

        ' Items are separated by null characters. World keeps the connection and event of the last
        ' MENU text, so AnswerMenu(2) returns as MenuPress with 2.
        Sim.SendTextMenu("Weather" & vbNullChar & "Clear" & vbNullChar & "Storm")
        World.AnswerMenu(2)
        Sim.Recieve()
        Sim.SendScrollMessage("scrolled")
        Sim.SendPrintMessage("printed")
        Assert.Equal({2}, pressed)
        Assert.Equal({"Weather" & vbNullChar & "Clear" & vbNullChar & "Storm", "scrolled", "printed"}, World.Texts.Select(Function(t) t.Text))
        Assert.Equal(SIMCONNECT_TEXT_TYPE.MENU, World.Texts(0).Type)
    End Sub

    <Theory>
    <InlineData("SimMenuHotKey=shift+F9", "shift+F9", "ctrl+F11")>
    <InlineData("SimMenuHotKey=shift=F9", "ctrl+F11", "shift=F9")>
    Public Sub HotkeyComesFromTheOptionsFileOnlyWhenItsLineSplitsInTwo(line As String, hotkey As String, otherKey As String)
        ' On .NET under Unix, ApplicationData follows XDG_CONFIG_HOME, so the options file goes to
        ' a random temp folder and not the user's profile.
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim savedConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Try
            Dim optionsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroFen\AS16_FSX\Options\FSXOptions.cfg")
            Directory.CreateDirectory(Path.GetDirectoryName(optionsFile))
            File.WriteAllLines(optionsFile, {"[Options]", line})
            Dim requests = 0
            AddHandler Sim.MenuRequest, Sub() requests += 1
            Connect()

            ' "SimMenuHotKey=shift+F9" splits into two parts, so shift+F9 replaces ctrl+F11.
            ' "SimMenuHotKey=shift=F9" splits into three, so the line is ignored and ctrl+F11
            ' stays the hotkey.
            World.PressKeys(otherKey)
            Sim.Recieve()
            Assert.Equal(0, requests)
            World.PressKeys(hotkey)
            Sim.Recieve()
            Assert.NotEqual(0, requests)
        Finally
            ' Restores the variable and removes the folder even when an assertion fails.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", savedConfigHome)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ComponentMessagesAndSimulatorExceptionsReachTheCaller()
        ' Before Connect, sending weather only reports that the sim is not connected.
        Sim.SendWeather("KSEA 161153Z 18012KT")
        Connect()
        ' Nothing draws the no-METAR message, the unmapped failure draws UNRECOGNIZED_ID, and the
        ' received Quit reads as the sim closing. Messages are checked for presence, not order.
        Sim.SendWeather(Nothing)
        Sim.SendEvents(SimConnect_Failures.enFailures.FAILURE_CORE_SIM_FAILURE_ENGINE1)
        Sim.Recieve()
        World.Quit()
        Sim.Recieve()
        Sim.Request_LocalAC()

        Assert.Contains("Unable to send METAR String to FS because FS is not connected", Messages)
        Assert.Contains("SimConnect Msg: Data request sent ...", Messages)
        Assert.Contains("No METAR to send - Enter a METAR string to the left before sending", Messages)
        Assert.Contains("Sim Msg: Exception received: SIMCONNECT_EXCEPTION_UNRECOGNIZED_ID", Messages)
        Assert.Contains("SimConnect Msg: FSX closed while this application was Connected!", Messages)
    End Sub

    <Fact>
    Public Sub QuitStopsTheSessionAndConnectOpensANewOneOnlyWhenNoneIsLeft()
        Dim connected As New List(Of Boolean)
        AddHandler Sim.simConnected, AddressOf connected.Add
        Sim.connect(False, False, False)
        Sim.Recieve()
        Assert.True(Sim.RequestConnectedStatus())

        World.Quit()
        Pump(Function() Not Sim.RequestConnectedStatus())
        ' Idles 1.2 s after the disconnect so that any reconnection would show up in connected.
        Pump(Function() False, 1.2)
        Assert.Equal({True, False}, connected)
        Assert.DoesNotContain(Messages, Function(m) m.StartsWith("Sim Error"))

        Sim.closeConnection()
        Sim.DisposeConnection()
        ' After closing and disposing, a fresh Connect succeeds.
        Connect()
        Assert.True(Sim.RequestConnectedStatus())

        ' Connecting while a session is open fails and leaves no connection object at all.
        Sim.connect(False, True, False)
        Assert.Contains(Messages, Function(m) m.StartsWith("Sim Msg: Failed to connect"))
        Assert.False(Sim.RequestConnectedStatus())
        Assert.Null(Sim.fsx_simconnect)

        ' With the sim not running, connecting fails as well.
        World.Running = False
        Messages.Clear()
        Sim.connect(False, True, False)
        Assert.Contains(Messages, Function(m) m.StartsWith("Sim Msg: Failed to connect"))
        Assert.Null(Sim.fsx_simconnect)
    End Sub

    <Fact>
    Public Sub WithoutKernel32CreateContextAnswersFalseAndActivateContextAZeroCookieWithItsError()
        ' On a system without kernel32, CreateContext fails, ActivateContext returns a zero cookie
        ' and errorCode holds a nonzero error.
        Dim helper As New SimConnect_ActivationContextHelper
        Dim errorCode As UInteger

        Assert.False(helper.CreateContext("SimConnect.manifest", Path.GetTempPath(), errorCode))
        Assert.Equal(IntPtr.Zero, helper.ActivateContext(errorCode))
        Assert.NotEqual(0UI, errorCode)
    End Sub

End Class
