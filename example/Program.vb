' The host's part, played against the simulator stand-in (stubs/SimConnect): it sets a title and a
' position in the world, connects through SimConnect_Main, receives, and prints what comes back.
Module Program

    Sub Main()
        World.User("TITLE") = "Example Cessna 172"
        World.User("PLANE LATITUDE") = 47.449
        World.User("PLANE LONGITUDE") = -122.309
        World.User("PLANE ALTITUDE") = 1500.0

        Dim sim As New SimConnect_Main("")
        AddHandler sim.sendSimconnectMessage, Sub(message) Console.WriteLine(message)
        AddHandler sim.sendGeneralData, Sub(data) Console.WriteLine("General data: title " & data.title)
        AddHandler sim.sendEnvironmentData, Sub(data) Console.WriteLine($"Environment data: latitude {data.latitude}, longitude {data.longitude}, altitude {data.altitude} ft")
        AddHandler sim.sendWeatherData, Sub(data) Console.WriteLine("METAR read back: " & data.METAR_Str)

        sim.connect(False, True, False)
        sim.Recieve()
        sim.SendWeather("KSEA 161153Z 18012KT 10SM FEW035 BKN250 09/04 A3002")
        sim.RequestWx("KSEA")
        sim.Recieve()
        sim.closeConnection()
        sim.DisposeConnection()
    End Sub

End Module
