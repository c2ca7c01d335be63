''' <summary>
''' Holds the numeric IDs that the SimConnect classes pass to the library: groups, client events,
''' request IDs, definition IDs, client data IDs and a bit set of light states. The simulator sees
''' the values rather than the names, so renumbering a member changes which group, event or
''' definition a call refers to.
''' </summary>
Public Class SimConnectEnums

    Enum GROUP_ID
        GROUP0
        GROUP1
        GROUP2
        GROUP3
    End Enum

    Enum INPUT_ID
        INPUT0
    End Enum

    Enum EVENT_ID
        ''' <summary>
        ''' Numbering starts at 16 and each later member adds one, so EVENT_TEXT is 18 and
        ''' EVENT_PAUSE_ON, which SimConnect_BaseData maps to PAUSE_ON, is 33. Inserting a member
        ''' shifts every value after it.
        ''' </summary>
        EVENT_PAUSED = 16
        EVENT_UNPAUSED = 17
        EVENT_TEXT
        EVENT_SIMSTART
        EVENT_LOCATIONCHANGED
        EVENT_SIM
        EVENT_CRASHRESET
        EVENT_SIMSTOP
        EVENT_FLIGHTLOADED
        EVENT_FLIGHTPLANLOADED

        EVENT_MENUREQUEST
        EVENT_MENUPRESS
        EVENT_MENUHOTKEY

        EVENT_TIME_YEAR_SET
        EVENT_TIME_DAY_SET
        EVENT_TIME_HOUR_SET
        EVENT_TIME_MINUTE_SET

        EVENT_PAUSE_ON
        EVENT_NULL
    End Enum

    ''' <summary>
    ''' Members count from 0, so REQUEST_GENERAL is 0, REQUEST_ENVIRONMENT is 2 and REQUEST_WEATHER
    ''' is 3.
    ''' </summary>
    Enum DATA_REQUESTS
        REQUEST_GENERAL
        REQUEST_INSTRUMENTS
        REQUEST_ENVIRONMENT
        REQUEST_WEATHER
        REQUEST_COMMS
        REQUEST_AIRCRAFT
        REQUEST_PS
        REQUEST_AMBIENT
        REQUEST_SENDTHERMAL 'Deprectated
        REQUEST_CONTROLS
        REQUEST_CLOUD_STATE
    End Enum

    Enum UPEVENT
        ANYTHING = -1
    End Enum

    Enum DEFINITIONS
        Struct1
        Struct3
        Struct5
        Struct6
        Struct9
        Struct10
        Struct11
        Struct12
        Struct13
        Struct14
        Struct15
        Struct16
        Struct17
        Struct18
        LocationStuct
    End Enum

    Enum CLIENT_DATA_IDS
        DWCWINDDIR
        DWCWINDSPEED
        PREDICTIVEWINDSHEAR
    End Enum

    Enum AIRCRAFT_EVENTS
        KEY_TOGGLE_ENGINE1_FAILURE
        KEY_TOGGLE_ENGINE2_FAILURE
        KEY_TOGGLE_ENGINE3_FAILURE
        KEY_TOGGLE_ENGINE4_FAILURE
        KEY_TOGGLE_STATIC_PORT_BLOCKAGE
        KEY_TOGGLE_PITOT_BLOCKAGE
        KEY_TOGGLE_ELECTRICAL_FAILURE
        KEY_TOGGLE_VACUUM_FAILURE
        KEY_TOGGLE_HYDRAULIC_FAILURE
        KEY_TOGGLE_TOTAL_BRAKE_FAILURE
        KEY_TOGGLE_AIRCRAFT_EXIT
        KEY_TOGGLE_JETWAY
        KEY_SMOKE_ON
        KEY_SMOKE_OFF
        KEY_HEADING_BUG_INC
        KEY_HEADING_BUG_DEC
    End Enum

    ''' <summary>
    ''' Client event IDs share one number space, so this follows EVENT_ID's last member (34).
    ''' </summary>
    Enum GENERAL_EVENTS
        KEY_REFRESH_SCENERY = 35
    End Enum

    ''' <summary>
    ''' Each member is a distinct power of two, so states combine with Or. For example, Nav Or
    ''' Beacon Or Strobe gives 1 + 2 + 16 = 19.
    ''' </summary>
    Enum LIGHT_STATES
        None = 0
        Nav = 1
        Beacon = 2
        Landing = 4
        Taxi = 8
        Strobe = 16
        Panel = 32
        Recognition = 64
        Wing = 128
        Logo = 256
        Cabin = 512
    End Enum

End Class
