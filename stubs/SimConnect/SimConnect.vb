' STAND-IN: not the simulator's client library. One connection to the simulated World (World.vb),
' with the members that src/ calls. Messages are queued and dispatched only inside ReceiveMessage;
' what the simulator would refuse comes back as an exception message. On Windows the real library's
' DLL takes its place.

Public Class SimConnect
    Implements IDisposable

    Public Const SIMCONNECT_UNUSED As UInteger = UInteger.MaxValue
    Public Const SIMCONNECT_OBJECT_ID_USER As UInteger = 0
    Public Const SIMCONNECT_GROUP_PRIORITY_HIGHEST As UInteger = 1
    Public Const SIMCONNECT_GROUP_PRIORITY_STANDARD As UInteger = 1000
    Public Const SIMCONNECT_CLIENTDATAOFFSET_AUTO As UInteger = UInteger.MaxValue

    Public Event OnRecvOpen(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
    Public Event OnRecvQuit(sender As SimConnect, data As SIMCONNECT_RECV)
    Public Event OnRecvException(sender As SimConnect, data As SIMCONNECT_RECV_EXCEPTION)
    Public Event OnRecvSimobjectData(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
    Public Event OnRecvSimobjectDataBytype(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
    Public Event OnRecvWeatherObservation(sender As SimConnect, data As SIMCONNECT_RECV_WEATHER_OBSERVATION)
    Public Event OnRecvCloudState(sender As SimConnect, data As SIMCONNECT_RECV_CLOUD_STATE)
    Public Event OnRecvEvent(sender As SimConnect, data As SIMCONNECT_RECV_EVENT)
    Public Event OnRecvEventFilename(sender As SimConnect, data As SIMCONNECT_RECV_EVENT_FILENAME)
    Public Event OnRecvAssignedObjectId(sender As SimConnect, data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)

    Private ReadOnly queue As New Queue(Of Action)
    Private closed As Boolean
    Private ReadOnly definitions As New Dictionary(Of UInteger, List(Of (Name As String, Type As SIMCONNECT_DATATYPE)))
    Private ReadOnly structures As New Dictionary(Of UInteger, Type)
    Private ReadOnly periodic As New Dictionary(Of UInteger, UInteger)
    Private ReadOnly eventMap As New Dictionary(Of UInteger, String)
    Private ReadOnly subscriptions As New Dictionary(Of UInteger, String)
    Private ReadOnly groups As New List(Of (Group As UInteger, EventId As UInteger))
    Private ReadOnly priorities As New Dictionary(Of UInteger, UInteger)
    Private ReadOnly inputs As New List(Of (Group As UInteger, Keys As String, Down As UInteger, DownValue As UInteger, Up As UInteger, UpValue As UInteger))
    Private ReadOnly inputStates As New Dictionary(Of UInteger, UInteger)
    Private ReadOnly menus As New Dictionary(Of String, (EventId As UInteger, Data As UInteger))
    Private ReadOnly clientNames As New Dictionary(Of UInteger, String)
    Private ReadOnly clientDefinitions As New Dictionary(Of UInteger, List(Of (Offset As Integer, Size As Integer)))

    Public Sub New(szName As String, hWnd As IntPtr, UserEventWin32 As UInteger, hEventHandle As WaitHandle, ConfigIndex As UInteger)
        If Not World.Running Then Throw New COMException("The simulator is not running.")
        World.Connections.Add(Me)
        Post(Sub() RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closed = True
        World.Connections.Remove(Me)
    End Sub

    ''' <summary>Dispatches what is queued, then one fresh reply for each periodic request.</summary>
    Public Sub ReceiveMessage()
        Check()
        Do While queue.Count > 0 AndAlso Not closed
            queue.Dequeue()()
        Loop
        ' Every call sends one reply per periodic request, whatever the period, interval, limit or
        ' object ID, unlike the library, which sends data at the requested period for the
        ' requested object.
        For Each request In periodic.ToList()
            If closed Then Exit For
            RaiseEvent OnRecvSimobjectData(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA With {.dwRequestID = request.Key, .dwData = {Read(World.User, request.Value)}})
        Next
    End Sub

    '---- data definitions and data

    Public Sub AddToDataDefinition(DefineID As [Enum], DatumName As String, UnitsName As String, DatumType As SIMCONNECT_DATATYPE, fEpsilon As Single, DatumID As UInteger)
        Check()
        Dim id = ToId(DefineID)
        If Not definitions.ContainsKey(id) Then definitions(id) = New List(Of (Name As String, Type As SIMCONNECT_DATATYPE))
        definitions(id).Add((DatumName, DatumType))
    End Sub

    Public Sub RegisterDataDefineStruct(Of T)(dwID As [Enum])
        Check()
        structures(ToId(dwID)) = GetType(T)
    End Sub

    Public Sub RequestDataOnSimObject(RequestID As [Enum], DefineID As [Enum], ObjectID As UInteger, Period As SIMCONNECT_PERIOD, Flags As SIMCONNECT_DATA_REQUEST_FLAG, origin As UInteger, interval As UInteger, limit As UInteger)
        Check()
        If Known(DefineID) Then periodic(ToId(RequestID)) = ToId(DefineID)
    End Sub

    ''' <summary>One reply for each aircraft within the radius of the user aircraft, the user's included.</summary>
    Public Sub RequestDataOnSimObjectType(RequestID As [Enum], DefineID As [Enum], dwRadiusMeters As UInteger, type As SIMCONNECT_SIMOBJECT_TYPE)
        Check()
        If Not Known(DefineID) Then Return
        Dim request = ToId(RequestID), define = ToId(DefineID)
        Post(Sub()
                 Dim latitude = Convert.ToDouble(World.Value(World.User, "PLANE LATITUDE")), longitude = Convert.ToDouble(World.Value(World.User, "PLANE LONGITUDE"))
                 For Each aircraft In {World.User}.Concat(World.Others).ToList()
                     Dim d = World.Distance(latitude, longitude, Convert.ToDouble(World.Value(aircraft, "PLANE LATITUDE")), Convert.ToDouble(World.Value(aircraft, "PLANE LONGITUDE")))
                     If d <= dwRadiusMeters Then RaiseEvent OnRecvSimobjectDataBytype(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {.dwRequestID = request, .dwData = {Read(aircraft, define)}})
                 Next
             End Sub)
    End Sub

    ''' <summary>Lays the structure out to bytes and stores each entry into the user aircraft's variable.</summary>
    Public Sub SetDataOnSimObject(DefineID As [Enum], ObjectID As UInteger, Flags As SIMCONNECT_DATA_SET_FLAG, pDataSet As Object)
        ' ObjectID and Flags are ignored and the data always goes to the user aircraft, unlike the
        ' library, which writes to the object it is given.
        Check()
        Dim entries As List(Of (Name As String, Type As SIMCONNECT_DATATYPE)) = Nothing
        If Not definitions.TryGetValue(ToId(DefineID), entries) Then Refuse(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID) : Return
        Dim bytes = ToBytes(pDataSet), offset = 0
        For Each entry In entries
            World.User(entry.Name) = Decode(bytes, offset, entry.Type)
            offset += SizeOf(entry.Type)
        Next
    End Sub

    '---- events, menus, input, text, camera

    Public Sub MapClientEventToSimEvent(EventID As [Enum], EventName As String)
        Check()
        If eventMap.ContainsKey(ToId(EventID)) Then Refuse(SIMCONNECT_EXCEPTION.EVENT_ID_DUPLICATE) Else eventMap(ToId(EventID)) = EventName
    End Sub

    Public Sub TransmitClientEvent(ObjectID As UInteger, EventID As [Enum], dwData As UInteger, GroupID As [Enum], Flags As SIMCONNECT_EVENT_FLAG)
        ' ObjectID, GroupID and Flags are ignored here; the library sends the event to the given
        ' object with the group's priority.
        Check()
        Dim name As String = Nothing
        If eventMap.TryGetValue(ToId(EventID), name) Then World.SimEvent(name, dwData) Else Refuse(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
    End Sub

    Public Sub SubscribeToSystemEvent(EventID As [Enum], SystemEventName As String)
        Check()
        subscriptions(ToId(EventID)) = SystemEventName
    End Sub

    ''' <summary>
    ''' Notification groups, priorities and maskable flags are only stored in this stub and never
    ''' change which events are delivered or in what order, unlike the library.
    ''' </summary>
    Public Sub AddClientEventToNotificationGroup(GroupID As [Enum], EventID As [Enum], bMaskable As Boolean)
        Check()
        groups.Add((ToId(GroupID), ToId(EventID)))
    End Sub

    Public Sub SetNotificationGroupPriority(GroupID As [Enum], uPriority As UInteger)
        Check()
        priorities(ToId(GroupID)) = uPriority
    End Sub

    Public Sub SetInputGroupPriority(GroupID As [Enum], uPriority As UInteger)
        Check()
        priorities(ToId(GroupID)) = uPriority
    End Sub

    Public Sub MapInputEventToClientEvent(GroupID As [Enum], szInputDefinition As String, DownEventID As [Enum], DownValue As UInteger, UpEventID As [Enum], UpValue As UInteger, bMaskable As Boolean)
        Check()
        inputs.Add((ToId(GroupID), szInputDefinition, ToId(DownEventID), DownValue, ToId(UpEventID), UpValue))
    End Sub

    Public Sub SetInputGroupState(GroupID As [Enum], dwState As UInteger)
        Check()
        inputStates(ToId(GroupID)) = dwState
    End Sub

    Public Sub MenuAddItem(szMenuItem As String, MenuEventID As [Enum], dwData As UInteger)
        Check()
        menus(szMenuItem) = (ToId(MenuEventID), dwData)
    End Sub

    Public Sub Text(type As SIMCONNECT_TEXT_TYPE, fTimeSeconds As Single, EventID As [Enum], pDataSet As String)
        Check()
        World.Texts.Add((type, fTimeSeconds, pDataSet))
        If type = SIMCONNECT_TEXT_TYPE.MENU Then World.Menu = (Me, ToId(EventID))
    End Sub

    Public Sub CameraSetRelative6DOF(fDeltaX As Single, fDeltaY As Single, fDeltaZ As Single, fPitchDeg As Single, fBankDeg As Single, fHeadingDeg As Single)
        Check()
        World.Camera = {fDeltaX, fDeltaY, fDeltaZ, fPitchDeg, fBankDeg, fHeadingDeg}
    End Sub

    '---- client data

    Public Sub MapClientDataNameToID(szClientDataName As String, ClientDataID As [Enum])
        Check()
        clientNames(ToId(ClientDataID)) = szClientDataName
    End Sub

    Public Sub CreateClientData(ClientDataID As [Enum], dwSize As UInteger, Flags As SIMCONNECT_CREATE_CLIENT_DATA_FLAG)
        Check()
        World.ClientData(clientNames(ToId(ClientDataID))) = New Byte(CInt(dwSize) - 1) {}
    End Sub

    ''' <summary>
    ''' dwSizeOrType is read only as a byte count here, whereas the library also takes its client
    ''' data type constants in this argument.
    ''' </summary>
    Public Sub AddToClientDataDefinition(DefineID As [Enum], dwOffset As UInteger, dwSizeOrType As UInteger, fEpsilon As Single, DatumID As UInteger)
        Check()
        Dim id = ToId(DefineID)
        If Not clientDefinitions.ContainsKey(id) Then clientDefinitions(id) = New List(Of (Offset As Integer, Size As Integer))
        Dim entries = clientDefinitions(id)
        Dim offset = If(dwOffset <> SIMCONNECT_CLIENTDATAOFFSET_AUTO, CInt(dwOffset), If(entries.Count = 0, 0, entries.Last.Offset + entries.Last.Size))
        entries.Add((offset, CInt(dwSizeOrType)))
    End Sub

    Public Sub SetClientData(ClientDataID As [Enum], DefineID As [Enum], Flags As SIMCONNECT_CLIENT_DATA_SET_FLAG, dwReserved As UInteger, pDataSet As Object)
        Check()
        Dim area = World.ClientData(clientNames(ToId(ClientDataID)))
        Dim bytes = ToBytes(pDataSet), offset = 0
        For Each entry In clientDefinitions(ToId(DefineID))
            Array.Copy(bytes, offset, area, entry.Offset, entry.Size)
            offset += entry.Size
        Next
    End Sub

    '---- weather

    Public Sub WeatherCreateStation(RequestID As [Enum], szICAO As String, szName As String, lat As Single, lon As Single, alt As Single)
        Check()
        If World.Stations.ContainsKey(szICAO) Then Refuse(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_CREATE_STATION) : Return
        World.Stations(szICAO) = New Station With {.Name = szName, .Latitude = lat, .Longitude = lon, .Altitude = alt, .Positioned = True}
    End Sub

    Public Sub WeatherRemoveStation(RequestID As [Enum], szICAO As String)
        Check()
        If Not World.Stations.Remove(szICAO) Then Refuse(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_REMOVE_STATION)
    End Sub

    ''' <summary>Keeps the METAR as the observation of the station named by its first word.</summary>
    Public Sub WeatherSetObservation(Seconds As UInteger, szMETAR As String)
        Check()
        If String.IsNullOrWhiteSpace(szMETAR) Then Refuse(SIMCONNECT_EXCEPTION.WEATHER_INVALID_METAR) : Return
        Dim icao = szMETAR.Trim().Split(" "c)(0)
        If Not World.Stations.ContainsKey(icao) Then World.Stations(icao) = New Station
        World.Stations(icao).Metar = szMETAR
    End Sub

    Public Sub WeatherRequestObservationAtStation(RequestID As [Enum], szICAO As String)
        Check()
        Dim station As Station = Nothing
        World.Stations.TryGetValue(szICAO, station)
        Observe(RequestID, station)
    End Sub

    Public Sub WeatherRequestObservationAtNearestStation(RequestID As [Enum], lat As Single, lon As Single)
        Check()
        Observe(RequestID, World.Stations.Values.Where(Function(s) s.Positioned AndAlso s.Metar IsNot Nothing).
                OrderBy(Function(s) World.Distance(lat, lon, s.Latitude, s.Longitude)).FirstOrDefault())
    End Sub

    ''' <summary>
    ''' Altitude is ignored and no interpolation is done: the nearest positioned station's METAR
    ''' comes back, unlike the library, which returns an observation interpolated from the
    ''' surrounding stations.
    ''' </summary>
    Public Sub WeatherRequestInterpolatedObservation(RequestID As [Enum], lat As Single, lon As Single, alt As Single)
        WeatherRequestObservationAtNearestStation(RequestID, lat, lon)
    End Sub

    ''' <summary>A 64 x 64 grid: non-zero in the cell of each station inside the box that reports a cloud layer.</summary>
    Public Sub WeatherRequestCloudState(RequestID As [Enum], minLat As Single, minLon As Single, minAlt As Single, maxLat As Single, maxLon As Single, maxAlt As Single, dwFlags As UInteger)
        Check()
        Dim grid = Enumerable.Repeat(Of Object)(CByte(0), 64 * 64).ToArray()
        For Each s In World.Stations.Values
            If s.Positioned AndAlso s.Latitude >= minLat AndAlso s.Latitude <= maxLat AndAlso s.Longitude >= minLon AndAlso s.Longitude <= maxLon AndAlso
               s.Altitude >= minAlt AndAlso s.Altitude <= maxAlt AndAlso Regex.IsMatch(If(s.Metar, ""), "\b(FEW|SCT|BKN|OVC)\d") Then
                Dim row = Math.Min(63, CInt(Math.Floor((s.Latitude - minLat) / (maxLat - minLat) * 64)))
                Dim column = Math.Min(63, CInt(Math.Floor((s.Longitude - minLon) / (maxLon - minLon) * 64)))
                grid(row * 64 + column) = CByte(1)
            End If
        Next
        Dim request = ToId(RequestID)
        Post(Sub() RaiseEvent OnRecvCloudState(Me, New SIMCONNECT_RECV_CLOUD_STATE With {.dwRequestID = request, .rgbData = grid}))
    End Sub

    Public Sub WeatherSetModeCustom()
        Check()
        World.WeatherMode = "custom"
    End Sub

    Public Sub WeatherSetModeTheme(szThemeName As String)
        Check()
        World.WeatherMode = "theme" : World.WeatherTheme = szThemeName
    End Sub

    Public Sub WeatherSetModeGlobal()
        Check()
        World.WeatherMode = "global"
    End Sub

    Public Sub WeatherSetModeServer(dwPort As UInteger, dwSeconds As UInteger)
        Check()
        World.WeatherMode = "server" : World.ServerPort = dwPort : World.ServerSeconds = dwSeconds
    End Sub

    Public Sub WeatherSetDynamicUpdateRate(dwRate As UInteger)
        Check()
        World.DynamicUpdateRate = dwRate
    End Sub

    ''' <summary>Keeps the thermal under a new object ID, which the assigned-object-ID reply carries.</summary>
    Public Sub WeatherCreateThermal(RequestID As [Enum], lat As Single, lon As Single, alt As Single, radius As Single, height As Single, coreRate As Single, coreTurbulence As Single, sinkRate As Single, sinkTurbulence As Single, coreSize As Single, coreTransitionSize As Single, sinkLayerSize As Single, sinkTransitionSize As Single)
        Check()
        World.LastObjectId += 1UI
        Dim objectId = World.LastObjectId, request = ToId(RequestID)
        World.Thermals(objectId) = {lat, lon, alt, radius, height, coreRate, coreTurbulence, sinkRate, sinkTurbulence, coreSize, coreTransitionSize, sinkLayerSize, sinkTransitionSize}
        Post(Sub() RaiseEvent OnRecvAssignedObjectId(Me, New SIMCONNECT_RECV_ASSIGNED_OBJECT_ID With {.dwRequestID = request, .dwObjectID = objectId}))
    End Sub

    Public Sub WeatherRemoveThermal(ObjectID As UInteger)
        Check()
        If Not World.Thermals.Remove(ObjectID) Then Refuse(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
    End Sub

    '---- what the world hands this connection

    Friend Sub Post(message As Action)
        queue.Enqueue(message)
    End Sub

    ''' <summary>
    ''' The quit message is raised at once, outside ReceiveMessage, after the connection is already
    ''' closed, whereas the library delivers every message inside ReceiveMessage.
    ''' </summary>
    Friend Sub QuitNow()
        Dispose()
        RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV)
    End Sub

    Friend Sub SendEvent(eventId As UInteger, data As UInteger)
        Post(Sub() RaiseEvent OnRecvEvent(Me, New SIMCONNECT_RECV_EVENT With {.uEventID = eventId, .dwData = data}))
    End Sub

    Friend Sub SystemEvent(name As String, data As UInteger, fileName As String)
        For Each s In subscriptions.Where(Function(x) String.Equals(x.Value, name, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim eventId = s.Key
            If fileName Is Nothing Then
                SendEvent(eventId, data)
            Else
                Post(Sub() RaiseEvent OnRecvEventFilename(Me, New SIMCONNECT_RECV_EVENT_FILENAME With {.uEventID = eventId, .dwData = data, .szFileName = fileName}))
            End If
        Next
    End Sub

    Friend Sub PressKeys(keys As String)
        For Each i In inputs
            If String.Equals(i.Keys, keys, StringComparison.OrdinalIgnoreCase) AndAlso inputStates.ContainsKey(i.Group) AndAlso inputStates(i.Group) <> 0 Then
                SendEvent(i.Down, i.DownValue)
                SendEvent(i.Up, i.UpValue)
            End If
        Next
    End Sub

    Friend Sub ChooseMenuItem(text As String)
        Dim item As (EventId As UInteger, Data As UInteger) = Nothing
        If menus.TryGetValue(text, item) Then SendEvent(item.EventId, item.Data)
    End Sub

    '---- helpers

    Private Sub Check()
        If closed Then Throw New COMException("SimConnect call failed: 0xC000020D, the connection is closed.")
    End Sub

    Private Sub Refuse(exception As SIMCONNECT_EXCEPTION)
        ' Only dwException is filled; the library's exception message also identifies the failing
        ' call and argument through its send ID and index.
        Post(Sub() RaiseEvent OnRecvException(Me, New SIMCONNECT_RECV_EXCEPTION With {.dwException = exception}))
    End Sub

    Private Function Known(DefineID As [Enum]) As Boolean
        Dim id = ToId(DefineID)
        If definitions.ContainsKey(id) AndAlso structures.ContainsKey(id) Then Return True
        Refuse(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
        Return False
    End Function

    Private Sub Observe(RequestID As [Enum], station As Station)
        If station Is Nothing OrElse station.Metar Is Nothing Then Refuse(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_GET_OBSERVATION) : Return
        Dim request = ToId(RequestID), metar = station.Metar
        Post(Sub() RaiseEvent OnRecvWeatherObservation(Me, New SIMCONNECT_RECV_WEATHER_OBSERVATION With {.dwRequestID = request, .szMetar = metar}))
    End Sub

    ''' <summary>Lays the entries out in order from the aircraft's variables, then into the registered structure.</summary>
    Private Function Read(aircraft As Dictionary(Of String, Object), define As UInteger) As Object
        Dim bytes As New List(Of Byte)
        For Each entry In definitions(define)
            bytes.AddRange(Encode(World.Value(aircraft, entry.Name), entry.Type))
        Next
        Dim type = structures(define)
        Dim block(Math.Max(bytes.Count, Marshal.SizeOf(type)) - 1) As Byte
        bytes.CopyTo(block)
        Dim p = Marshal.AllocHGlobal(block.Length)
        Try
            Marshal.Copy(block, 0, p, block.Length)
            Return Marshal.PtrToStructure(p, type)
        Finally
            Marshal.FreeHGlobal(p)
        End Try
    End Function

    Private Shared Function ToBytes(value As Object) As Byte()
        Dim bytes(Marshal.SizeOf(value) - 1) As Byte
        Dim p = Marshal.AllocHGlobal(bytes.Length)
        Try
            Marshal.StructureToPtr(value, p, False)
            Marshal.Copy(p, bytes, 0, bytes.Length)
        Finally
            Marshal.FreeHGlobal(p)
        End Try
        Return bytes
    End Function

    Private Shared Function SizeOf(type As SIMCONNECT_DATATYPE) As Integer
        Select Case type
            Case SIMCONNECT_DATATYPE.FLOAT64 : Return 8
            Case SIMCONNECT_DATATYPE.STRING32 : Return 32
            Case SIMCONNECT_DATATYPE.STRING256 : Return 256
            Case Else : Return 4
        End Select
    End Function

    Private Shared Function Encode(value As Object, type As SIMCONNECT_DATATYPE) As Byte()
        Select Case type
            Case SIMCONNECT_DATATYPE.INT32 : Return BitConverter.GetBytes(Convert.ToInt32(value))
            Case SIMCONNECT_DATATYPE.FLOAT32 : Return BitConverter.GetBytes(Convert.ToSingle(value))
            Case SIMCONNECT_DATATYPE.FLOAT64 : Return BitConverter.GetBytes(Convert.ToDouble(value))
        End Select
        Dim bytes(SizeOf(type) - 1) As Byte
        Dim text = System.Text.Encoding.Default.GetBytes(Convert.ToString(value))
        Array.Copy(text, bytes, Math.Min(text.Length, bytes.Length - 1))
        Return bytes
    End Function

    Private Shared Function Decode(bytes As Byte(), offset As Integer, type As SIMCONNECT_DATATYPE) As Object
        Select Case type
            Case SIMCONNECT_DATATYPE.INT32 : Return BitConverter.ToInt32(bytes, offset)
            Case SIMCONNECT_DATATYPE.FLOAT32 : Return BitConverter.ToSingle(bytes, offset)
            Case SIMCONNECT_DATATYPE.FLOAT64 : Return BitConverter.ToDouble(bytes, offset)
        End Select
        Return System.Text.Encoding.Default.GetString(bytes, offset, SizeOf(type)).Split(ChrW(0))(0)
    End Function

    Private Shared Function ToId(id As [Enum]) As UInteger
        Return Convert.ToUInt32(id)
    End Function

End Class
