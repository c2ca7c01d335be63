#Region " Imports "

Imports Microsoft.FlightSimulator.SimConnect

#End Region

''' <summary>
''' Registers the Struct11 definition and asks the simulator for the aircraft around the user's.
''' Closing of the simulator is reported as text through sendData.
''' </summary>
Public Class SimConnect_OtherAircraft

#Region " Declarations "

    Public Event sendData(ByVal value As String)

#End Region

#Region " Subs "

    ''' <summary>
    ''' Fields are filled into SimConnectStructs.Struct11 in the order they are added here, each with
    ''' the size of its LAC_ field.
    ''' </summary>
    Friend Sub RegisterOtherAircraft(ByVal fsx_simconnect As SimConnect)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "PLANE HEADING DEGREES TRUE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "GROUND ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "PLANE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "SIM ON GROUND", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "TOTAL WEIGHT", "pounds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "WING SPAN", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "ATC ID", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "ATC TYPE", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "ATC MODEL", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "GROUND VELOCITY", "knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' The smallest integer entry is INT32. LAC_EngineType is the last field and one byte, so it
        ' takes the entry's low byte, which holds the whole enum value.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct11, "ENGINE TYPE", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct11)(SimConnectEnums.DEFINITIONS.Struct11)

    End Sub

    Friend Sub requestData(ByRef fsx_simconnect As SimConnect)
        Try
            ' One reply for each aircraft within 5000 metres of the user aircraft, tagged
            ' REQUEST_AIRCRAFT.
            fsx_simconnect.RequestDataOnSimObjectType(SimConnectEnums.DATA_REQUESTS.REQUEST_AIRCRAFT, SimConnectEnums.DEFINITIONS.Struct11, 5000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)

        Catch ex As Exception
            If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then
                RaiseEvent sendData("SimConnect Msg: FSX closed while this application was Connected!")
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
