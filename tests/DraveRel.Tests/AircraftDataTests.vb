''' <summary>
''' Checks the structures SimConnect_Main raises against what each test puts in World, and checks
''' its writes by reading World back. Tests set variables on the user aircraft or on added aircraft,
''' attach handlers that capture the raised structures, and call Connect from SimTest, which opens
''' the session and receives the first round of data. Each later request is followed by Recieve,
''' because in manual receive mode nothing is delivered until that call. Write tests call one Sim
''' method and then read World's variables, camera or client-data areas.
''' </summary>
Public Class AircraftDataTests
    Inherits SimTest

    ''' <summary>
    ''' Reads the array as name/value pairs; an odd count puts index i + 1 past the end. World's
    ''' dictionaries ignore case, so a repeated name in any casing overwrites the earlier value.
    ''' </summary>
    Private Shared Sub SetVariables(aircraft As Dictionary(Of String, Object), ParamArray namesAndValues As Object())
        For i = 0 To namesAndValues.Length - 1 Step 2
            aircraft(CStr(namesAndValues(i))) = namesAndValues(i + 1)
        Next
    End Sub

    <Fact>
    Public Sub DataRepliesCarryEveryFieldSetInTheWorld()
        ' ZULU variables are answered from World.Zulu, not the dictionary: 13:30:15 gives 13×3600
        ' + 30×60 + 15 = 48615 seconds, the expected simdatetime_time.
        World.Zulu = New DateTime(2026, 7, 4, 13, 30, 15)
        SetVariables(World.User, "TITLE", "Test Aircraft", "G FORCE", 1.5, "CANOPY OPEN", 25, "ELECTRICAL MASTER BATTERY", True,
            "AVIONICS MASTER SWITCH", True, "PAYLOAD STATION COUNT", 3, "TOTAL WEIGHT", 2400.5, "ATC ID", "N12345",
            "GROUND VELOCITY", 110.5, "AIRSPEED TRUE", 120.25, "AIRSPEED INDICATED", 115.75, "INDICATED ALTITUDE", 3500.5,
            "VERTICAL SPEED", -8.5, "STALL WARNING", True, "OVERSPEED WARNING", True, "SIM ON GROUND", True, "BRAKE PARKING INDICATOR", True,
            "PLANE LATITUDE", 47.25, "PLANE LONGITUDE", -122.5, "PLANE ALTITUDE", 3600.5, "PLANE ALT ABOVE GROUND", 3200.5,
            "PLANE HEADING DEGREES MAGNETIC", 270.5, "PLANE PITCH DEGREES", 2.5, "PLANE BANK DEGREES", -10.5, "AMBIENT WIND VELOCITY", 12.5,
            "AMBIENT WIND DIRECTION", 230.5, "MAGVAR", 15.5, "TIME OF DAY", 1, "GROUND ALTITUDE", 120, "PLANE HEADING DEGREES TRUE", 286.0,
            "ATC MODEL", "C172", "SURFACE TYPE", 4, "IS SLEW ACTIVE", True, "ENGINE TYPE", 2, "NUMBER OF ENGINES", 1, "SIMULATION RATE", 8,
            "COM ACTIVE FREQUENCY:1", 118.3, "COM ACTIVE FREQUENCY:2", 121.5, "COM RECIEVE ALL", True, "COM TRANSMIT:1", True,
            "COM TRANSMIT:2", True, "COM STATUS:1", 3, "COM STATUS:2", 4)
        ' These are value types, so a handler that never fires leaves defaults and the equality
        ' checks below fail.
        Dim general As SimConnectStructs.Struct1, instruments As SimConnectStructs.Struct3
        Dim environment As SimConnectStructs.Struct5, comms As SimConnectStructs.Struct9
        AddHandler Sim.sendGeneralData, Sub(data) general = data
        AddHandler Sim.sendInstrumentData, Sub(data) instruments = data
        AddHandler Sim.sendEnvironmentData, Sub(data) environment = data
        AddHandler Sim.sendCommsData, Sub(data) comms = data

        ' No request is made, so Connect's single Recieve must already deliver all four
        ' structures.
        Connect()

        ' Whole structures are compared, so every unlisted field must stay at its default; TOTAL
        ' WEIGHT and ATC ID each feed two structures.
        Assert.Equal(New SimConnectStructs.Struct1 With {.title = "Test Aircraft", .gForce = 1.5, .exitPctOpen = 25, .electronics = True,
            .avionics = True, .numStations = 3, .weight = 2400.5, .simdatetime_day = 4, .simdatetime_month = 7, .simdatetime_year = 2026,
            .simdatetime_time = 48615, .ATCID = "N12345"}, general)
        Assert.Equal(New SimConnectStructs.Struct3 With {.groundSpeed = 110.5, .airspeedTrue = 120.25, .airspeedIndicated = 115.75,
            .indicatedAltitude = 3500.5, .verticalSpeed = -8.5, .stallWarning = True, .overspeedWarning = True, .simOnGround = True,
            .ParkingBrake = True}, instruments)
        Assert.Equal(New SimConnectStructs.Struct5 With {.latitude = 47.25, .longitude = -122.5, .altitude = 3600.5, .altitudeAboveGround = 3200.5,
            .heading = 270.5, .pitch = 2.5, .bank = -10.5, .windSpeed = 12.5, .windDirection = 230.5, .magVar = 15.5, .timeOfDay = 1,
            .groundaltitude = 120, .trueheading = 286, .TotalWeight = 2400.5, .ATCID = "N12345", .ATCMODEL = "C172", .SimOnGround = True,
            .GroundVelocity = 110.5, .SurfaceType = 4, .SlewActive = True, .EngineType = 2, .EngineNumber = 1, .SimulationRate = 8}, environment)
        Assert.Equal(New SimConnectStructs.Struct9 With {.com1frequency = 118.3, .com2frequency = 121.5, .comreceiveall = True,
            .com1transmit = True, .com2transmit = True, .com1status = 3, .com2status = 4}, comms)
    End Sub

    <Fact>
    Public Sub AmbientWindArrivesAsDirectionAndSpeedOnEveryCall()
        SetVariables(World.User, "AMBIENT WIND DIRECTION", 240, "AMBIENT WIND VELOCITY", 15)
        Dim winds As New List(Of SimConnectStructs.Struct12)
        AddHandler Sim.sendAmbient, AddressOf winds.Add
        Connect()

        ' Each request gets its own Recieve, and two requests must give two identical replies.
        Sim.Request_Ambient() : Sim.Recieve()
        Sim.Request_Ambient() : Sim.Recieve()

        Assert.Equal(2, winds.Count)
        Assert.All(winds, Sub(wind) Assert.Equal(New SimConnectStructs.Struct12 With {.AmbWindDir = 240, .AmbWindSpd = 15}, wind))
    End Sub

    <Fact>
    Public Sub LocalAircraftAreReportedWithTheirOwnValuesWithinTheRadiusOnly()
        SetVariables(World.User, "PLANE LATITUDE", 47.0, "PLANE LONGITUDE", -122.0, "ATC ID", "USER")
        ' NEAR is 0.01° north of the user, about 6371000 × 0.01 × π/180 ≈ 1112 m by the
        ' great-circle formula, while FAR is a full degree away, about 111 km.
        SetVariables(World.AddAircraft(), "PLANE LATITUDE", 47.01, "PLANE LONGITUDE", -122.0, "PLANE HEADING DEGREES TRUE", 90.5,
            "GROUND ALTITUDE", 300.5, "PLANE ALTITUDE", 2500.5, "SIM ON GROUND", True, "TOTAL WEIGHT", 150000.5, "WING SPAN", 117.5,
            "ATC ID", "NEAR", "ATC TYPE", "BOEING", "ATC MODEL", "B737", "GROUND VELOCITY", 180.5, "ENGINE TYPE", 1)
        SetVariables(World.AddAircraft(), "PLANE LATITUDE", 48.0, "PLANE LONGITUDE", -122.0, "ATC ID", "FAR")
        Dim aircraft As New List(Of SimConnectStructs.Struct11)
        AddHandler Sim.sendLocalAC, AddressOf aircraft.Add
        Connect()

        Sim.Request_LocalAC()
        Sim.Recieve()

        ' The user aircraft is reported first, then NEAR, and FAR not at all.
        Assert.Equal({"USER", "NEAR"}, aircraft.Select(Function(a) a.LAC_ATCID))
        Assert.Equal(New SimConnectStructs.Struct11 With {.LAC_latitude = 47.01, .LAC_longitude = -122.0, .LAC_trueheading = 90.5,
            .LAC_groundaltitude = 300.5, .LAC_altitude = 2500.5, .LAC_simonground = True, .LAC_weight = 150000.5, .LAC_wingSpan = 117.5,
            .LAC_ATCID = "NEAR", .LAC_ATC_TYPE = "BOEING", .LAC_ATC_MODEL = "B737", .LAC_GroundSpeed = 180.5, .LAC_EngineType = 1}, aircraft(1))
    End Sub

    <Fact>
    Public Sub EachRotationIsWrittenOnlyWhileItsControlIsAtNeutralOrForWakeTurbulence()
        Connect()
        ' All three axes get the same value, and World is read straight back, so the value each
        ' axis holds shows which write landed.
        Dim rotate = Function(value As Double, wakeTurbulence As Boolean) As Object()
                         Sim.SendRotationX(New SimConnectStructs.Struct15 With {.RotationX = value}, wakeTurbulence)
                         Sim.SendRotationY(New SimConnectStructs.Struct16 With {.RotationY = value}, wakeTurbulence)
                         Sim.SendRotationZ(New SimConnectStructs.Struct10 With {.RotationZ = value}, wakeTurbulence)
                         Return {World.User("ROTATION VELOCITY BODY X"), World.User("ROTATION VELOCITY BODY Y"), World.User("ROTATION VELOCITY BODY Z")}
                     End Function

        Assert.Equal({1.0, 1.0, 1.0}, rotate(1.0, False))

        ' Aileron off neutral blocks only the Z write: X and Y take 2.0 while Z keeps 1.0. Recieve
        ' brings the new deflection in before the writes.
        SetVariables(World.User, "AILERON LEFT DEFLECTION", 0.2)
        Sim.Recieve()
        Assert.Equal({2.0, 2.0, 1.0}, rotate(2.0, False))

        ' Aileron back at 0 frees Z, while elevator and rudder off neutral hold X and Y at 2.0.
        SetVariables(World.User, "AILERON LEFT DEFLECTION", 0.0, "ELEVATOR DEFLECTION", 0.1, "RUDDER DEFLECTION", -0.1)
        Sim.Recieve()
        Assert.Equal({2.0, 2.0, 3.0}, rotate(3.0, False))
        ' With wake turbulence every axis is written whatever the controls show.
        Assert.Equal({4.0, 4.0, 4.0}, rotate(4.0, True))
        ' Skipped writes must not surface as a simulator exception.
        Assert.DoesNotContain(Messages, Function(m) m.Contains("EXCEPTION"))
    End Sub

    <Fact>
    Public Sub EachLightFlagHoldsItsOwnBitSoCombinedFlagsDecodeApart()
        ' GetValues lists members in ascending order, so the nonzero members must be exactly 1, 2,
        ' 4 … 512, ten single bits with no gaps or repeats.
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(bit) 1 << bit),
            [Enum].GetValues(GetType(SimConnectEnums.LIGHT_STATES)).Cast(Of Integer)().Where(Function(flag) flag <> 0))
    End Sub

    <Fact>
    Public Sub CameraMoveReachesTheWorldsCamera()
        Connect()

        ' The three deltas and three rotations must land in Camera in the order x, y, z, pitch,
        ' bank, heading.
        Sim.SendCameraMove(New SimConnectStructs.Struct17 With {.DeltaX = 1, .DeltaY = 2, .DeltaZ = 3, .RotationX = 4, .RotationY = 5, .RotationZ = 6})

        Assert.Equal(New Single() {1, 2, 3, 4, 5, 6}, World.Camera)
    End Sub

    <Fact>
    Public Sub ExternalDataFillsTheNamedClientDataAreas()
        Connect()

        Sim.SendExternalData(270, 25, 1)

        ' Each argument fills its own named area; the first four bytes of each are read back as a
        ' 32-bit integer.
        Assert.Equal({270, 25, 1}, {"ASADWCWindDirection", "ASADWCWindSpeed", "ASAPREDICTIVEWINDSHEAR"}.Select(Function(name) BitConverter.ToInt32(World.ClientData(name), 0)))
    End Sub

End Class
