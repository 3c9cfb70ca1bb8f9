' Relays a session over a TCP socket to a co-located RMS and feeds the received bytes into an
' HFConnection, which drives the exchange. Connect opens the socket synchronously and moves the
' ELinkStates machine to Connected or LinkFailed. Incoming data is queued by the socket event and
' drained on a separate 100 ms timer thread into ProcessReceivedData. An outside caller must call
' Poll repeatedly to drive the connect timeout and the disconnect timeout. Disconnect, Abort and
' Close tear down the HFConnection and the socket and record whether the session counts as a
' success.
Imports System.Threading
Imports nsoftware.IPWorks
Imports RoutingLib

Imports System.Windows.Forms.Application

Public Class TelnetInterface
#Region "Properties and member variables"
    ''' <summary>
    ''' Connect timeout countdown in one-second ticks: set to 60 by Connect, cleared on success, and
    ''' decremented by OneSecondEvent.
    ''' </summary>
    Private intConnectTimer As Integer
    ''' <summary>
    ''' Reset to zero on every send and every receive.
    ''' </summary>
    Private intActivityTimer As Integer
    Private intBytesSentCount As Integer
    Private intPeakBPM As Integer
    Private intTotalSessionBytes As Integer
    Private intPactorLevel As Integer = 3
    Private strRemoteCallsign As String
    Dim strLastCallsign As String = ""
    Private blnNormalDisconnect As Boolean
    Private blnDisconnectProcessed As Boolean
    Private blnPendingDisconnect As Boolean
    Private blnRadioNetworkConnection As Boolean
    Dim blnFinishedInitialization As Boolean = False
    Private objTelnetSession As TelnetSession
    Private objTelnetCmsSession As TelnetCmsSession
    Private objTelnetConnection As HFConnection
    Dim objCoLocatedRMS As clsCoLocatedRMS

    Private WithEvents objIPPortData As Ipport
    Dim WithEvents tmrStart As Timers.Timer

    ''' <summary>
    ''' Synchronized because OnDataIn enqueues on the socket's event thread while OnInputTimer
    ''' dequeues on a timer thread. The initial capacity is 32000 and the growth factor is 2.
    ''' </summary>
    Dim queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    Dim tmrInput As Timers.Timer

    Dim dttStartDisconnect As Date
    ''' <summary>
    ''' Starts as ConnectFail and is reset to that by every Connect. Only Disconnect or a timed-out
    ''' normal disconnect replace it with the HFConnection's verdict.
    ''' </summary>
    Dim enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail

    Enum ELinkStates 'Master State Machine
        Undefined
        Initialized
        Connecting
        Connected
        Disconnected
        LinkFailed
    End Enum
    Private enmState As ELinkStates = ELinkStates.Undefined

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Callers pass either a TelnetSession or a TelnetCmsSession. Display updates use objParent
    ''' when it is set and fall back to objCmsParent.
    ''' </summary>
    Public Sub New(objParent As TelnetSession, objCmsParent As TelnetCmsSession, blnRadioNetworkConnectionArg As Boolean)
        objTelnetSession = objParent
        objTelnetCmsSession = objCmsParent
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg

        enmState = ELinkStates.Initialized
        blnFinishedInitialization = False

        tmrStart = New Timers.Timer
        tmrStart.AutoReset = True
        tmrStart.Interval = 1

        ' The input timer runs from construction, before any connection exists. Data that arrives
        ' without an HFConnection is only logged by ProcessReceivedData.
        tmrInput = New Timers.Timer
        AddHandler tmrInput.Elapsed, AddressOf OnInputTimer
        tmrInput.AutoReset = False
        tmrInput.Interval = 100 'msec
        tmrInput.Enabled = True
    End Sub

    ''' <summary>
    ''' A radio-network, non-base link adds a suffix to the site callsign: a five-character callsign
    ''' gains "-R" (seven characters), while a callsign of seven or more characters gains only "R".
    ''' The result is also kept in strLastCallsign for Connect.
    ''' </summary>
    Function SetStationCallsign(blnBase As Boolean) As String
        If blnRadioNetworkConnection And Not blnBase Then
            If strSiteCallsign.Length < 7 Then
                strLastCallsign = strSiteCallsign & "-R"
            Else
                strLastCallsign = strSiteCallsign & "R"
            End If
        Else
            strLastCallsign = strSiteCallsign
        End If

        Return strLastCallsign
    End Function

    Function GetLinkState() As ELinkStates
        Return enmState
    End Function

    ''' <summary>
    ''' When the link is not Connected, the state is left as it was and only the socket is released.
    ''' </summary>
    Public Sub Abort()
        If enmState <> ELinkStates.Connected Then
            Close()
            Return
        End If

        RoutingLog("Sending abort command to TelnetInterface.  New state = LinkFailed", False)
        enmState = ELinkStates.LinkFailed
        Close()
    End Sub

    Function Close() As Boolean
        ' A static local in an instance method is kept per instance. It stops a reentrant call
        ' from tearing down the socket twice.
        Static blnClosing As Boolean
        If blnClosing Then Return True
        blnClosing = True
        ' DisconnectImmediate already disposes the socket. In that case the check below finds
        ' Nothing and skips.
        If enmState = ELinkStates.Connected Then
            DisconnectImmediate()
        End If

        If Not objIPPortData Is Nothing Then
            If objIPPortData.Connected Then
                objIPPortData.Disconnect()
            End If
            objIPPortData.Dispose()
        End If

        objIPPortData = Nothing
        blnClosing = False
        Return True
    End Function

    Sub SetRMS(objRMS As clsCoLocatedRMS)
        objCoLocatedRMS = objRMS
    End Sub

    Function Connect() As Boolean
        queTelnetDisplay.Enqueue("*** Telnet connecting to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & "(" & objCoLocatedRMS.intPort.ToString & ")")
        RoutingLog("Telnet connecting to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & "(" & objCoLocatedRMS.intPort.ToString & ")", False)

        If Not objTelnetSession Is Nothing Then
            objTelnetSession.UpdateSessionDisplay()
        Else
            objTelnetCmsSession.UpdateSessionDisplay()
        End If
        ' DoEvents lets the UI repaint the "connecting" message before the blocking socket connect
        ' below.
        DoEvents()

        blnNormalDisconnect = False
        blnDisconnectProcessed = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail

        intActivityTimer = 0
        intConnectTimer = 60

        enmState = ELinkStates.Connecting

        ' The HFConnection is created before the socket so that received data has a consumer. It
        ' is closed again if the socket connect fails.
        objTelnetConnection = New HFConnection(Me, blnRadioNetworkConnection)
        SetStationCallsign(False) 'Sets strLastCallsign
        objTelnetConnection.SetOurCallsign(strLastCallsign)
        objTelnetConnection.SetCallsign(objCoLocatedRMS.strCallsign)

        objIPPortData = New Ipport
        Try
            With objIPPortData
                ' With a nonzero Timeout the IPWorks component works synchronously. Connect blocks
                ' for up to 10 seconds and throws on failure, which the Catch turns into
                ' LinkFailed.
                .Config("AbsoluteTimeout=True")
                .Timeout = 10
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(objCoLocatedRMS.strIPAddress, objCoLocatedRMS.intPort)
            End With
        Catch
            queTelnetDisplay.Enqueue("")
            queTelnetDisplay.Enqueue("*** Unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")")
            objMessageTrace.EventLog("", "TelnetSendFail", "Unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")", "", "", "", "", "", 0, 0)

            If Not objTelnetSession Is Nothing Then
                objTelnetSession.UpdateSessionDisplay()
            Else
                objTelnetCmsSession.UpdateSessionDisplay()
            End If

            RoutingLog("Telnet unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")", False)
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
            objIPPortData.Dispose()
            objIPPortData = Nothing
            enmState = ELinkStates.LinkFailed
            Return False
        End Try

        strRemoteCallsign = objCoLocatedRMS.strCallsign

        RoutingLog("Telnet successfully connected to " & strRemoteCallsign, False)
        EventLog("", "TelnetSendConnect", "Connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")", "", "", "", "", "", 0, 0)
        queTelnetDisplay.Enqueue("*** Successfully connected to " & strRemoteCallsign)
        If Not objTelnetSession Is Nothing Then
            objTelnetSession.UpdateSessionDisplay()
        Else
            objTelnetCmsSession.UpdateSessionDisplay()
        End If

        enmState = ELinkStates.Connected
        ' Clearing the countdown stops OneSecondEvent from reporting a connect timeout on a link
        ' that is already up.
        intConnectTimer = 0
        intActivityTimer = 0
        intBytesSentCount = 0
        Return True
    End Function

    Public Sub DataToSend(strData As String)
        DataToSend(GetBytes(strData))
    End Sub

    Sub DataToSend(bytData() As Byte)
        ' Sending on a closed or missing socket only logs an exception; the data is dropped.
        If objIPPortData Is Nothing OrElse Not objIPPortData.Connected Then
            Exception("[TelnetInterface.DataToSend] - Telnet connection is closed", False)
            Return
        End If

        intActivityTimer = 0

        Try
            If bytData.Length > 0 Then
                ' Assigning DataToSendB hands the bytes to the socket for transmission. Empty
                ' arrays are skipped, so they neither reset nothing else nor count toward
                ' intBytesSentCount.
                objIPPortData.DataToSendB = bytData
                If Not blnSuppressEcho Then
                    UserSessionLog("Out: " & GetString(bytData, 0, -1))
                End If
                intBytesSentCount += bytData.Length
            End If
        Catch
            Exception("[TelnetInterface.DataToSend] - " & Err.Description, False)
        End Try
    End Sub

    Sub Disconnect()
        ' The verdict must be read before the HFConnection is closed and set to Nothing below.
        ' Without it, enmConnectionResult would keep its earlier value.
        If Not IsNothing(objTelnetConnection) Then
            enmConnectionResult = objTelnetConnection.SuccessfulConnection()
        End If
        If enmConnectionResult = HFSession.ConnectionResult.ConnectSuccess Then
            enmState = ELinkStates.Disconnected
        Else
            enmState = ELinkStates.LinkFailed
        End If

        If Not objTelnetConnection Is Nothing Then
            objTelnetConnection.CancelDisconnectTimer()
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
        End If

        DisconnectImmediate()
    End Sub

    ''' <summary>
    ''' Changes no state itself; every caller sets enmState.
    ''' </summary>
    Private Sub DisconnectImmediate()
        RoutingLog("Telnet disconnecting from " & objCoLocatedRMS.strCallsign, False)

        If Not objIPPortData Is Nothing Then
            If objIPPortData.Connected Then
                objIPPortData.Disconnect()
            End If
            objIPPortData.Dispose()
            objIPPortData = Nothing
        End If

    End Sub

