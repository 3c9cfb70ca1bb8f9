Option Compare Text
Option Strict Off

Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Windows
Imports System.Windows.Forms
Imports RMS_Relay.Sort
Imports System.Security.Permissions

''' <summary>
''' These fields are shared by every thread, and this module itself does no locking.
''' </summary>
Module Globals

	''' <summary>
	''' Every INIFile constructor sets this, always ending in "\". Settings and backup paths are
	''' built by appending to it.
	''' </summary>
	Public strExecutionDirectory As String = ""
	Public strProductVersion As String

	Public blnDebug As Boolean
	Public intMaxMsgSize As Integer = 0
	Public intMaxPermissibleMsgSize As Integer = 16000 ' hard limit until we build attachment

	Public strGridSquare As String = ""
	Public strNodeRelease As String = ""
	Public strNodeHostName As String = ""

	Public strHybridNetworkID As String = ""
	Public strHybridNetworkPassword As String = ""
	Public blnLegacyNetwork As Boolean = False

	Public blnDisableWinlinkConnect As Boolean = False
	Public strThisSoftware As String = ""

	Public dttLastLogCheck As DateTime = MinDateTime
	''' <summary>
	''' Holds the UTC time of CheckBackupIni's last folder check, not of the last copy it made.
	''' </summary>
	Public dttLastIniBackup As DateTime = MinDateTime

	Public dicAppStartTime As New Generic.Dictionary(Of String, DateTime) ' set when a program starts
	Public dicLastHeartbeat As New Generic.Dictionary(Of String, DateTime) ' updated when a program checks in with RMS Relay
	Public dicLastCPULoadUtc As New Generic.Dictionary(Of String, DateTime)
	Public dicLoadAverage As New Generic.Dictionary(Of String, PerformanceCounter)
	Public dicLastCPULoad As New Generic.Dictionary(Of String, Single)

	''' <summary>
	''' Holds a plain Object to lock on.
	''' </summary>
	Public strOnlineUsersLock As New Object ' just a dummy object for locking online users updates
	Public dicOnlineStations As New Dictionary(Of String, String) ' key is callsign, version is value

	Public dicIamAliveBases As New Generic.Dictionary(Of String, AliveStatus)

	'used to store temporarily to save the password
	Dim decryptedValue As String
	Public bytAuthenticationEntropy() As Byte = {0, 0, 0, 0, 0}

	' Ini flags
	Public blnProxyServer As Boolean = False

	Public blnEnableCMSTelnet As Boolean = True
	Public strCMSTelnetIP As String
	Public dicCMSTelnetIP As New Generic.Dictionary(Of String, String)

	''' <summary>
	''' While this is empty, CheckBackupIni makes no ini backups.
	''' </summary>
	Public strBaseCallsign As String = ""

	Public blnEnableP2PConnectHTTPS As Boolean = False
	Public blnDisableP2PConnects As Boolean = False ' disables telnet p2p connects

	' ARDOP channel state flags for signalling via MQTT
	Public dicPrimaryChannelBusy As Generic.Dictionary(Of String, Boolean)
	''' <summary>
	''' This and dicPrimaryChannelBusy are declared without New and stay Nothing until assigned.
	''' </summary>
	Public dicComputerBusyLocal As Generic.Dictionary(Of String, Boolean)

	Public lstHFTransportsEnabled As New List(Of Integer)
	Public lstVaraEnabled As New List(Of Integer)
	Public lstPactorEnabled As New List(Of Integer)

	' ARDOP HF connect list
	Public Structure HFChannel
		''' <summary>
		''' A Structure, so entries read from lstHFChannelSettings are copies, and changing one
		''' means replacing the list element. The constructor's port argument fills intTransport.
		''' </summary>
		Dim intTransport As Integer
		Dim strCallsign As String
		Dim strFrequency As String
		Dim intMode As Integer
		Public Sub New(ByVal port As Integer, ByVal callsign As String, ByVal frequency As String, ByVal mode As Integer)
			intTransport = port
			strCallsign = callsign
			strFrequency = frequency
			intMode = mode
		End Sub
	End Structure
	Public lstHFChannelSettings As New List(Of HFChannel)

	' settings from ConnectCMS
	Public blnAllowTelnet As Boolean
	Public blnAllowRouting As Boolean
	Public blnRMSTrimarcAccess As Boolean
	Public blnAllowP2P As Boolean
	Public blnEnableCIV As Boolean
	Public blnSendHeartbeat As Boolean
	Public intPurgeAfterDays As Integer
	Public blnEnableEmailAlerts As Boolean
	Public strEmailAlertsServer As String
	Public intEmailAlertsTCPPort As Integer
	Public strEmailAlertsAccount As String
	Public strEmailAlertsPassword As String
	Public strEmailAlertsFromAddr As String

	Public dttNextActivityDue As DateTime = MinDateTime

	Public dttLastFinish As Date = MinDateTime

	Public strServerMaintenanceID As String = ""
	Public blnServerMaintenanceInProgress As Boolean = False

	' current log files
	Public dttCurrentPacketLogDate As DateTime = GlobalDefaultDate
	Public strCurrentPacketLog As String = ""
	Public dttCurrentConnectLogDate As DateTime = GlobalDefaultDate
	Public strCurrentConnectLog As String = ""
	Public dttCurrentP2PLogDate As DateTime = GlobalDefaultDate
	Public strCurrentP2PLog As String = ""
	Public dttCurrentVersionLogDate As DateTime = GlobalDefaultDate
	Public strCurrentVersionLog As String = ""
	Public dttCurrentDisplayFormLogDate As DateTime = GlobalDefaultDate
	Public strCurrentDisplayFormLog As String = ""

	Public strLocallyAddedLines As String = ""

	Public dttLastCMSIPUpdate As DateTime = GlobalDefaultDate
	Public strCMSSSLHostIP As String = "127.0.0.1"
	Public strCMSTelnetHostIP As String = "127.0.0.1"
	Public strCMSAPIHostIP As String = "127.0.0.1"

	Public dicCallingCMSServer As New Generic.Dictionary(Of String, DateTime)

	Public dicP2PSessionList As New Generic.Dictionary(Of String, P2PSessionClass)
	''' <summary>
	''' A Structure, so entries taken from the dicSendToP2P lists are copies.
	''' </summary>
	Public Structure MessageToForward
		Dim strMessagePath As String
		Dim strMessageID As String
	End Structure
	Public dicSendToP2P As New Generic.Dictionary(Of String, List(Of MessageToForward))

	Public dicRouteIPEndPoints As New Dictionary(Of String, String)
	Public dicServiceLinks As New Dictionary(Of String, RemoteService)

	' gateway list
	Public dicKnownGateways As New Dictionary(Of String, KnownMailServer)

	' QSY sessions (key is destination)
	Public dicActiveQSY As New Generic.Dictionary(Of String, QSYClass)

	' used to hold local messages that arrive from other servers after the callsign has moved
	Public dicLocalForwardMessages As New Generic.Dictionary(Of String, ForwardMessageEntry)
	''' <summary>
	''' lstMessages starts as Nothing, and copies of an entry share one list.
	''' </summary>
	Public Structure ForwardMessageEntry
		Dim dttDateReceived As DateTime
		Dim lstMessages As List(Of LocalMessage)
	End Structure

	Public dicOutboundRoutes As New Generic.Dictionary(Of String, OutboundRoute)
	Public dicUnreachablePrefixes As New Generic.Dictionary(Of String, UInteger)

	' queues of messages waiting for someone who was logged in when the message was sent to switch from rmsp2p to rms_multiplex
	Public dicPendingMessages As New Dictionary(Of String, List(Of String)) ' key is targetCallsignServerProgram, value is list of messages to forward
	Public dicPendingXfers As New Dictionary(Of String, List(Of String)) ' key is targetCallsignServerProgram, value is list of messages to forward

	Public dicCurrentPTCStations As New Dictionary(Of String, ptcPeers) ' key is ptc gateway alias value is class

	Public dicHoldTraffic As New Dictionary(Of String, HoldMessageState)

	' holds ip address of N-1 relay used to get here (for RMS blocked/override handling)
	Public dicUserRelay As New Dictionary(Of String, String)

	' tactical addresses
	Public dicTacticalAddresses As New Dictionary(Of String, TacticalAddress)

	''' <summary>
	''' Declared without New, so this is Nothing until assigned.
	''' </summary>
	Public dicEmailAuthorized As Generic.Dictionary(Of String, EmailAuthorizedEntry)

	'RDM end points
	Public dicRDMListeners As New Generic.Dictionary(Of String, RDMEndpoint)

	Public blnBlockOutboundRouting As Boolean = False

End Module
