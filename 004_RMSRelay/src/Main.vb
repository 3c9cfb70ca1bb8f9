#Region "Imports"

Imports System.Net.NetworkInformation
Imports System.Management
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Permissions
Imports System.Threading
Imports System.Data.OleDb
Imports WinlinkMQTT
Imports nsoftware.IPWorks
Imports WinlinkInterop
Imports CleverComponents.InetSuite

Imports WinlinkServiceClasses
Imports System.Collections.Concurrent
Imports RoutingLib
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports XMLlib

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Variables"
    Private objCMSUpload As CMSUpload

    ''' <summary>
    ''' Starts at 999 rather than zero, so a comparison against a threshold can see the first CMS
    ''' check as already due instead of waiting a full count.
    ''' </summary>
    Private intCMSCheckTime As Integer = 999                        'initial check 
    Private blnCheckCMS As Boolean = True
    ''' <summary>
    ''' Starts True, so the first status reading is compared against an online state; only a change
    ''' from it would show as a transition.
    ''' </summary>
    Private blnLastInternetStatus As Boolean = True
    ''' <summary>
    ''' Ends with a space, so any text appended to it is already separated from the name.
    ''' </summary>
    Private strAppName As String = "RMS Relay "
    ''' <summary>
    ''' Starts one day in the past, so an elapsed-time test made at startup already sees a full day
    ''' since the last forwarding email.
    ''' </summary>
    Private dttLastForwardingEmail As Date = Date.UtcNow.AddDays(-1)
    ''' <summary>
    ''' Date.MinValue makes UtcNow minus this value enormous, so any interval test treats the first
    ''' automatic check as overdue.
    ''' </summary>
    Private dttLastAutoCheck As Date = Date.MinValue
    ''' <summary>
    ''' Backdated by 100 seconds, so a CMS message scan with an interval of up to 100 seconds counts
    ''' as due on the first poll.
    ''' </summary>
    Private dttLastMessageScanCMS As Date = Date.UtcNow.AddSeconds(-100)
    ''' <summary>
    ''' Backdated by 30 seconds for the same reason: a general check with an interval of up to 30
    ''' seconds runs on the first poll instead of waiting.
    ''' </summary>
    Private dttLastCheck As Date = Date.UtcNow.AddSeconds(-30)
    ''' <summary>
    ''' Taken in UTC when the form is constructed, so uptime is measured from construction, not from
    ''' when the window is shown.
    ''' </summary>
    Private dttStartTime As Date = Date.UtcNow
    Private blnDoingAutomaticSend As Boolean = False
    Private blnReportingVersion As Boolean = False
    Private blnPlayedForwardingNotificationSound As Boolean = False
    Private blnSentForwardingEmail As Boolean = False
    ''' <summary>
    ''' Defaults to the automatic radio-network session type until something selects another
    ''' HFSession type.
    ''' </summary>
    Private enmSessionTypeNeeded As HFSession.HFSessionType = HFSession.HFSessionType.AutomaticRadioNetwork
    Private strSessionEnding As String = ""                         'allows checks on status during session closeout
    Private blnSystemShutdown As Boolean = False                    'set when system shutting down, do nothing!
    ''' <summary>
    ''' Remains Nothing until a helper is created, so any use must allow for it not existing yet.
    ''' </summary>
    Private objSFIhelper As SFIhelper = Nothing
    Private thrOfflineWatch As Thread = Nothing
    ''' <summary>
    ''' Starts at Date.MinValue, so the first internet-change check is never held back by its
    ''' interval.
    ''' </summary>
    Private dttLastInternetChangeCheck As Date = Date.MinValue

    Private thrDisplayMessage As Thread = Nothing
    ''' <summary>
    ''' Queue.Synchronized locks each single Enqueue, Dequeue or Count call, but a Count followed by
    ''' a Dequeue is two calls, and enumerating the queue is not covered by the wrapper.
    ''' </summary>
    Private queDisplayMessage As Queue = Queue.Synchronized(New Queue)

    Private dttLastConnectionCheck As Date = Date.MinValue
    Private dttLastPendingNotification As Date = Date.MinValue
    Private blnMainShown As Boolean = False
    Private blnCloseAfterShown As Boolean = False


    ''' <summary>
    ''' Kept as an Integer, like intStopSFIUpdate, instead of a Boolean, to act as the flag that
    ''' allows only one check at a time.
    ''' </summary>
    Private intDoingCheck As Integer = 0  'must only do one at a time

    ''' <summary>
    ''' Backing store for blnStopSFIUpdate below; use the property rather than this field, so every
    ''' read and write goes through the interlocked helpers.
    ''' </summary>
    Private intStopSFIUpdate As Integer = 0
    ''' <summary>
    ''' A Boolean view over an Integer field: the getter and setter pass intStopSFIUpdate to
    ''' ReadInterlockedBoolean and WriteInterlockedBoolean, so threads share the flag through those
    ''' helpers rather than a plain Boolean field.
    ''' </summary>
    Private Property blnStopSFIUpdate As Boolean
        Get
            Return ReadInterlockedBoolean(intStopSFIUpdate)
        End Get
        Set(ByVal value As Boolean)
            WriteInterlockedBoolean(intStopSFIUpdate, value)
        End Set
    End Property


    Private objUploadLock As New Object   'allows only one upload at a time

    ''' <summary>
    ''' The routing object's StationHealthChanged event is handled by OnStationHealthChanged, and a
    ''' ConcurrentQueue lets those event arguments be added and removed without a separate lock,
    ''' whatever thread the event arrives on.
    ''' </summary>
    Private ReadOnly queStationHealthTransitions As New ConcurrentQueue(Of StationHealthChangedEventArgs)
    Private dttLastStationHealthEvaluation As Date = Date.MinValue
    ''' <summary>
    ''' 300 seconds, so station health is evaluated at most once every five minutes when measured
    ''' against dttLastStationHealthEvaluation.
    ''' </summary>
    Private Const intStationHealthEvaluationSeconds As Integer = 300


    ''' <summary>
    ''' Same arrangement as the station-health queue, filled by OnBandHoldChanged from the routing
    ''' object's BandHoldChanged event.
    ''' </summary>
    Private ReadOnly queBandHoldTransitions As New ConcurrentQueue(Of BandHoldChangedEventArgs)
    Private dttLastBandHoldEvaluation As Date = Date.MinValue
    ''' <summary>
    ''' 60 seconds, so band holds are evaluated once a minute, five times as often as station
    ''' health.
    ''' </summary>
    Private Const intBandHoldEvaluationSeconds As Integer = 60

    Private DisplayMessageDelegate As DisplayMessageSub
    ''' <summary>
    ''' &amp;H10 is the standard Windows WM_CLOSE message number, stored as an Integer to match the
    ''' wMsg parameter of SendMessageHM.
    ''' </summary>
    Private WM_CLOSE As Integer = &H10