#Region "Event handlers"
    'Process returned data
    Private Sub OnDataIn(sender As Object, e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        ' Only queues the bytes here. Protocol handling happens on the input-timer thread, so this
        ' socket event returns quickly.
        queDataInput.Enqueue(e.TextB)
        intActivityTimer = 0
    End Sub

    Private Sub OnInputTimer(source As Object, e As System.Timers.ElapsedEventArgs)
        ' The timer does not auto-reset and is restarted in the Finally block. Drains therefore
        ' never overlap, and polling continues even if processing throws.
        tmrInput.Stop()

        Try
            While queDataInput.Count > 0
                ProcessReceivedData(CType(queDataInput.Dequeue, Byte()))
            End While
        Finally
            tmrInput.Start()
        End Try
    End Sub

    Private Sub ProcessReceivedData(bytData() As Byte)
        If Not IsNothing(objTelnetConnection) Then
            objTelnetConnection.ChannelInput(bytData)

            If Not blnSuppressEcho Then
                UserSessionLog("In:  " & GetString(bytData, 0, -1))
            End If
        Else
            UserSessionLog("[ProcessReceivedData] -- objTelnetConnection is null")
        End If
    End Sub

    ''' <summary>
    ''' Each call counts one tick. Every fifth tick runs HalfSecondEvent, and the tenth tick runs
    ''' OneSecondEvent and restarts the count, so ticks 5 and 10 both fire the half-second event.
    ''' </summary>
    Sub Poll()
        Static intSecondTimer As Integer
        intSecondTimer += 1
        If intSecondTimer Mod 5 = 0 Then
            HalfSecondEvent()
        End If
        If intSecondTimer >= 10 Then
            intSecondTimer = 0
            OneSecondEvent()
        End If
    End Sub

    Private Sub HalfSecondEvent()
        ' blnMainClosing is checked only after initialization has finished. It forces LinkFailed
        ' without closing the socket here.
        If blnFinishedInitialization AndAlso blnMainClosing Then
            RoutingLog("Aborting telnet sending session because RMS Relay is being closed", False)
            enmState = ELinkStates.LinkFailed
        End If
    End Sub

    Private Sub OneSecondEvent()
        If blnFinishedInitialization Then
            ' While the countdown is running, the pending-disconnect check is skipped. For
            ' example, 60 reaches zero after 60 one-second events without a successful Connect,
            ' and that timeout closes the socket and fails the link.
            If intConnectTimer > 0 Then
                intConnectTimer -= 1
                If intConnectTimer <= 0 Then
                    intConnectTimer = 0
                    queTelnetDisplay.Enqueue("*** Telnet connection timeout")
                    RoutingLog("Telnet connection timeout", False)
                    DisconnectImmediate()
                    enmState = ELinkStates.LinkFailed
                End If
            Else
                ' A disconnect that has waited more than 12 seconds for acknowledgement is forced.
                ' The outcome depends on whether it was a normal disconnect.
                If blnPendingDisconnect And Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then
                    RoutingLog("Telnet timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                    DisconnectImmediate()
                    ' The polling caller is blocked for half a second after the socket is dropped,
                    ' before the final state is chosen.
                    Thread.Sleep(500)

                    If blnNormalDisconnect Then
                        If Not IsNothing(objTelnetConnection) Then
                            enmConnectionResult = objTelnetConnection.SuccessfulConnection()
                        End If
                        enmState = ELinkStates.Disconnected
                    Else
                        enmState = ELinkStates.LinkFailed
                    End If
                End If
            End If
        End If
    End Sub

    Sub SetRadioNetworkConnection(blnRadioNetworkConnectionArg As Boolean)
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
    End Sub

    Public Function SuccessfulConnection() As HFSession.ConnectionResult
        Return enmConnectionResult
    End Function

#End Region

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Stops the repeating timer first, so each time it is enabled it runs Connect only once.
    ''' </summary>
    Private Sub Start() Handles tmrStart.Elapsed
        tmrStart.Stop()

        Connect()
    End Sub

#End Region

End Class
