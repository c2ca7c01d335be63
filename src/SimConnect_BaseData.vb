' Registers two data layouts on a SimConnect session and binds each one to a struct type. The
' first holds aircraft title, g-force, switches, weight, zulu date and time, and ATC ID. The
' second holds position and attitude. It also maps the pause-on sim event into notification group
' 3 at standard priority. requestData asks for the first layout on the user aircraft, so
' RegisterBaseDataDefs has to run first. Failures surface only as text through the sendData event.
' A simulator-closed error code also sets the caller's connection variable to Nothing.
#Region " Imports "

Imports Microsoft.FlightSimulator.SimConnect
#End Region

Public Class SimConnect_BaseData

#Region " Declarations "

    ''' <summary>
    ''' Carries status and error text to whatever handles it; neither sub returns a result, so this
    ''' event is the only way failures are reported.
    ''' </summary>
    Public Event sendData(ByVal value As String)

#End Region

#Region " Subs "

    Friend Sub RegisterBaseDataDefs(ByVal fsx_simconnect As SimConnect)

        ' SimConnect packs values in the order they are added, so this sequence and each datatype
        ' must match the field layout of SimConnectStructs.Struct1 field by field.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "TITLE", "", SIMCONNECT_DATATYPE.STRING256, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "G FORCE", "GForce", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "CANOPY OPEN", "Percent", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "ELECTRICAL MASTER BATTERY", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "AVIONICS MASTER SWITCH", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "PAYLOAD STATION COUNT", "Number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "Total Weight", "pounds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        'ZULU
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "Zulu Day of Month", "number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "Zulu Month of Year", "number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "Zulu Year", "number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "Zulu Time", "seconds", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        ' String variables take no unit, hence Nothing; STRING32 yields a 32-character field.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.Struct1, "ATC ID", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        ' The struct is bound only after every field has been added, so replies for Struct1 can be
        ' read back as that type.
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.Struct1)(SimConnectEnums.DEFINITIONS.Struct1)

        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE LATITUDE", "Degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE LONGITUDE", "Degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE ALTITUDE", "Feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE HEADING DEGREES MAGNETIC", "Degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "VELOCITY BODY Z", "Knots", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE PITCH DEGREES", "Degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE BANK DEGREES", "Degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)

        ' The position and attitude layout is registered here, but requestData in this class asks
        ' only for Struct1.
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.LocationStruct)(SimConnectEnums.DEFINITIONS.LocationStuct)

        fsx_simconnect.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_PAUSE_ON, "PAUSE_ON")

        ' False leaves the event unmasked, so group 3 listens for pause-on without holding it back
        ' from other clients.
        fsx_simconnect.AddClientEventToNotificationGroup(SimConnectEnums.GROUP_ID.GROUP3, SimConnectEnums.EVENT_ID.EVENT_PAUSE_ON, False)

        fsx_simconnect.SetNotificationGroupPriority(SimConnectEnums.GROUP_ID.GROUP3, SimConnect.SIMCONNECT_GROUP_PRIORITY_STANDARD)

    End Sub

    ''' <summary>
    ''' Must run after RegisterBaseDataDefs because the request names the Struct1 definition. ByRef
    ''' lets the catch block clear the caller's own variable.
    ''' </summary>
    Friend Sub requestData(ByRef fsx_simconnect As SimConnect)
        Try
            ' Request ID REQUEST_GENERAL (0) tags the replies, which cover the user aircraft on a
            ' once-per-second period.
            fsx_simconnect.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_GENERAL, SimConnectEnums.DEFINITIONS.Struct1, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)

        Catch ex As Exception

            ' This error code means the simulator closed, and the caller's connection is cleared.
            ' Any other exception is reported as a Sim Error.
            If InStr(ex.Message, "0xC000020D", CompareMethod.Text) > 0 Then
                RaiseEvent sendData("SimConnect Msg: FSX closed while ASE Connected!")
                ' After this the caller holds Nothing, so it has to check for Nothing before
                ' making another request.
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
