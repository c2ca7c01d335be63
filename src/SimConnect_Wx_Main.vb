' Wraps SimConnect weather and ambient-wind calls, with every method taking the connection as a
' parameter instead of storing it. RegisterAmbient must run once before RequestAmbient, because
' the request refers to the Struct12 definition that it builds. Replies to the requests arrive
' through SimConnect's own message handling, not from these methods. Status and error text leaves
' the class only through the sendData event.
Imports Microsoft.FlightSimulator.SimConnect

Public Class SimConnect_Wx_Main
    ''' <summary>
    ''' Carries readable status and error messages to whatever listens.
    ''' </summary>
    Public Event sendData(ByVal value As String)

    Friend Sub RegisterAmbient(ByVal fsx_simconnect As SimConnect)
        ' Fields are added in this order as INT32, so Struct12 must hold direction then velocity
        ' as matching integers.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct12, "AMBIENT WIND DIRECTION", "degrees", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct12, "AMBIENT WIND VELOCITY", "knots", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct12)(SimConnectEnums.DEFINITIONS.Struct12)
    End Sub

    ''' <summary>
    ''' The parameter is ByRef so that setting it to Nothing in the catch replaces the caller's
    ''' variable.
    ''' </summary>
    Friend Sub RequestAmbient(ByRef fsx_simconnect As SimConnect)
        Try
            ' Asks for Struct12 from aircraft within a 5000-metre radius; the reply is tagged
            ' REQUEST_AMBIENT.
            fsx_simconnect.RequestDataOnSimObjectType(SimConnectEnums.DATA_REQUESTS.REQUEST_AMBIENT, SimConnectEnums.DEFINITIONS.Struct12, 5000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)
        Catch ex As Exception
            ' This error code is reported as the simulator having closed, and the caller's
            ' connection is cleared; any other exception is reported as a Sim Error.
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

    Public Sub ClearWx(ByVal fsx_simconnect As SimConnect, ByVal StationList As String(), dynrate As Integer)
        ' Custom mode is set on both sides of the rate change, so the last mode call before the
        ' observations below is custom.
        SetModeCustom(fsx_simconnect)
        fsx_simconnect.WeatherSetDynamicUpdateRate(CType(dynrate, UInteger))
        SetModeCustom(fsx_simconnect)

        If StationList Is Nothing Then Exit Sub
        Dim TmpStr As String = Nothing
        ' A Nothing list exits above after the mode and rate are set; an empty array gives UBound
        ' -1, so the loop does not run.
        For i As Int64 = 0 To UBound(StationList)
            If StationList(i).StartsWith("$") Then
                TmpStr = "9" + StationList(i).Substring(1)
            Else
                TmpStr = StationList(i)
            End If

            ' Trace: "$AB" becomes "9AB", and since its length is 3 it becomes "9ABZ".
            If TmpStr.Length = 3 Then TmpStr = TmpStr + "Z"
            ' Every listed station gets the same fixed calm METAR, applied with a 0-second
            ' transition.
            fsx_simconnect.WeatherSetObservation(0, TmpStr + " 000000Z 00000KT&D305NG 100KM CLR 15/7 Q1013")
        Next
    End Sub

    Public Sub GetMETAR(ByVal fsx_simconnect As SimConnect, ByVal ICAO As String)
        If ICAO IsNot Nothing And fsx_simconnect IsNot Nothing Then
            ' Both GetMETAR overloads use REQUEST_WEATHER, so their replies arrive under one
            ' request id.
            fsx_simconnect.WeatherRequestObservationAtStation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, ICAO)
        End If
    End Sub

    Public Sub GetMETAR(ByVal fsx_simconnect As SimConnect, ByVal latitude As Single, ByVal longitude As Single)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherRequestObservationAtNearestStation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, latitude, longitude)
        End If
    End Sub

    Public Sub GetCloudState(ByVal fsx_simconnect As SimConnect, ByVal minLat As Single, ByVal minLon As Single, ByVal minAlt As Single, ByVal maxLat As Single, ByVal maxLon As Single, ByVal maxAlt As Single)
        If fsx_simconnect IsNot Nothing Then
            ' The box runs from the min to the max latitude, longitude and altitude, with the last
            ' argument passed as 0.
            fsx_simconnect.WeatherRequestCloudState(SimConnectEnums.DATA_REQUESTS.REQUEST_CLOUD_STATE, minLat, minLon, minAlt, maxLat, maxLon, maxAlt, 0)
        End If
    End Sub

    Public Sub SendWeather(ByVal fsx_simconnect As SimConnect, ByVal szMETAR As String, Optional Seconds As Integer = 0)
        If szMETAR IsNot Nothing And fsx_simconnect IsNot Nothing Then
            ' Seconds must not be negative, because CUInt throws OverflowException on a negative
            ' value.
            fsx_simconnect.WeatherSetObservation(CUInt(Seconds), szMETAR)
        Else
            ' When both the connection and the METAR are missing, the not-connected message is the
            ' one raised.
            If fsx_simconnect Is Nothing Then
                RaiseEvent sendData("Unable to send METAR String to FS because FS is not connected")
            Else
                RaiseEvent sendData("No METAR to send - Enter a METAR string to the left before sending")
            End If
        End If
    End Sub

    Public Sub SetModeCustom(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeCustom()
        End If
    End Sub

    Public Sub SetModeTheme(ByVal fsx_simconnect As SimConnect, ByVal name As String)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeTheme(name)
        End If
    End Sub

    Public Sub SetModeGlobal(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeGlobal()
        End If
    End Sub

    Public Sub SetModeServer(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeServer(0, 60)
        End If
    End Sub

    Public Sub SetDynamicRate(ByVal fsx_simconnect As SimConnect, ByVal dynrate As Integer)
        ' Unlike the mode setters there is no Nothing check here, and a negative dynrate makes the
        ' UInteger conversion throw.
        fsx_simconnect.WeatherSetDynamicUpdateRate(CType(dynrate, UInteger))
    End Sub

    Public Sub CreateStation(ByVal fsx_simconnect As SimConnect, ByVal icaoid As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single)
        ' Creating and removing stations both use REQUEST_PS, so their replies share one request
        ' id.
        fsx_simconnect.WeatherCreateStation(SimConnectEnums.DATA_REQUESTS.REQUEST_PS, icaoid, name, lat, lon, alt)
    End Sub

    Public Sub DeleteStation(ByVal fsx_simconnect As SimConnect, ByVal icaoid As String)
        fsx_simconnect.WeatherRemoveStation(SimConnectEnums.DATA_REQUESTS.REQUEST_PS, icaoid)
    End Sub

End Class
