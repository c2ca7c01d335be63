' Registers one large data layout and binds it to SimConnectStructs.Struct5. The layout covers
' position, attitude, wind, magnetic variation, time of day, weight, ATC strings, ground state,
' engines and simulation rate. RequestData asks for that layout on the user aircraft each second.
' RequestNearestWeather asks for an interpolated weather observation at a given point. Both
' request subs report through the sendData event. On the simulator-closed error code, both set the
' caller's ByRef connection to Nothing, so the caller must check for Nothing before reusing it.
#Region " Imports "

Imports Microsoft.FlightSimulator.SimConnect

#End Region

#Region " SimConnect Environment Class "

Public Class SimConnect_Environment

#Region " Declarations "

    ''' <summary>
    ''' Both request subs report through this event; RegisterEnvironmentDefs raises nothing.
    ''' </summary>
    Public Event sendData(ByVal value As String)

#End Region

#Region " Subs "

    ''' <summary>
    ''' Every variable goes into the single Struct5 definition, and SimConnect packs them in the
    ''' order added. This list must therefore match SimConnectStructs.Struct5 field by field, with
    ''' FLOAT32 read as Single and FLOAT64 as Double.
    ''' </summary>
    Friend Sub RegisterEnvironmentDefs(ByVal fsx_simconnect As SimConnect)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE ALT ABOVE GROUND", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' Heading, pitch and bank come as FLOAT32 here, while the true heading further down is
        ' FLOAT64, so the matching struct fields differ in width.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE HEADING DEGREES MAGNETIC", "degrees", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE PITCH DEGREES", "degrees", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "PLANE BANK DEGREES", "degrees", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "AMBIENT WIND VELOCITY", "Knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "AMBIENT WIND DIRECTION", "Degrees", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "MAGVAR", "Degrees", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "TIME OF DAY", "Enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' Ground altitude arrives in meters as a whole number, unlike the plane altitudes above,
        ' which come in feet as doubles.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "GROUND ALTITUDE", "meters", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "Plane Heading Degrees True", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "Total Weight", "pounds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "ATC ID", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "ATC MODEL", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "SIM ON GROUND", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "Ground Velocity", "knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "SURFACE TYPE", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "IS SLEW ACTIVE", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "ENGINE TYPE", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "NUMBER OF ENGINES", "Number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct5, "SIMULATION RATE", "Number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        ' Registration follows the last field so that replies to REQUEST_ENVIRONMENT can be read
        ' as Struct5.
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct5)(SimConnectEnums.DEFINITIONS.Struct5)

    End Sub

    ''' <summary>
    ''' Requires RegisterEnvironmentDefs to have run first; ByRef lets the catch block clear the
    ''' caller's connection variable.
    ''' </summary>
    Friend Sub RequestData(ByRef fsx_simconnect As SimConnect)

        Try

            ' Asks for Struct5 on the user aircraft each second under request ID
            ' REQUEST_ENVIRONMENT (2).
            fsx_simconnect.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_ENVIRONMENT, SimConnectEnums.DEFINITIONS.Struct5, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)

        Catch ex As Exception
            ' Only a message containing this code, matched without regard to case, counts as the
            ' simulator having closed, which clears the caller's connection. Any other exception
            ' is reported as a Sim Error. Unlike the other request subs, this one raises no text
            ' for the closed simulator.
            If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then

                If fsx_simconnect IsNot Nothing Then
                    fsx_simconnect = Nothing
                End If

            Else
                RaiseEvent sendData("Sim Error: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The observation comes back later, tagged with REQUEST_WEATHER (3), rather than as a return
    ''' value.
    ''' </summary>
    Friend Sub RequestNearestWeather(ByRef fsx_simconnect As SimConnect, ByVal latitude As Single, ByVal longitude As Single, ByVal altitude As Single)
        Try
            ' A request goes out only when both coordinates are nonzero. Latitude 47.5 with
            ' longitude 0 sends nothing and raises no message, and the same holds for any point on
            ' the equator or prime meridian.
            If latitude <> 0 And longitude <> 0 Then

                fsx_simconnect.WeatherRequestInterpolatedObservation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, latitude, longitude, altitude)

                ' Raised only after the call returns without an exception; it confirms the request
                ' was sent, not that a reply arrived.
                RaiseEvent sendData("SimConnect Msg: Request Nearest Wx sent ...")
            End If

        Catch ex As Exception
            If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then
                ' Closed-simulator handling matches RequestData except that this sub raises a
                ' message.
                RaiseEvent sendData("SimConnect Msg: FSX closed while XHangar Connected!")
                If fsx_simconnect IsNot Nothing Then
                    fsx_simconnect = Nothing
                End If

            Else
                RaiseEvent sendData("Sim Error: " & ex.Message)
            End If
        End Try

    End Sub

#End Region

End Class

#End Region
