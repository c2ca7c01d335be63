' RegisterInstrumentDefs must run on a connection before RequestData, because the requests name
' definition IDs that only describe data once their fields are added and, for Struct3 and
' Struct18, a receiving structure is registered. Both requests target the user aircraft. The
' replies arrive through the connection's own receive handling, not through this class. The three
' rotation definitions are built here but are neither requested nor bound to a structure in this
' class.
Imports Microsoft.FlightSimulator.SimConnect
''' <summary>
''' Registers the Struct3 and Struct18 definitions and the rotations that Struct18 guards, starts the
''' periodic requests and reports progress through sendData.
''' </summary>
Public Class SimConnect_Instruments
	''' <summary>
	''' Carries only text status messages, raised on both success and failure of RequestData.
	''' </summary>
	Public Event sendData(ByVal value As String)

	Friend Sub RegisterInstrumentDefs(fsx_simconnect As SimConnect)
		' ******* Ready for Struct3 to be populated *******
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "Ground Velocity", "knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		' Entries are appended in call order, and each fills the next Struct3 field. Reordering or
		' inserting a call without changing the structure shifts every later field.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "AIRSPEED TRUE", "Knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "AIRSPEED INDICATED", "Knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		' FLOAT64 to match the Double indicatedAltitude. The other speeds are FLOAT32 to match
		' their Singles.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "INDICATED ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "VERTICAL SPEED", "feet per second", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		' "bool" values sent as INT32 fill the 4-byte marshaled Boolean fields.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "STALL WARNING", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "OVERSPEED WARNING", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "SIM ON GROUND", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct3, "BRAKE PARKING INDICATOR", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		' Binds Struct3 as the type that replies for this definition are unmarshaled into.
		fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct3)(SimConnectEnums.DEFINITIONS.Struct3)

		' Four FLOAT64 radians entries, in the same order as Struct18's four Doubles.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct18, "AILERON RIGHT DEFLECTION", "Radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct18, "AILERON LEFT DEFLECTION", "Radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct18, "RUDDER DEFLECTION", "Radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct18, "ELEVATOR DEFLECTION", "Radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct18)(SimConnectEnums.DEFINITIONS.Struct18)
		' The rotations that SimConnect_Main writes while these controls are at neutral.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct15, "ROTATION VELOCITY BODY X", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		' Each of these definitions holds one FLOAT64: X goes to Struct15, Y to Struct16 and Z to
		' Struct10. None is followed by RegisterDataDefineStruct here.
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct16, "ROTATION VELOCITY BODY Y", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
		fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct10, "ROTATION VELOCITY BODY Z", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
	End Sub

	''' <summary>
	''' ByRef so that setting the connection to Nothing in the Catch clears the caller's own
	''' variable.
	''' </summary>
	Friend Sub RequestData(ByRef fsx_simconnect As SimConnect)
		Try
			'Request Instrument Parmeters
			fsx_simconnect.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_INSTRUMENTS, SimConnectEnums.DEFINITIONS.Struct3, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)
			' An interval of 10 sends control deflections on every eleventh sim frame, with no
			' limit.
			fsx_simconnect.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_CONTROLS, SimConnectEnums.DEFINITIONS.Struct18, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SIM_FRAME, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 10, 0)

            ' Reached only if both requests return without throwing. A throw from the first call
            ' skips the second.
            RaiseEvent sendData("SimConnect Msg: Data request sent ...")
		Catch ex As System.Exception
			' An exception whose message holds this code means the simulator closed, and the
			' caller's connection is cleared. Any other exception is reported as a Sim Error.
			If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then
                RaiseEvent sendData("SimConnect Msg: FSX closed while XHangar Connected!")
				If Not fsx_simconnect Is Nothing Then
					fsx_simconnect = Nothing
				End If
			Else
				RaiseEvent sendData("Sim Error: " & ex.Message)
			End If
		End Try

	End Sub

End Class