#End Region

#Region "Windows API"

    Public Declare Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
    ''' <summary>
    ''' Aliased to the ANSI entry point FindWindowA, so both strings are marshaled as ANSI; a
    ''' Nothing argument matches any class or any title.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Aliased to SendMessageA with lParam declared as String, so the string is marshaled as an
    ''' ANSI pointer for the call; the return value depends on the message sent.
    ''' </summary>
    Public Declare Function SendMessageHM Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    ''' <summary>
    ''' FLASHWINFO is passed ByRef because the API reads a pointer to the structure, and its size
    ''' member must be set before the call.
    ''' </summary>
    Private Declare Function FlashWindowEx Lib "User32" (ByRef fwInfo As FLASHWINFO) As Boolean

#End Region

#Region "Controls"

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses on event procedures can bind to these
    ''' designer-created controls.
    ''' </summary>
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuSyncLogs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHybridRMSInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLocalUsersControl As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDbDeleteAllMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDbDeletePendingMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCompactDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRMSAccessibility As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOfflineNotification As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRadioForwardingControl As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResetPasswords As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDisplayCallHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTestCMSconnection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuUseBackupIniFile As System.Windows.Forms.ToolStripMenuItem

#End Region

#Region "Major Subs"

    Public Sub New()
        ' This call is required by the designer.

        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
        ' Stored in Globals so that later code uses the same key; the interop and the routing
        ' object both receive it below.
        Globals.strWebServiceKey = Globals.objWL2KInterop.DecryptString("*<ENCRYPTED_WEB_SERVICE_KEY>", "Relay-C")
        Globals.objWL2KInterop.SetWebServiceKey(Globals.strWebServiceKey)
        ' The interop and the routing object are given the same API server value, so both send
        ' their calls to one server.
        Globals.objWL2KInterop.SetApiServer(strFavoredApiServer)

        ' Each service code is obtained through the interop's DecryptString, so the interop must
        ' exist before this point and before the routing object is configured at the end of this
        ' constructor.
        Globals.strSHARESServiceCode = Globals.objWL2KInterop.DecryptString("*<ENCRYPTED_SHARES_SERVICE_CODE>", "Winlink-S")
        Globals.strSHARESBackboneServiceCode = Globals.objWL2KInterop.DecryptString("*<ENCRYPTED_SHARES_BACKBONE_SERVICE_CODE>", "Winlink-S2")
        Globals.strMARSServiceCode = Globals.objWL2KInterop.DecryptString("*<ENCRYPTED_MARS_SERVICE_CODE>", "Winlink-M")

        ' A new RouteCalculation is stored globally so the whole application shares a single
        ' routing instance and its health and band-hold state.
        Globals.objRouting = New RouteCalculation
        ' Handlers are attached straight after construction and before any configuration call, so
        ' an event raised during or after setup is not missed.
        AddHandler Globals.objRouting.StationHealthChanged, AddressOf OnStationHealthChanged
        AddHandler Globals.objRouting.BandHoldChanged, AddressOf OnBandHoldChanged
        ' The routing object is given the same key, server and three service codes as the interop,
        ' so both authenticate identically; each value must be set before it is passed on here.
        Globals.objRouting.SetWebServiceKey(Globals.strWebServiceKey)
        Globals.objRouting.SetApiServer(strFavoredApiServer)
        Globals.objRouting.SetSHARESServiceCode(Globals.strSHARESServiceCode)
        Globals.objRouting.SetSHARESServiceCode2(Globals.strSHARESBackboneServiceCode)
        Globals.objRouting.SetMARSServiceCode(Globals.strMARSServiceCode)
    End Sub


#End Region


End Class
