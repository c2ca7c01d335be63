''' <summary>
''' Checks SimConnect_Main's weather calls against World's stations, modes and thermals. The
''' constructor connects for every test and collects each METAR reply. Each test then creates
''' stations, sends weather or makes requests, and calls Recieve before reading Metars, Messages or
''' World.
''' </summary>
Public Class WeatherTests
    Inherits SimTest

    Private ReadOnly Metars As New List(Of String)

    Public Sub New()
        AddHandler Sim.sendWeatherData, Sub(data) Metars.Add(data.METAR_Str)
        Connect()
    End Sub

    Private Sub CreateSeattlePortlandAndBoeingField()
        Sim.CreateStation("KSEA", "Seattle", 47.45, -122.31, 433)
        Sim.CreateStation("KPDX", "Portland", 45.59, -122.6, 31)
        Sim.CreateStation("KBFI", "Boeing Field", 47.53, -122.3, 21)
    End Sub

    <Fact>
    Public Sub StationsAreCreatedAndDeletedAndAnUnknownOneIsRefused()
        Sim.CreateStation("KSEA", "Seattle", 47.45, -122.31, 433)
        Assert.Equal("Seattle", World.Stations("KSEA").Name)

        ' The second delete names a station already gone, so it is refused with an exception once
        ' received.
        Sim.DeleteStation("KSEA")
        Sim.DeleteStation("KSEA")
        Sim.Recieve()

        Assert.Empty(World.Stations)
        Assert.Contains("Sim Msg: Exception received: SIMCONNECT_EXCEPTION_WEATHER_UNABLE_TO_REMOVE_STATION", Messages)
    End Sub

    <Fact>
    Public Sub MetarsSentComeBackByStationAndByNearestPosition()
        CreateSeattlePortlandAndBoeingField()
        Sim.SendWeather("KSEA 161153Z 18012KT 10SM FEW035 09/04 A3002")
        Sim.SendWeather("KPDX 161153Z 20008KT 10SM OVC020 11/07 A2998", 60)

        ' Five requests give four replies. At 45.6, −122.5 the nearest is KPDX. At 47.5, −122.3,
        ' KBFI is about 3.3 km away and KSEA about 5.6 km, yet the reply is KSEA, because KBFI has
        ' no METAR. Asking for KBFI by name raises the exception instead.
        Sim.RequestWx("KSEA")
        Sim.GetMETAR("KPDX")
        Sim.RequestWx(45.6, -122.5)
        Sim.GetMETAR(47.5, -122.3)
        Sim.RequestWx("KBFI")
        Sim.Recieve()

        Assert.Equal({"KSEA", "KPDX", "KPDX", "KSEA"}, Metars.Select(Function(m) m.Split(" "c)(0)))
        Assert.Equal("KPDX 161153Z 20008KT 10SM OVC020 11/07 A2998", Metars(1))
        Assert.Contains("Sim Msg: Exception received: SIMCONNECT_EXCEPTION_WEATHER_UNABLE_TO_GET_OBSERVATION", Messages)
    End Sub

    <Fact>
    Public Sub ClearWxSetsModeAndRateAndClearsEachListedStation()
        Sim.SendWeather("KSEA 161153Z 18012KT 10SM BKN035 09/04 A3002")

        ' The listed ids come back as four-character keys: XYZ gains a trailing Z and $AB becomes
        ' 9ABZ.
        Sim.ClearWx({"KSEA", "$AB", "XYZ"}, 4)

        Assert.Equal("custom", World.WeatherMode)
        Assert.Equal(4UI, World.DynamicUpdateRate)
        Assert.Equal("KSEA 000000Z 00000KT&D305NG 100KM CLR 15/7 Q1013", World.Stations("KSEA").Metar)
        Assert.Equal({"KSEA", "9ABZ", "XYZZ"}, World.Stations.Keys)

        World.WeatherMode = ""
        ' Nothing clears no station but sets the mode and rate again.
        Sim.ClearWx(Nothing, 2)
        Assert.Equal(("custom", 2UI, 3), (World.WeatherMode, World.DynamicUpdateRate, World.Stations.Count))
    End Sub

    <Fact>
    Public Sub CloudStateMarksTheCellOfEachCloudyStationInsideTheBox()
        CreateSeattlePortlandAndBoeingField()
        Sim.SendWeather("KSEA 161153Z 18012KT 10SM BKN035 09/04 A3002")
        Sim.SendWeather("KBFI 161153Z 18012KT 10SM CLR 09/04 A3002")
        Sim.SendWeather("KPDX 161153Z 20008KT 10SM OVC020 11/07 A2998")
        Dim grid As Object() = Nothing
        AddHandler Sim.sendCloudState, Sub(value) grid = value

        ' The box from 47 to 48 latitude and −123 to −122 longitude is cut into 64×64 cells.
        ' KSEA's 47.45 gives row floor(0.45×64) = 28 and its −122.31 gives column floor(0.69×64) =
        ' 44, so the index is 1836. KBFI is clear and KPDX lies outside the box.
        Sim.RequestCloudState(47, -123, 0, 48, -122, 10000)
        Sim.Recieve()

        Assert.Equal(64 * 64, grid.Length)
        Dim cloudy = Enumerable.Range(0, grid.Length).Where(Function(i) CByte(grid(i)) <> 0)
        Assert.Equal({28 * 64 + 44}, cloudy)
    End Sub

    <Fact>
    Public Sub ModesAndDynamicRateReachTheWorld()
        Sim.SetModeTheme("Stormy")
        Assert.Equal(("theme", "Stormy"), (World.WeatherMode, World.WeatherTheme))
        ' Server mode without arguments leaves port 0 and 60 seconds.
        Sim.SetModeServer()
        Assert.Equal(("server", 0UI, 60UI), (World.WeatherMode, World.ServerPort, World.ServerSeconds))
        Sim.SetModeGlobal()
        Assert.Equal("global", World.WeatherMode)
        Sim.SetModeCustom()
        Assert.Equal("custom", World.WeatherMode)
        Sim.SetDynamicRate(5)
        Assert.Equal(5UI, World.DynamicUpdateRate)
    End Sub

    <Fact>
    Public Sub EachThermalReplacesTheLastWithTheCodesParameters()
        Sim.SendThermaltoFS(300, 1000, 2000, 500, 0.5, 46, -121)
        Sim.Recieve()

        Sim.SendThermaltoFS(600, 2000, 5000, 1000, 0.5, 47, -122)
        Sim.Recieve()

        ' Only the second thermal remains, and its values are compared to three decimal places.
        Dim thermal = Assert.Single(World.Thermals).Value
        Dim expected = {47, -122, 2000, 1000, 3000, 3.048, 0.1, 3.048, 0.3, 800, 0.1, 100, 0.1}
        For i = 0 To expected.Length - 1
            Assert.Equal(expected(i), thermal(i), 3)
        Next
    End Sub

End Class
