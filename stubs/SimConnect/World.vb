' STAND-IN: not the flight simulator. The one simulated world of this process, which the stand-in
' connections (SimConnect.vb) read and change. The example and the tests use it to play the pilot's
' and the simulator's part, and to read back what src/ sent.

''' <summary>
''' The simulated world. Variables are kept as they were given and read by name, case-insensitive;
''' one never set reads as 0 or "".
''' </summary>
Public NotInheritable Class World

    Public Shared Property Running As Boolean = True
    Public Shared Property Zulu As DateTime = DateTime.UtcNow
    Public Shared ReadOnly User As Dictionary(Of String, Object) = NewVariables()
    Public Shared ReadOnly Others As New List(Of Dictionary(Of String, Object))

    ''' <summary>The sim events received, in order, and the on/off state of each TOGGLE_ name.</summary>
    Public Shared ReadOnly SimEvents As New List(Of (Name As String, Data As UInteger))
    Public Shared ReadOnly Toggles As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly Texts As New List(Of (Type As SIMCONNECT_TEXT_TYPE, Seconds As Single, Text As String))
    ''' <summary>The last camera move: x, y, z, pitch, bank, heading.</summary>
    Public Shared Property Camera As Single()
    Public Shared ReadOnly ClientData As New Dictionary(Of String, Byte())

    Public Shared ReadOnly Stations As New Dictionary(Of String, Station)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>"custom", "theme", "global" or "server"; empty until a mode is set.</summary>
    Public Shared Property WeatherMode As String = ""
    Public Shared Property WeatherTheme As String
    Public Shared Property ServerPort As UInteger
    Public Shared Property ServerSeconds As UInteger
    Public Shared Property DynamicUpdateRate As UInteger
    ''' <summary>Each thermal's parameters by object ID, in the order WeatherCreateThermal takes them.</summary>
    Public Shared ReadOnly Thermals As New Dictionary(Of UInteger, Single())

    Friend Shared ReadOnly Connections As New List(Of SimConnect)
    Friend Shared LastObjectId As UInteger
    Friend Shared Menu As (Connection As SimConnect, EventId As UInteger)
    Private Shared mPaused As Boolean

    Public Shared Sub Reset()
        For Each c In Connections.ToList()
            c.Dispose()
        Next
        Running = True : mPaused = False : Zulu = DateTime.UtcNow
        User.Clear() : Others.Clear() : SimEvents.Clear() : Toggles.Clear() : Texts.Clear()
        Camera = Nothing : ClientData.Clear() : Stations.Clear() : Thermals.Clear()
        WeatherMode = "" : WeatherTheme = Nothing : ServerPort = 0 : ServerSeconds = 0 : DynamicUpdateRate = 0
        Menu = Nothing
    End Sub

    ''' <summary>Pausing and unpausing fire the Paused and Unpaused system events.</summary>
    Public Shared Property Paused As Boolean
        Get
            Return mPaused
        End Get
        Set(value As Boolean)
            If value <> mPaused Then mPaused = value : FireEvent(If(value, "Paused", "Unpaused"))
        End Set
    End Property

    Public Shared Function AddAircraft() As Dictionary(Of String, Object)
        Dim aircraft = NewVariables()
        Others.Add(aircraft)
        Return aircraft
    End Function

    ''' <summary>Fires a system event to every subscriber; with a file name as a file-name event.</summary>
    Public Shared Sub FireEvent(name As String, Optional data As UInteger = 0, Optional fileName As String = Nothing)
        For Each c In Connections.ToList()
            c.SystemEvent(name, data, fileName)
        Next
    End Sub

    Public Shared Sub PressKeys(keys As String)
        For Each c In Connections.ToList()
            c.PressKeys(keys)
        Next
    End Sub

    Public Shared Sub ChooseMenuItem(text As String)
        For Each c In Connections.ToList()
            c.ChooseMenuItem(text)
        Next
    End Sub

    ''' <summary>Answers the last MENU text shown with item n.</summary>
    Public Shared Sub AnswerMenu(n As UInteger)
        If Menu.Connection IsNot Nothing Then Menu.Connection.SendEvent(Menu.EventId, n)
    End Sub

    Public Shared Sub Quit()
        For Each c In Connections.ToList()
            c.Post(AddressOf c.QuitNow)
        Next
    End Sub

    ''' <summary>Records a sim event sent by a client and does what it asks of the world.</summary>
    Friend Shared Sub SimEvent(name As String, data As UInteger)
        SimEvents.Add((name, data))
        Select Case name.ToUpperInvariant()
            Case "PAUSE_ON" : Paused = True
            Case "ZULU_YEAR_SET" : Zulu = Zulu.AddYears(CInt(data) - Zulu.Year)
            Case "ZULU_DAY_SET" : Zulu = New DateTime(Zulu.Year, 1, 1).AddDays(data - 1).Add(Zulu.TimeOfDay)
            Case "ZULU_HOURS_SET" : Zulu = Zulu.AddHours(CInt(data) - Zulu.Hour)
            Case "ZULU_MINUTES_SET" : Zulu = Zulu.AddMinutes(CInt(data) - Zulu.Minute)
            Case Else
                If name.StartsWith("TOGGLE_", StringComparison.OrdinalIgnoreCase) Then Toggles(name) = Not Toggles.ContainsKey(name) OrElse Not Toggles(name)
        End Select
    End Sub

    ''' <summary>A variable of an aircraft; the ZULU ones come from the clock.</summary>
    Friend Shared Function Value(vars As Dictionary(Of String, Object), name As String) As Object
        Select Case name.ToUpperInvariant()
            Case "ZULU YEAR" : Return Zulu.Year
            Case "ZULU MONTH OF YEAR" : Return Zulu.Month
            Case "ZULU DAY OF MONTH" : Return Zulu.Day
            Case "ZULU TIME" : Return CInt(Math.Floor(Zulu.TimeOfDay.TotalSeconds))
        End Select
        Dim v As Object = Nothing
        vars.TryGetValue(name, v)
        Return v
    End Function

    ''' <summary>Great-circle distance in metres.</summary>
    Friend Shared Function Distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim r = Math.PI / 180
        Dim a = Math.Sin((lat2 - lat1) * r / 2) ^ 2 + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin((lon2 - lon1) * r / 2) ^ 2
        Return 2 * 6371000 * Math.Asin(Math.Sqrt(a))
    End Function

    Private Shared Function NewVariables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

End Class

''' <summary>A weather station; one made only by an observation has no known position.</summary>
Public Class Station
    Public Name As String
    Public Latitude As Single
    Public Longitude As Single
    Public Altitude As Single
    Public Positioned As Boolean
    Public Metar As String
End Class
