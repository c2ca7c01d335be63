#Region " Imports "

Imports Microsoft.FlightSimulator.SimConnect

#End Region

''' <summary>
''' Registers the Struct9 definition and asks the simulator for the radio data every second.
''' Closing of the simulator is reported as text through sendData.
''' </summary>
Public Class SimConnect_Comms

#Region " Declarations "

    Public Event sendData(ByVal value As String)

#End Region

#Region " Subs "

    ''' <summary>
    ''' Fields are filled into SimConnectStructs.Struct9 in the order they are added here.
    ''' </summary>
    Friend Sub RegisterCommDataDefs(ByVal fsx_simconnect As SimConnect)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM ACTIVE FREQUENCY:1", "MHz", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM ACTIVE FREQUENCY:2", "MHz", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM RECIEVE ALL", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM TRANSMIT:1", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM TRANSMIT:2", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM STATUS:1", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct9, "COM STATUS:2", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct9)(SimConnectEnums.DEFINITIONS.Struct9)

    End Sub

    Friend Sub requestData(ByRef fsx_simconnect As SimConnect)
        Try
            ' The same one-second, no-limit request as the other data, tagged REQUEST_COMMS.
            fsx_simconnect.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_COMMS, SimConnectEnums.DEFINITIONS.Struct9, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)

        Catch ex As Exception
            If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then
                RaiseEvent sendData("SimConnect Msg: FSX closed while ASE Connected!")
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
