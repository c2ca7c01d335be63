' Declares the fixed-layout records that SimConnect fills when data is requested for a definition
' tied to one of them. A reply is copied into a structure by position, not by name, so each
' structure's fields must match, in order, type and size, the AddToDataDefinition calls made for
' its definition ID. Sequential layout with Pack 1 removes padding, so each field starts right
' after the one before it. ByValTStr strings take a fixed inline buffer of SizeConst characters,
' so a string entry must be of that same length or every later field shifts.
' SimConnect_Instruments, for example, builds the Struct3 and Struct18 definitions.
Imports System.Runtime.InteropServices

Public Class SimConnectStructs
    Public Shared mLoggingPath As String

	''' <summary>
	''' Seven Doubles, 56 bytes, so a definition mapped here needs seven FLOAT64 entries in this
	''' order.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure LocationStruct
		Public latitude As Double
		Public longitude As Double
		Public altitude As Double
		Public heading As Double
		Public speed As Double
		Public pitch As Double
		Public bank As Double
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct1
		'this is how you declare a fixed size string
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
		Public title As String
		''' <summary>
		''' gForce sits right after title's fixed 256-character buffer, so the title entry must be a
		''' 256-character fixed string type such as STRING256.
		''' </summary>
		Public gForce As Single
		Public exitPctOpen As Integer
		''' <summary>
		''' A Boolean is marshaled as a 4-byte BOOL by default, so each flag here pairs with an
		''' INT32 entry, as Struct3's flags do.
		''' </summary>
		Public electronics As Boolean
		Public avionics As Boolean
		Public numStations As Integer
		Public weight As Double
		Public simdatetime_day As Integer
		Public simdatetime_month As Integer
		Public simdatetime_year As Integer
		Public simdatetime_time As Integer
		''' <summary>
		''' The 32-character buffer needs a matching fixed-length string entry, such as STRING32.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public ATCID As String
	End Structure

	'Lights
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct2
		''' <summary>
		''' Ten 4-byte Booleans put lightsStates at byte offset 40 (10 × 4).
		''' </summary>
		Public strobeOn As Boolean
		Public panelOn As Boolean
		Public landingOn As Boolean
		Public taxiOn As Boolean
		Public beaconOn As Boolean
		Public navOn As Boolean
		Public logoOn As Boolean
		Public wingOn As Boolean
		Public recognitionOn As Boolean
		Public cabinOn As Boolean
		Public lightsStates As Integer
	End Structure

	'Instruments
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct3
		''' <summary>
		''' Mirrors the order in which SimConnect_Instruments registers these fields: three FLOAT32
		''' speeds, a FLOAT64 altitude, a FLOAT32 vertical speed and four INT32 flags, 4+4+4+8+4+16
		''' = 40 bytes.
		''' </summary>
		Public groundSpeed As Single
		Public airspeedTrue As Single
		Public airspeedIndicated As Single
		''' <summary>
		''' Double because its entry is FLOAT64. As a Single it would read half the value and shift
		''' verticalSpeed and every flag after it by four bytes.
		''' </summary>
		Public indicatedAltitude As Double
		Public verticalSpeed As Single
		''' <summary>
		''' These receive INT32 "bool" values, and any nonzero value reads as True.
		''' </summary>
		Public stallWarning As Boolean
		Public overspeedWarning As Boolean
		Public simOnGround As Boolean
		Public ParkingBrake As Boolean
	End Structure

	'Engines
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct4
		''' <summary>
		''' The layout always holds four slots per group, whatever numEngines says, so a definition
		''' must supply all four entries of each group.
		''' </summary>
		Public numEngines As Integer
		Public engineType As Integer

		Public engine1Running As Boolean
		Public engine2Running As Boolean
		Public engine3Running As Boolean
		Public engine4Running As Boolean

		Public hydraulic1pressure As Integer
		Public hydraulic2pressure As Integer
		Public hydraulic3pressure As Integer
		Public hydraulic4pressure As Integer

		Public engineThrottleLeverPosn1 As Integer
		Public engineThrottleLeverPosn2 As Integer
		Public engineThrottleLeverPosn3 As Integer
		Public engineThrottleLeverPosn4 As Integer
	End Structure

	'Positions
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct5
		Public latitude As Double
		Public longitude As Double
		Public altitude As Double
		Public altitudeAboveGround As Double
		''' <summary>
		''' Single here, unlike LocationStruct's Doubles, so these entries must be FLOAT32.
		''' </summary>
		Public heading As Single
		Public pitch As Single
		Public bank As Single
		Public windSpeed As Single
		Public windDirection As Single
		Public magVar As Single

		Public timeOfDay As Integer
		Public groundaltitude As Integer
		Public trueheading As Double
		Public TotalWeight As Double
		''' <summary>
		''' ATCID and ATCMODEL each take a 32-character inline buffer, placing SimOnGround right
		''' after the second one.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public ATCID As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public ATCMODEL As String
		Public SimOnGround As Boolean
		Public GroundVelocity As Single
		Public SurfaceType As Integer
		Public SlewActive As Boolean
		Public EngineType As Integer
		Public EngineNumber As Integer
		Public SimulationRate As Integer
	End Structure

	'Controls
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct6
		''' <summary>
		''' Long is 8 bytes in Visual Basic, so this entry must be INT64 for the remaining fields to
		''' line up.
		''' </summary>
		Public brakePosition As Long
		Public numFlapSettings As Integer
		Public flapsPosn As Integer
		Public aileronDeflection As Double
		Public rudderDeflection As Double
		Public elevatorDeflection As Double
		Public gearPosn As Boolean
		Public gearRetractable As Boolean
		Public flapsAvailable As Boolean
	End Structure

	'Payloads
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct7
		''' <summary>
		''' 61 Singles, stations 00 through 60, 244 bytes. Station n receives the nth FLOAT32 entry
		''' of the definition.
		''' </summary>
		Public payloadStationweight00 As Single
		Public payloadStationweight01 As Single
		Public payloadStationweight02 As Single
		Public payloadStationweight03 As Single
		Public payloadStationweight04 As Single
		Public payloadStationweight05 As Single
		Public payloadStationweight06 As Single
		Public payloadStationweight07 As Single
		Public payloadStationweight08 As Single
		Public payloadStationweight09 As Single
		Public payloadStationweight10 As Single
		Public payloadStationweight11 As Single
		Public payloadStationweight12 As Single
		Public payloadStationweight13 As Single
		Public payloadStationweight14 As Single
		Public payloadStationweight15 As Single
		Public payloadStationweight16 As Single
		Public payloadStationweight17 As Single
		Public payloadStationweight18 As Single
		Public payloadStationweight19 As Single
		Public payloadStationweight20 As Single
		Public payloadStationweight21 As Single
		Public payloadStationweight22 As Single
		Public payloadStationweight23 As Single
		Public payloadStationweight24 As Single
		Public payloadStationweight25 As Single
		Public payloadStationweight26 As Single
		Public payloadStationweight27 As Single
		Public payloadStationweight28 As Single
		Public payloadStationweight29 As Single
		Public payloadStationweight30 As Single
		Public payloadStationweight31 As Single
		Public payloadStationweight32 As Single
		Public payloadStationweight33 As Single
		Public payloadStationweight34 As Single
		Public payloadStationweight35 As Single
		Public payloadStationweight36 As Single
		Public payloadStationweight37 As Single
		Public payloadStationweight38 As Single
		Public payloadStationweight39 As Single
		Public payloadStationweight40 As Single
		Public payloadStationweight41 As Single
		Public payloadStationweight42 As Single
		Public payloadStationweight43 As Single
		Public payloadStationweight44 As Single
		Public payloadStationweight45 As Single
		Public payloadStationweight46 As Single
		Public payloadStationweight47 As Single
		Public payloadStationweight48 As Single
		Public payloadStationweight49 As Single
		Public payloadStationweight50 As Single
		Public payloadStationweight51 As Single
		Public payloadStationweight52 As Single
		Public payloadStationweight53 As Single
		Public payloadStationweight54 As Single
		Public payloadStationweight55 As Single
		Public payloadStationweight56 As Single
		Public payloadStationweight57 As Single
		Public payloadStationweight58 As Single
		Public payloadStationweight59 As Single
		Public payloadStationweight60 As Single
	End Structure

	'CofG
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct8
		Public CofGPerc As Double
		Public CofGPercLat As Double
	End Structure

	'COM
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct9
		''' <summary>
		''' Two Doubles, three 4-byte Booleans and two Integers: 16+12+8 = 36 bytes.
		''' </summary>
		Public com1frequency As Double
		Public com2frequency As Double
		Public comreceiveall As Boolean
		Public com1transmit As Boolean
		Public com2transmit As Boolean
		Public com1status As Integer
		Public com2status As Integer
	End Structure

	'Heading, Pitch and bank
	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct10
		''' <summary>
		''' In the definition built by SimConnect_Instruments, this single Double receives ROTATION
		''' VELOCITY BODY Z in radians per second.
		''' </summary>
		Public RotationZ As Double
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct11
		Public LAC_latitude As Double
		Public LAC_longitude As Double
		Public LAC_trueheading As Double
		Public LAC_groundaltitude As Double
		Public LAC_altitude As Double
		''' <summary>
		''' With Pack 1, LAC_weight follows this 4-byte Boolean directly, at offset 5 × 8 + 4 = 44,
		''' with no padding to an 8-byte boundary.
		''' </summary>
		Public LAC_simonground As Boolean
		Public LAC_weight As Double
		Public LAC_wingSpan As Double
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public LAC_ATCID As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public LAC_ATC_TYPE As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
		Public LAC_ATC_MODEL As String
		Public LAC_GroundSpeed As Single
		Public LAC_EngineType As Byte
	End Structure

	''' <summary>
	''' Unlike the records above, this holds ordinary variable-length strings and has no layout
	''' attribute.
	''' </summary>
	Public Structure StructWeather
		Public METAR_Str As String
		Public ICAO As String
	End Structure

	Public Structure Struct12
		Public AmbWindDir As Integer
		Public AmbWindSpd As Integer
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct15
		''' <summary>
		''' Receives ROTATION VELOCITY BODY X, radians per second, as the one FLOAT64 of its
		''' definition.
		''' </summary>
		Public RotationX As Double
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct16
		''' <summary>
		''' Receives ROTATION VELOCITY BODY Y, radians per second, as the one FLOAT64 of its
		''' definition.
		''' </summary>
		Public RotationY As Double
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct17
		''' <summary>
		''' Six Singles, 24 bytes, so a matching definition needs six FLOAT32 entries.
		''' </summary>
		Public DeltaX As Single
		Public DeltaY As Single
		Public DeltaZ As Single
		Public RotationX As Single
		Public RotationY As Single
		Public RotationZ As Single
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=1)>
	Public Structure Struct18
		''' <summary>
		''' Four Doubles, 32 bytes, filled in registration order: right aileron, left aileron,
		''' rudder, elevator, all in radians.
		''' </summary>
		Public aileronRightDeflection As Double
		Public aileronLeftDeflection As Double
		Public rudderDeflection As Double
		Public elevatorDeflection As Double
	End Structure

End Class
