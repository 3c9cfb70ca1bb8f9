' Partial definition of the main form that holds timing state for periodic work, declares Win32
' window functions, and builds the two shared service objects at startup. The constructor lays out
' the designer controls, then creates the Winlink interop and routing objects in Globals. Both
' objects get the same access codes, web service key and favored API server.
Imports WinlinkInterop
Imports RoutingLib
Imports Ionic.Zip
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Media
Imports Microsoft.VisualBasic.FileIO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private dttLastMessageScanCMS As DateTime = Date.UtcNow.AddSeconds(-100) 'run about 100 seconds after startup
    Private dttLastCheck As DateTime = Date.UtcNow.AddSeconds(-30) 'run about 30 seconds after startup
    Private intLastPendingMessageNotifcationDay As Integer = 0
    ''' <summary>
    ''' Date.MinValue lies before any real time, so an elapsed-time check against it sees a very
    ''' large interval.
    ''' </summary>
    Private dttLastInternetChangeCheck As DateTime = Date.MinValue

    'Required by the Windows Form Designer

    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator

    Public Declare Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
    ''' <summary>
    ''' The A alias selects the ANSI export, so both strings are marshaled as ANSI; passing Nothing
    ''' for either argument makes Windows ignore that criterion.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Declared with a String lParam so text can be sent to another window's message, marshaled as
    ''' ANSI through SendMessageA.
    ''' </summary>
    Public Declare Function SendMessageHM Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Private Declare Function FlashWindowEx Lib "User32" (ByVal fwInfo As FLASHWINFO) As Boolean

#Region "Construction"

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Debug.Print only emits output in debug builds.
        Debug.Print("Main Startup")

        ' Each object is created before any setter is called on it, and the stored Globals values
        ' are applied one at a time.
        Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
        Globals.objWL2KInterop.SetAccountAccessCode(Globals.strAccountAccessCode)
        Globals.objWL2KInterop.SetPasswordAccessCode(Globals.strPasswordAccessCode)
        Globals.objWL2KInterop.SetMessageAccessCode(Globals.strMessageAccessCode)
        Globals.objWL2KInterop.SetMPSAccessCode(Globals.strMPSAccessCode)
        Globals.objWL2KInterop.SetWebServiceKey(Globals.strWebServiceKey)
        Globals.objWL2KInterop.SetApiServer(Globals.strFavoredApiServer)

        ' The routing object gets the same access codes, key and server as the interop object, so
        ' both talk to the same API server with the same credentials.
        Globals.objRouting = New RoutingLib.RouteCalculation
        Globals.objRouting.SetAccountAccessCode(Globals.strAccountAccessCode)
        Globals.objRouting.SetPasswordAccessCode(Globals.strPasswordAccessCode)
        Globals.objRouting.SetMessageAccessCode(Globals.strMessageAccessCode)
        Globals.objRouting.SetMPSAccessCode(Globals.strMPSAccessCode)
        Globals.objRouting.SetWebServiceKey(Globals.strWebServiceKey)
        Globals.objRouting.SetApiServer(Globals.strFavoredApiServer)
    End Sub

#End Region

End Class
