' Enumerations for channel busy state, channel-skip progress, message delivery method, scan state,
' link status, and link state and direction.
Imports Microsoft.VisualBasic

Friend Enum BusyState
    Unknown
    Busy
    Free
End Enum

Friend Enum ChannelSkipState
    Idle
    Waiting
    Checking
End Enum

Public Enum MessageDeliveryMethod
    ''' <summary>
    ''' Unspecified is -1 so that it stays distinct from None, because 0 (None) is the default value
    ''' of an enum variable that was never set.
    ''' </summary>
    Unspecified = -1
    None = 0
    Telnet = 1
    CMS = 2
    Radio = 3
    Email = 4
End Enum

Public Enum TrimodeConnectionState
    ProgramInitializing
    Scanning
    WaitingForScanToStop
    StoppedScanning
    CannotStopScanning
End Enum

Public Enum TrimodeScanState
    ProgramInitializing
    Scanning
    WaitingForScanToStop
    StoppedScanning
    CannotStopScanning
    ''' <summary>
    ''' Same members as TrimodeConnectionState, plus one more for failing to connect.
    ''' </summary>
    CannotConnectToTrimode
End Enum

Public Enum LinkStatus
    Standby
    StandbyIdle
    StandbyBusy
    ARQ
    FEC
    Unknown
End Enum
Public Enum ELinkStates
    Undefined
    Initialized
    Connecting
    Callsign
    Password
    Connected
    Disconnected
    LinkFailed
    NoSerialPort
End Enum


Public Enum ELinkDirection
    Disconnected
    Sending
    Receiving
End Enum
