' STAND-IN: not the simulator's client library. This folder stands in for both the flight simulator
' and its managed SimConnect client library, which are Windows-only and cannot be had here. It holds
' only the types and members that src/ calls, written from those callers; on Windows the real
' library's DLL takes its place. This file: the enums, constants and received messages.

Public Enum SIMCONNECT_DATATYPE
    INT32
    FLOAT32
    FLOAT64
    STRING32
    STRING256
End Enum

Public Enum SIMCONNECT_PERIOD
    SIM_FRAME
    SECOND
End Enum

Public Enum SIMCONNECT_DATA_REQUEST_FLAG
    [DEFAULT]
End Enum

Public Enum SIMCONNECT_DATA_SET_FLAG
    [DEFAULT]
End Enum

Public Enum SIMCONNECT_SIMOBJECT_TYPE
    AIRCRAFT
End Enum

Public Enum SIMCONNECT_CREATE_CLIENT_DATA_FLAG
    READ_ONLY = 1
End Enum

Public Enum SIMCONNECT_CLIENT_DATA_SET_FLAG
    [DEFAULT]
End Enum

Public Enum SIMCONNECT_EVENT_FLAG
    GROUPID_IS_PRIORITY = 1
End Enum

Public Enum SIMCONNECT_TEXT_TYPE
    PRINT_WHITE
    MENU
End Enum

Public Enum SIMCONNECT_EXCEPTION
    NONE
    [ERROR]
    SIZE_MISMATCH
    UNRECOGNIZED_ID
    UNOPENED
    VERSION_MISMATCH
    TOO_MANY_GROUPS
    NAME_UNRECOGNIZED
    TOO_MANY_EVENT_NAMES
    EVENT_ID_DUPLICATE
    TOO_MANY_MAPS
    TOO_MANY_OBJECTS
    TOO_MANY_REQUESTS
    WEATHER_INVALID_PORT
    WEATHER_INVALID_METAR
    WEATHER_UNABLE_TO_GET_OBSERVATION
    WEATHER_UNABLE_TO_CREATE_STATION
    WEATHER_UNABLE_TO_REMOVE_STATION
    INVALID_DATA_TYPE
    INVALID_DATA_SIZE
    DATA_ERROR
    INVALID_ARRAY
    CREATE_OBJECT_FAILED
    LOAD_FLIGHTPLAN_FAILED
    OPERATION_INVALID_FOR_OJBECT_TYPE
    ILLEGAL_OPERATION
    ALREADY_SUBSCRIBED
    INVALID_ENUM
    DEFINITION_ERROR
    DUPLICATE_ID
    DATUM_ID
    OUT_OF_BOUNDS
    ALREADY_CREATED
    OBJECT_OUTSIDE_REALITY_BUBBLE
    OBJECT_CONTAINER
    OBJECT_AI
    OBJECT_ATC
    OBJECT_SCHEDULE
End Enum

Public Class SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_OPEN
    Inherits SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_EXCEPTION
    Inherits SIMCONNECT_RECV
    Public dwException As UInteger
End Class

Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    ''' <summary>The reply's block laid into the registered structure, boxed, at index 0.</summary>
    Public dwData As Object()
End Class

Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
    Inherits SIMCONNECT_RECV_SIMOBJECT_DATA
End Class

Public Class SIMCONNECT_RECV_WEATHER_OBSERVATION
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public szMetar As String
End Class

Public Class SIMCONNECT_RECV_CLOUD_STATE
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    ''' <summary>64 x 64 Bytes, row by row from the box's minimum latitude, columns by longitude.</summary>
    Public rgbData As Object()
End Class

Public Class SIMCONNECT_RECV_EVENT
    Inherits SIMCONNECT_RECV
    Public uEventID As UInteger
    Public dwData As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT_FILENAME
    Inherits SIMCONNECT_RECV_EVENT
    Public szFileName As String
End Class

Public Class SIMCONNECT_RECV_ASSIGNED_OBJECT_ID
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwObjectID As UInteger
End Class
