Option Strict Off
Option Explicit On

''' <summary>
''' Precedence digits kept in RegisterEntry.Precedence; the same numbers as
''' LocalDatabase.MessagePrecedence.
''' </summary>
Public Enum MessagePrecedences
    R_Routine = LocalDatabase.MessagePrecedence.enmRoutine
End Enum

Partial Public Module Globals

#Region "Enumerations"
    ''' <summary>
    ''' Stored in the ini file as its integer ("OperatingMode", default 1 = HoldForInternet).
    ''' </summary>
    Public Enum OperatingMode
        Normal = 0
        HoldForInternet = 1
        RadioOnlyIfNoInternet = 2
        LocalStore = 3
        PostOffice = 4
    End Enum

    ''' <summary>
    ''' Stored in the ini file as its integer ("HF Forwarding Mode", default 1 = RadioNetwork).
    ''' </summary>
    Public Enum HFForwardMode
        None = 0
        RadioNetwork = 1
        ForwardToCMS = 2
    End Enum

    ''' <summary>
    ''' How a session moves messages: through the CMS, over the radio network, both, from the local
    ''' store, or holding them until the Internet is back.
    ''' </summary>
    Public Enum ConnectionType
        Normal
        RadioNetwork
        RadioNetworkAndInternet
        LocalDatabase
        HoldingForInternet
    End Enum

    Public Enum ClientType
        Unknown
        Airmail
        FBB
        LocalStore
        Outpost
        Paclink
        RMSExpress
        RMSRelay
        RadioNetwork
        RadioNetworkAndInternet
        Simple
    End Enum

    Public Enum LinkType
        Unknown
        TCP_IP
        Packet
        Pactor_I
        Pactor_II
        Pactor_III
        Pactor_IV
        WINMOR_500
        WINMOR_1600
        RobustPacket
        Ardop_200
        Ardop_500
        Ardop_1000
        Ardop_2000
        Vara
        VaraFM_1200
        VaraFM_9600
    End Enum

    Public Enum Protocols
        ASCII
        B2
    End Enum

    ''' <summary>
    ''' Stored in the ini file as its integer ([SMTP POP] "Callsigns Allowed", default 2 = AllowSpecific).
    ''' </summary>
    Public Enum SmtpCallsignsAllowed
        AllowAll = 0
        AllowRegistered = 1
        AllowSpecific = 2
    End Enum

    ''' <summary>
    ''' Stored in the ini file as its integer ([Post Office Sync] "Sync Request Action", default 1 = Allow).
    ''' </summary>
    Public Enum PoSyncRequestAction
        Deny = 0
        Allow = 1
    End Enum

    Public Enum TelnetSessionType
        AutomaticCMSForward
        AutomaticRadioNetwork
        ManualRadioNetwork
        ManualForward
    End Enum

    Public Enum ViewType
        MessagesWaitingToBeSent
        MessagesWaitingToBePickedUp
        MessagesForwardedViaHF
    End Enum

    Public Enum PoOutgoingActionStates
        SendPendingTransactions
        SendTransactions
        TestConnection
    End Enum

    ''' <summary>
    ''' dwFlags of FLASHWINFO (Win32 FlashWindowEx).
    ''' </summary>
    <Flags>
    Public Enum FlashWindowFlags As UInteger
        FLASHW_CAPTION = 1
        FLASHW_TRAY = 2
        FLASHW_TIMERNOFG = 12
    End Enum
#End Region

#Region "Structures and classes"
    Public Structure structBusyRMS
        Public strCalllsign As String
        Public strFrequency As String
        Public intFailureCount As Integer
        Public dttFirstFailure As Date
        Public dttLastFailure As Date
        Public blnIgnoreBusy As Boolean
        Public blnEnableBusyRetry As Boolean
        Public dttLastBusyIgnoreTime As Date
    End Structure

    Public Structure structHoldMessage
        Public strMessageId As String
        Public strRMS As String
        Public strReason As String
        Public intFailureCount As Integer
        Public dttFirstFailure As Date
        Public dttLastFailure As Date
        Public blnEnableRetry As Boolean
        Public strRouteDecisionID As String
        Public strConnectionAttemptID As String
    End Structure

    Public Structure structUnreachableRMS
        Public strCallsign As String
        Public intFailureCount As Integer
        Public dttFirstFailure As Date
        Public dttLastFailure As Date
        Public blnEnableRetry As Boolean
        Public intRetrySeconds As Integer
        Public intRetryJitterSeconds As Integer
    End Structure

    ''' <summary>
    ''' One co-located RMS of the ini key "CoLocatedRMS" (CALL;IP;PORT).
    ''' </summary>
    Public Class clsCoLocatedRMS
        Public strCallsign As String = ""
        Public strIPAddress As String = ""
        Public intPort As Integer = 8772
    End Class

    ''' <summary>
    ''' The forwarding privileges kept (encrypted) in the ini file; see StoreRegistryPrivileges.
    ''' </summary>
    Public Class classRegistryPrivileges
        Public strCallsign As String = ""
        Public blnManualKey As Boolean
        Public blnAuthenticated As Boolean
        Public blnForcePrivileges As Boolean
        Public blnMARSOnly As Boolean
        Public blnAllowCMS As Boolean
        Public blnManualForward As Boolean
        Public blnAutoForward As Boolean
        Public blnMasterRMS As Boolean
        Public blnSecondaryRMS As Boolean
    End Class

    ''' <summary>
    ''' The arguments of one message box queued for the main window.
    ''' </summary>
    Public Class MessageEntry
        Public Text As String = ""
        Public Caption As String = ""
        Public Buttons As MessageBoxButtons = MessageBoxButtons.OK
        Public Icon As MessageBoxIcon = MessageBoxIcon.None
        Public DefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
        Public Options As MessageBoxOptions = 0
    End Class

    Public Delegate Sub DisplayMessageSub(objEntry As MessageEntry)

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure FLASHWINFO
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    Public Structure Channel
        Public Name As String
        Public Callsign As String
        Public Hertz As Integer
    End Structure

    Public Structure RangeBearing
        Public intRange As Integer
        Public intBearing As Integer
        Public dblRange As Double
        Public dblBearing As Double
    End Structure

    ''' <summary>
    ''' Handed to the thread that makes the propagation files, which reports back through it.
    ''' </summary>
    Public Class PropagationFileParameters
        Public blnUseBootstrapFile As Boolean
        Public blnRequestRadioUpdate As Boolean
        Public blnFinished As Boolean
        Public intDelaySeconds As Integer
        Public strResult As String = ""
    End Class

    ''' <summary>
    ''' One report received from the MQTT broker, queued in queMQTTreports.
    ''' </summary>
    Public Class MQTTreport
        Public Topic As String = ""
        Public Json As String = ""
    End Class

    ''' <summary>
    ''' The RMS reported on one frequency, and when the last report came.
    ''' </summary>
    Public Class BusyFreqClass
        Public dttLastReport As Date
        Public lstRMS As New List(Of String)
    End Class

    ''' <summary>
    ''' Handed to an outgoing post-office sync thread, which reports back through it.
    ''' </summary>
    Public Class PoSyncOutgoingInfo
        Public objPoStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
        Public enmAction As PoOutgoingActionStates
        Public blnFinished As Boolean
        Public strFinalResult As String = ""
    End Class

    ''' <summary>
    ''' Created with the other globals (objScramble); nothing calls a member of it.
    ''' </summary>
    Public Class Scramble
    End Class
#End Region

End Module
