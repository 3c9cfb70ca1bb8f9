' Drives an external Trimode process as the HF modem over two TCP sockets: a command socket that
' carries text lines and a data socket that carries session bytes. ConnectToTrimode starts the
' process and opens both sockets. SetTrimodeParameters, SetRadioFrequency and Connect then
' configure the channel and place the call. Every command goes through TrimodeCommand, which waits
' until OnTNCCommandResponse clears the shared blnCmdPending flag. The owner must call Poll
' repeatedly to feed received data to the HFConnection, run the busy-channel check and fire the
' timeout handlers. Close restores the base callsign and scanning, then drops both sockets.
Option Compare Text
Option Explicit On
Imports nsoftware.IPWorks
Imports System.Threading
Public Class HFInterface

#Region "Data"

    ''' <summary>
    ''' Countdown of OneSecondEvent ticks for an outgoing call; ResetConnectTimer loads 370, and
    ''' reaching zero marks the link failed.
    ''' </summary>
    Private intConnectTimer As Integer
    Private intBytesSentCount As Integer
    Private intCenterFrequency As Integer
    Private intPeakBPM As Integer
    ''' <summary>
    ''' Sum of the first and third numbers of the last BUFFERS reply, e.g. "BUFFERS 120,30,45" gives
    ''' 120 + 45 = 165.
    ''' </summary>
    Private intTotalSessionBytes As Integer
    ' 0=notbusy  1=busy
    Private intChannelBusyStatus As Integer = 0
    ''' <summary>
    ''' Recorded when READY succeeds in ConnectToTrimode; HalfSecondEvent gives up once more than
    ''' 100 seconds have passed since then while still initializing.
    ''' </summary>
    Private dttTrimodeStartupTime As Date
    Private intPactorLevel As Integer = 0


    Private strCommandReply As String
    Private strStatus As String
    Private strRemoteCallsign As String
    ''' <summary>
    ''' Text of the most recent non-empty command reply, included in the error logged when a command
    ''' fails.
    ''' </summary>
    Private strCmdReply As String = ""
    ''' <summary>
    ''' Command currently or most recently sent; a non-empty value while blnCmdPending is still set
    ''' means a new command was issued before the previous CMD arrived.
    ''' </summary>
    Private strLastCommand As String = ""
    Private strPreviousCommand As String = ""
    Private strLastFrequency As String = ""
    ''' <summary>
    ''' Callsign last sent with MYCALLSIGN, so BlockIncomingCalls can skip resending the placeholder
    ''' callsign when it is already set.
    ''' </summary>
    Private strLastCallsign As String = ""
    Private strCurrentCallsign As String = ""
    Private strCenterFrequency As String = ""
    Private strDialFrequency As String = ""
    Private strDisplayFrequency As String = ""

    ''' <summary>
    ''' Per-command handshake flags: TrimodeCommand sets pending, and the response handler clears it
    ''' on CMD and marks failure on FAULT.
    ''' </summary>
    Private blnHostMode As Boolean
    Private blnNormalDisconnect As Boolean
    Private blnIDSending As Boolean
    Private blnStandby As Boolean
    Private blnDisconnectProcessed As Boolean
    ''' <summary>
    ''' Set after the first DISCONNECT request; a second Disconnect call, or 12 seconds in
    ''' OneSecondEvent, forces the local teardown.
    ''' </summary>
    Private blnPendingDisconnect As Boolean
    Private blnDoFECId As Boolean
    ''' <summary>
    ''' Written by TrimodeCommand and OpenCommandPort and cleared by the socket event handler, so
    ''' these flags are shared between the caller's thread and the event.
    ''' </summary>
    Private blnCmdPending As Boolean = False
    Private blnCmdSuccess As Boolean
    Private blnCmdNotRecognized As Boolean = False
    Private blnSendingID As Boolean
    Private blnRequestBusy As Boolean
    Private blnRadioNetworkConnection As Boolean
    Private blnStartedTrimode As Boolean = False
    Private blnFinishedInitialization As Boolean = False
    Private blnTrimodeError As Boolean = False
    Private blnQuiet As Boolean = False
    ''' <summary>
    ''' Once set, TrimodeCommand refuses every further command and Close skips its restore commands,
    ''' so the rest of the session only tears down.
    ''' </summary>
    Private blnAbortSession As Boolean = False
    ''' <summary>
    ''' When set, any BUSY reply is treated as busy whatever its argument.
    ''' </summary>
    Private blnForceBusy As Boolean = False

    Private objHFSession As HFSession
    Private objHFConnection As HFConnection = Nothing

    Private objRadioControl As Interfaces.IRadio

    ''' <summary>
    ''' Started elsewhere; its Elapsed handler stops it and calls Connect, so one start gives
    ''' exactly one Connect on a timer thread.
    ''' </summary>
    Private WithEvents tmrStart As Timers.Timer

    Private dttStartDisconnect As Date
    Private dttChannelSkip As Date
    ''' <summary>
    ''' Pushed a year ahead again each time DISCONNECTED arrives.
    ''' </summary>
    Private dttDisconnect As Date = Now.AddYears(1)
    Private dttTrimodeStopScanTime As Date
    ''' <summary>
    ''' Starts at construction time, so Close and SetRadioFrequency wait up to 5 seconds after
    ''' construction as well as after each reported disconnect.
    ''' </summary>
    Private dttDisconnectTime As Date = System.DateTime.UtcNow

    Private WithEvents objIPPortData As Ipport

    Private WithEvents objIPPortCommands As Ipport

    ''' <summary>
    ''' Synchronized wrappers, because the socket event handlers enqueue while Poll and other code
    ''' on other threads read.
    ''' </summary>
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Initial capacity 32000 with growth factor 2; holds raw byte arrays from the data socket
    ''' until ProcessInputData passes them on.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))

    ''' <summary>
    ''' Starts as ConnectFail and is only raised by asking the HFConnection at disconnect time, so a
    ''' call that never connects reports failure.
    ''' </summary>
    Private enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail

    'Channel busy monitoring stuff
    Private enmState As ELinkStates = ELinkStates.Undefined
    ''' <summary>
    ''' Busy-check phase: Waiting lets the channel settle, Checking waits for a busy reply, and Idle
    ''' means no check is running.
    ''' </summary>
    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle
    Private enmBusyState As BusyState = BusyState.Unknown

    ''' <summary>
    ''' Tracks whether Trimode is initializing, scanning unattended, stopping its scan or stopped;
    ''' TrimodeReady exposes it to the caller.
    ''' </summary>
    Private enmTrimodeScanState As TrimodeScanState = TrimodeScanState.ProgramInitializing

    Public Sub New(ByVal objParent As HFSession, ByVal blnRadioNetworkConnectionArg As Boolean)

        objHFSession = objParent
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg

        ' Address and ports come from the INI file; the data port is always the command port plus
        ' one, e.g. 8510 gives 8511.
        intTrimodeCommandPort = objINIFile.GetInteger("Properties", "Trimode Command Port", 8510)
        intTrimodeDataPort = intTrimodeCommandPort + 1
        strTrimodeAddress = objINIFile.GetString("Properties", "Trimode IP Address", "127.0.0.1")

        'physical connection has been opened so indicate initialized
        enmState = ELinkStates.Initialized


        ' Until ConnectToTrimode finishes, blnFinishedInitialization stays False, which keeps
        ' HalfSecondEvent and OneSecondEvent from acting.
        enmTrimodeScanState = TrimodeScanState.ProgramInitializing
        blnFinishedInitialization = False

        'should disable the timer when not in use
        tmrStart = New Timers.Timer
        ' A 1 ms repeating interval fires almost at once after a Start, and Start stops the timer
        ' on its first tick, so it never repeats.
        tmrStart.AutoReset = True
        tmrStart.Interval = 1

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True only when both sockets are open and Trimode has been told to stop unattended
    ''' scanning. Every return path, including the exception handler, sets blnFinishedInitialization
    ''' so the poll handlers can run afterwards. intTrimodeStage records how far the sequence got,
    ''' and the catch block reports it.
    ''' </summary>
    Public Function ConnectToTrimode() As Boolean

        enmTrimodeScanState = TrimodeScanState.ProgramInitializing

        Dim intTrimodeStage As Integer = 0

        Try

            intTrimodeStage = 1
            ' The global first-send flag makes the configuration step run once per program run,
            ' before the process is checked.
            If blnFirstHFSend Then
                blnFirstHFSend = False

                ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)

            End If
            intTrimodeStage = 2
            If IsTrimodeRunning() = False Then
                'Start Trimode
                intTrimodeStage = 3
                ' A freshly started process gets 20 seconds before the command port is tried;
                ' blnStartedTrimode records that this instance launched it.
                If StartTrimode() = False Then

                    'Unable to start Trimode
                    intTrimodeStage = 4

                    Exception("[TrimodeInterface 1] Unable to start Trimode", False)
                    RoutingLog("Unable to start Trimode", False)
                    queSessionDisplay.Enqueue("*** Unable to start Trimode")

                    blnFinishedInitialization = True '(this is really message back to show an error condition occurs
                    Return False

                Else
                    blnStartedTrimode = True
                    'This wait is necessary because Trimode takes awhile to start up
                    Thread.Sleep(20000)

                    ' Switching TopMost on and straight off again raises the session window above
                    ' other windows once.
                    objHFSession.TopMost = True
                    Thread.Sleep(5)
                    objHFSession.TopMost = False


                End If

            End If

            intTrimodeStage = 5
            ' If the command port will not open, both sockets are dropped, the process is killed,
            ' reconfigured without the first-send flag and restarted, and the port is tried
            ' exactly once more.
            If OpenCommandPort() = False Then
                intTrimodeStage = 6
                RoutingLog("Unable to open command port to Trimode.  Restarting Trimode.", False)

                If Not (IsNothing(objIPPortCommands)) Then
                    If objIPPortCommands.Connected Then objIPPortCommands.Disconnect()
                End If
                objIPPortCommands = Nothing

                intTrimodeStage = 7
                If Not (IsNothing(objIPPortData)) Then
                    If objIPPortData.Connected Then objIPPortData.Disconnect()
                End If
                objIPPortData = Nothing

                intTrimodeStage = 8


                RoutingLog("Attempting to stop Trimode", False)
                ' The 5-second pause gives the killed process time to release both ports before
                ' the new one binds them.
                KillTrimode()

                'So the two ports are free
                Thread.Sleep(5000)

                intTrimodeStage = 9
                'Configure Trimode for handling the incoming connection from RMS Relay
                ConfigureTrimodeForRMSRelay(strTrimodeFolder, False)

                intTrimodeStage = 10
                RoutingLog("Restarting Trimode", False)
                StartTrimode()
                'This wait is necessary because Trimode takes awhile to start up
                Thread.Sleep(20000)

                objHFSession.TopMost = True
                Thread.Sleep(5)
                objHFSession.TopMost = False

                intTrimodeStage = 11
                If OpenCommandPort() Then
                    RoutingLog("Successfully connected to Trimode after stopping and restarting it.", False)
                Else
                    intTrimodeStage = 12
                    Exception("[TrimodeInterface 2] Unable to open command port to Trimode on port " & CStr(intTrimodeCommandPort) & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make command connection to Trimode on port " & CStr(intTrimodeCommandPort) & " at " & strTrimodeAddress)
                    enmTrimodeScanState = TrimodeScanState.CannotConnectToTrimode
                    blnFinishedInitialization = True
                    Return False

                End If

            End If

            Thread.Sleep(100)

            intTrimodeStage = 13
            ' Forcing QUIET FALSE sends the command even when blnQuiet already says False, so
            ' Trimode's state matches the flag from here on.
            SetQuiet(False, "Interface.ConnectToTrimode", True)

            ' A failed or unrecognized READY is taken to mean Trimode is already scanning, so the
            ' stop-scan step below still runs; a good READY stamps the startup time instead.
            Dim blnResult As Boolean = TrimodeCommand("READY")
            intTrimodeStage = 14
            If blnResult = False Or blnCmdNotRecognized Then
                'Trimode may not have been configured for RMS Relay
                enmTrimodeScanState = TrimodeScanState.Scanning
            Else
                dttTrimodeStartupTime = System.DateTime.UtcNow
            End If

            intTrimodeStage = 15
            ' The reply handler stores the process ID in a global; a missing or unparseable value
            ' is ignored.
            TrimodeCommand("TRIMODEPROCESSID")

            intTrimodeStage = 16
            ' SCAN TRUE followed by SCANSTOP FALSE puts Trimode in a known scanning state before
            ' any stop is requested; either failing aborts the session.
            If TrimodeCommand("SCAN TRUE") = False Then
                intTrimodeStage = 17
                'There was a problem.  RMS Relay can't handle incoming on this connection.
                RoutingLog("Error sending SCAN TRUE.  Aborting session.", False)
                blnFinishedInitialization = True
                AbortSession()
                Return False
            End If

            intTrimodeStage = 18
            If TrimodeCommand("SCANSTOP FALSE") = False Then
                intTrimodeStage = 19
                'There was a problem.  RMS Relay can't handle incoming on this connection.
                RoutingLog("Error sending SCANSTOP FALSE.  Aborting session.", False)
                blnFinishedInitialization = True
                AbortSession()
                Return False
            End If

            Thread.Sleep(500)

            intTrimodeStage = 20
            ' The state is Scanning either from the READY TRUE reply or from the failed READY
            ' above. SCANSTOP TRUE is tried first, and if it fails SCAN False is tried, followed
            ' by 5 seconds to let the scan halt.
            If enmTrimodeScanState = TrimodeScanState.Scanning Then

                ' Trimode is currently scanning unattended on the default channel.
                intTrimodeStage = 21
                RoutingLog("Ask Trimode to stop scanning", False)
                dttTrimodeStopScanTime = System.DateTime.UtcNow
                enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop
                intTrimodeStage = 22
                If TrimodeCommand("SCANSTOP TRUE") = False Then
                    intTrimodeStage = 23
                    If TrimodeCommand("SCAN False") = False Then
                        'Couldn't stop Trimode from scanning.  Give up for now.
                        intTrimodeStage = 24
                        enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                        blnFinishedInitialization = True
                        RoutingLog("Unable to stop Trimode scanning", False)
                        Return False
                    Else
                        intTrimodeStage = 25
                        Thread.Sleep(5000)
                        enmTrimodeScanState = TrimodeScanState.StoppedScanning
                    End If
                End If

            End If

            intTrimodeStage = 26
            ' A data-port failure drops both sockets and restarts the process, which also kills
            ' the command socket, so both ports are reopened, with the data port only tried if the
            ' command port opens.
            If OpenDataPort() = False Then
                intTrimodeStage = 27
                RoutingLog("Unable to open data port to Trimode.  Stopping and restarting Trimode.", False)

                If Not (IsNothing(objIPPortCommands)) Then
                    If objIPPortCommands.Connected Then objIPPortCommands.Disconnect()
                End If
                objIPPortCommands = Nothing

                intTrimodeStage = 28
                If Not (IsNothing(objIPPortData)) Then
                    If objIPPortData.Connected Then objIPPortData.Disconnect()
                End If
                intTrimodeStage = 29
                objIPPortData = Nothing

                'Stop and restart Trimode
                KillAndRestartTrimode("Unable to open data port to Trimode.")

                intTrimodeStage = 30
                If Not OpenCommandPort() OrElse Not OpenDataPort() Then
                    'Unable to open data port
                    intTrimodeStage = 31
                    Exception("[TrimodeInterface 3] Unable to open data port to Trimode on port " & CStr(intTrimodeDataPort) & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make data connection to Trimode on port " & CStr(intTrimodeDataPort) & " at " & strTrimodeAddress)
                    blnFinishedInitialization = True
                    AbortSession()
                    Return False

                End If

            End If

            intTrimodeStage = 32
            blnFinishedInitialization = True
            Return True
        Catch ex As Exception
            Exception("[TrimodeInterface 4, Stage " & intTrimodeStage & "] Exception: " & Err.Description, False)
            blnFinishedInitialization = True
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lets the owner follow initialization and scan-stop progress, which the reply handler and
    ''' HalfSecondEvent keep changing after ConnectToTrimode returns.
    ''' </summary>
    Public Function TrimodeReady() As TrimodeScanState

        Return enmTrimodeScanState

    End Function


    Public Function OpenSerialPort() As Boolean

        ' This function is a null, because Trimode does not use an external radio.
        Return True

    End Function

    ''' <summary>
    ''' Retries for as long as less than 15 seconds have passed since the last good moment. After
    ''' the socket connects it waits up to 20 seconds for blnCmdPending to be cleared by the first
    ''' reply, and returns True on that reply. A socket that fails to connect or drops returns
    ''' False, so the 15-second retry only repeats when the connection ends without an exception and
    ''' the object survives.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean
        Dim datStart As Date = Now, intStage As Integer = 1
        Try
            If (Not IsNothing(objIPPortCommands)) Then objIPPortCommands = Nothing

            intStage = 2
            objIPPortCommands = New Ipport

            queSessionDisplay.Enqueue("*** Connecting to Trimode port " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString)
            RoutingLog("Connecting to Trimode port " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString, False)
            While Now.Subtract(datStart).TotalSeconds < 15
                intStage = 3
                If IsNothing(objIPPortCommands) Then
                    RoutingLog("Unable to open command port to Trimode stage 3 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                Try
                    With objIPPortCommands
                        'open TCP/IP socket to the TNC
                        .Timeout = 600
                        .Linger = True
                        .KeepAlive = True
                        .AcceptData = True
                        'set EOL to appropriate character
                        .EOL = vbCr
                        .RemoteHost = strTrimodeAddress
                        .RemotePort = intTrimodeCommandPort

                        ' Setting Connected False and then True makes the component drop and
                        ' reopen the socket with the settings above; the pending flags are armed
                        ' first so the first reply counts as the handshake.
                        .Connected = False

                        Thread.Sleep(10)

                        blnCmdSuccess = True
                        blnCmdPending = True 'event
                        .Connected = True

                        Thread.Sleep(100)

                    End With
                Catch ex As Exception
                    Exception("[TrimodeInterface.OpenCommandPort stage " & intStage.ToString & "] Exception opening command port: " & Err.Description, False)
                    objIPPortCommands = Nothing
                End Try
                intStage = 4

                Thread.Sleep(100)
                If IsNothing(objIPPortCommands) OrElse objIPPortCommands.Connected = False Then
                    RoutingLog("Unable to open command port to Trimode stage 4 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                intStage = 5
                SetQuiet(False, "Interface.OpenCommandPort", True)

                intStage = 6
                Dim datCmdStart As Date = Now
                While objIPPortCommands.Connected = True
                    ' Resetting datStart while connected keeps the outer 15-second limit from
                    ' expiring during the 20-second reply wait.
                    datStart = Now  ' Reset start time of overall routine while things look OK.

                    If Now.Subtract(datCmdStart).TotalSeconds > 20 Then
                        Exception("[TrimodeInterface.OpenCommandPort 5] CMD Response 20 sec Timeout", False)
                        Return False
                    Else
                        If blnCmdPending = False Then
                            Return True
                        End If
                    End If

                    Thread.Sleep(100)
                End While
                intStage = 7
                If IsNothing(objIPPortCommands) Then
                    RoutingLog("Unable to open command port to Trimode stage 7 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If
                If objIPPortCommands.Connected = False Then    ' unsuccessful connection so far...
                    ' Turning Linger off before the next attempt lets the failed socket close
                    ' without waiting.
                    objIPPortCommands.Linger = False
                    Thread.Sleep(500)
                End If

            End While
            Exception("[TrimodeInterface.OpenCommandPort 6] 20 sec Timeout. Could not connect to Trimode Command Port on port " & CStr(intTrimodeCommandPort), False)
        Catch ex As Exception
            Exception("[TrimodeInterface.OpenCommandPort stage " & intStage.ToString & "] Exception opening command port: " & Err.Description, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Connects the data socket and polls every 100 ms for up to 10 seconds; the result is whatever
    ''' Connected reports at the end. A Connect exception runs the full Close sequence before
    ''' returning False.
    ''' </summary>
    Private Function OpenDataPort() As Boolean
        Dim datClose As Date

        objIPPortData = New Ipport
        Try
            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strTrimodeAddress, intTrimodeDataPort)
            End With
        Catch ex As Exception
            Exception("[TrimodeInterface.OpenDataPort] " & Err.Description, False)
            Exception("[TrimodeInterface.OpenDataPort] Unable to open TCP/IP port - " & strTrimodeAddress & ": " & intTrimodeDataPort.ToString & " - restarting session", False)
            Call Close()
            Return False
        End Try
        datClose = Now.AddSeconds(10)
        Do
            If datClose < Now Then
                Exit Do
            ElseIf objIPPortData.Connected Then
                Exit Do
            End If
            Thread.Sleep(100)
        Loop
        Return objIPPortData.Connected

    End Function

    ''' <summary>
    ''' Sends QUIET only when the requested value differs from the remembered one, or when False is
    ''' forced. Because blnQuiet starts False, SetQuiet(False) without force sends nothing until
    ''' something has set it True. The flag is updated even if the command failed, and the result is
    ''' True whenever nothing was sent.
    ''' </summary>
    Public Function SetQuiet(ByVal blnQuietValue As Boolean, Optional ByVal strCaller As String = "", Optional ByVal blnForce As Boolean = False) As Boolean

        Dim blnResult As Boolean = True

        If blnQuietValue <> blnQuiet Or (blnQuietValue = False And blnForce) Then
            If blnQuietValue Then
                blnResult = TrimodeCommand("QUIET TRUE")
            Else
                blnResult = TrimodeCommand("QUIET FALSE")
            End If
            blnQuiet = blnQuietValue
        End If
        Return blnResult

    End Function


    Public Function SetTrimodeParameters() As Boolean
        Dim blnResult As Boolean
        Dim strEnableBusy As String

        ' Each step returns False at the first failed command: quiet off, busy monitoring,
        ' placeholder callsign, FLAGCALLSIGN, quiet off again.
        blnResult = SetQuiet(False, "Interface.SetTrimodeParameters 1", False)

        If blnResult = False Then
            Return blnResult
        End If

        'Tell Trimode to monitor busy during RMS Relay sending sessions

        If blnPactorBusy Then
            ' blnPactorBusy picks the Enhanced busy-detection keyword; otherwise plain busy
            ' monitoring is enabled.
            strEnableBusy = "ENABLEBUSY Enhanced"
        Else
            strEnableBusy = "ENABLEBUSY True"
        End If

        blnResult = TrimodeCommand(strEnableBusy)
        If blnResult = False Then
            Return False
        End If

        'This command is to work around a Trimode bug, but it should be harmless
        BlockIncomingCalls()

        'Tell Trimode to let us know when a ROBUST call comes in from 'XXXXX' as a way 
        'of knowing that it occurred
        blnResult = TrimodeCommand("FLAGCALLSIGN True")
        If blnResult Then
            ' A successful FLAGCALLSIGN is remembered both in the global flag and in the INI file.
            blnFlagHFcalls = True
            objINIFile.WriteBoolean("Properties", "Flag HF Calls", True)
        Else
            Return False
        End If

        ' The channel is assumed free here, and dttChannelSkip restarts the busy-check clock.
        enmBusyState = BusyState.Free

        dttChannelSkip = Now
        blnResult = SetQuiet(False, "Interface.SetTrimodeParameters 2", False)
        If blnResult = False Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Sub BlockIncomingCalls()

        'Need to work around a Trimode bug.  The only way to get the "FLAGCALLSIGN True" command 
        'to work with Trimode is to change the base callsign tempoarily to "XXXXX."  Make sure that
        'we return the base callsign to it's actual setting before the new connection starts

        If strLastCallsign <> "XXXXX" Then
            ' Sends the placeholder callsign only once; SetStationCallsign overwrites
            ' strLastCallsign, so the next call here sends it again.
            RoutingLog("Set TNC not to accept incoming calls", False)

            SetQuiet(False, "Interface.BlockIncomingCalls", False)

            TrimodeCommand("MYCALLSIGN XXXXX")
            strLastCallsign = "XXXXX"
        End If

    End Sub
    ''' <summary>
    ''' For a radio-network connection that is not asking for the base callsign, a suffix is added:
    ''' a callsign shorter than 7 characters gets "-R" (5 characters become 7), and a longer one
    ''' gets just "R" (7 become 8). Any other case uses the site callsign unchanged. The chosen
    ''' value is remembered before the command is sent.
    ''' </summary>
    Public Function SetStationCallsign(ByVal blnBase As Boolean) As Boolean

        If blnRadioNetworkConnection And blnBase = False Then

            If strSiteCallsign.Length < 7 Then
                strLastCallsign = strSiteCallsign & "-R"
            Else
                strLastCallsign = strSiteCallsign & "R"
            End If

        Else

            strLastCallsign = strSiteCallsign

        End If

        ' This function configures the TNC to use a specified callsign.
        Return TrimodeCommand("MYCALLSIGN " & strLastCallsign)

    End Function

    ''' <summary>
    ''' Starts the busy check in Waiting and sends a first BUSY right away. The reply only counts
    ''' once Poll moves to Checking after the settle time, because the BUSY handler sets
    ''' intChannelBusyStatus only in the Checking state.
    ''' </summary>
    Public Sub BeginMonitoringBusy()

        'This subroutine tells Trimode to start checking if the frequency is busy

        SetQuiet(False, "Interface.BeginMonitoringBusy", False)

        blnPendingDisconnect = False

        enmState = ELinkStates.Initialized
        enmBusyState = BusyState.Unknown

        intChannelBusyStatus = 0

        dttChannelSkip = Now

        enmChannelSkipState = ChannelSkipState.Waiting

        TrimodeCommand("BUSY")

    End Sub

    Public Function CheckingBusy() As Boolean
        ' True while either phase of the busy check is running, so the caller can wait until Poll
        ' leaves the channel idle.
        If enmChannelSkipState = ChannelSkipState.Checking Or enmChannelSkipState = ChannelSkipState.Waiting Then Return True Else Return False
    End Function

    Public Function GetLinkState() As ELinkStates
        Return enmState
    End Function

    ''' <summary>
    ''' Only sets or clears the flag; the effect comes from TrimodeCommand refusing commands and
    ''' Close skipping its restore steps while it is set.
    ''' </summary>
    Public Sub AbortSession(Optional ByVal blnAbort As Boolean = True)

        blnAbortSession = blnAbort

        If blnAbort Then

            RoutingLog("Aborting the current HF session.", False)

        End If

    End Sub

    Public Function GetAbortSession() As Boolean

        Return blnAbortSession

    End Function

    ''' <summary>
    ''' Outside a live connection this is just Close. When connected, the state is set to LinkFailed
    ''' before Close, so Close's own connected-only DisconnectImmediate step does not run.
    ''' </summary>
    Public Sub Abort()

        If enmState <> ELinkStates.Connected Then
            Call Close()
            Exit Sub
        End If

        RoutingLog("Sending abort command to Trimode.  New state = LinkFailed", False)

        SetQuiet(False, "Interface.Abort", False)

        enmState = ELinkStates.LinkFailed

        Call Close()
    End Sub

    Public Function Close() As Boolean

        ' The Static flag turns a nested call during a close into a no-op that returns True; it is
        ' cleared at the end, so a later Close runs in full.
        Static blnClosing As Boolean

        If blnClosing Then
            'Close already called
            Return True
        Else
            blnClosing = True
        End If

        enmChannelSkipState = ChannelSkipState.Idle

        If enmState = ELinkStates.Connected Then
            DisconnectImmediate()
        End If

        ' Waits until at least 5 seconds have passed since the last reported disconnect, checking
        ' every half second.
        While System.DateTime.UtcNow.Subtract(dttDisconnectTime).TotalSeconds < 5
            Thread.Sleep(500)
        End While

        ' Skipped after an abort, because TrimodeCommand would refuse these commands anyway.
        ' Otherwise the base callsign and unattended scanning are restored before Trimode is told
        ' to close the command link.
        If blnAbortSession = False Then
            SetQuiet(False, "Interface.Close", False)
            SetStationCallsign(True)

            ' Return Trimode to scanning unattended
            TrimodeCommand("SCAN TRUE")
            TrimodeCommand("SCANSTOP FALSE")

            RoutingLog("Closing command connection to Trimode", False)

            TrimodeCommand("CLOSE")

        End If

        Thread.Sleep(500)

        ' Both sockets are disconnected and released whatever happened above, so the next
        ' ConnectToTrimode builds them fresh.
        If (Not IsNothing(objIPPortData)) Then
            If objIPPortData.Connected Then objIPPortData.Disconnect()
        End If
        objIPPortData = Nothing

        If (Not IsNothing(objIPPortCommands)) Then
            If objIPPortCommands.Connected Then
                RoutingLog("Disconnecting TCP/IP command socket connection to Trimode", False)
                objIPPortCommands.Disconnect()
            End If
        End If
        objIPPortCommands = Nothing

        blnClosing = False

        Return True
    End Function


    Public Sub SetCallsign(ByVal strCallsign As String)

        '   This routine saves the callsign of the remote end of the connection for use with the 
        '   call command.

        strCurrentCallsign = strCallsign
        ResetConnectTimer()

    End Sub

    Private Sub ResetConnectTimer()

        ' 370 OneSecondEvent ticks, about 370 seconds if Poll runs ten times a second.
        intConnectTimer = 370

    End Sub

    Public Function Connect() As Boolean

        '   This routine starts the automated connection process with the TNC.  It saves the 
        '   callsign of the remote RMS and connects in CDR mode.  It also makes sure that the 
        '   busy channel check function is switched off.


        Dim strPropagationQuality As String
        ' Logs and reports the call, sets the state to Connecting and the result to ConnectFail,
        ' then sends the station callsign, TARGETCALLSIGN and INITIATECALL 300 in that order,
        ' returning False at the first failed step. The connection object is only created later,
        ' when CONNECTED arrives.
        If blnAbortSession Then Return False

        strPropagationQuality = GetPropagationQuality(strCurrentCallsign, intCenterFrequency)


        ReportEvent("CallingRMS", "", strCurrentCallsign, "", "",
    "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality)
        queSessionDisplay.Enqueue("*** Calling " & strCurrentCallsign & " on " &
             strDisplayFrequency & " kHz (" & strDialFrequency & " dial) via " &
             PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality)

        RoutingLog("Calling " & strCurrentCallsign & " on " &
             strDisplayFrequency & " kHz (" & strDialFrequency & " dial) via " &
             PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality, False)

        blnNormalDisconnect = False
        blnDisconnectProcessed = False

        enmConnectionResult = HFSession.ConnectionResult.ConnectFail

        ResetConnectTimer()

        enmChannelSkipState = ChannelSkipState.Idle

        enmState = ELinkStates.Connecting

        SetQuiet(False, "Interface.Connect", False)

        If SetStationCallsign(False) = False Then
            Return False
        End If

        If Not (objHFConnection Is Nothing) Then
            ' An HFConnection left over from an earlier call is given the current frequency.
            objHFConnection.SetCenterFrequency(intCenterFrequency)
        End If

        If Not TrimodeCommand("TARGETCALLSIGN " & strCurrentCallsign) Then
            Return False
        Else

            RoutingLog("Tell Trimode to start calling " & strCurrentCallsign, False)

            If Not TrimodeCommand("INITIATECALL 300") Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes the bytes straight to the data socket. An empty array or a missing socket sends
    ''' nothing; a Nothing array raises inside the Try and is only logged. Outgoing data is echoed
    ''' to the session log unless blnSuppressEcho is set.
    ''' </summary>
    Public Sub DataToSend(ByVal bytData As Byte())

        Try

            If bytData.Length > 0 And Not IsNothing(objIPPortData) Then

                objIPPortData.DataToSendB = bytData

                If blnSuppressEcho = False Then
                    UserSessionLog("Out: " & GetString(bytData, 0, -1))
                End If

            End If
        Catch ex As Exception
            Exception("[TrimodeInterface.DataToSend] - " & Err.Description, False)
        End Try

    End Sub

    Public Sub DataToSend(ByVal strData As String)

        Call DataToSend(GetBytes(strData))

    End Sub

    Public Sub Disconnect()

        '   This routine takes the connection back to the TNC in 
        '   command mode so that other commands can be sent.

        RoutingLog("[TrimodeInterface:Disconnect] -- Disconnect called", False)
        ' Captures the HFConnection's own success verdict before any teardown, so
        ' SuccessfulConnection reflects it.
        If Not IsNothing(objHFConnection) Then
            enmConnectionResult = objHFConnection.SuccessfulConnection()
            RoutingLog("[TrimodeInterface:Disconnect] -- Disconnection occurred. Successful connection =" & enmConnectionResult.ToString, False)
        End If

        ' Enquire as to TNC state.
        If enmState <> ELinkStates.Disconnected And enmState <> ELinkStates.LinkFailed Then

            ' Disconnect works in two steps: the first call sends DISCONNECT and marks it pending;
            ' a second call while still pending tears down locally. The final state is
            ' Disconnected if a connection object existed and LinkFailed otherwise. Already
            ' Disconnected or LinkFailed states are left alone.
            If Not (objHFConnection Is Nothing) Then
                objHFConnection.CancelDisconnectTimer()
            End If

            If blnPendingDisconnect Then
                'This is the second time that I have tried to disconnect without success
                DisconnectImmediate()
                blnPendingDisconnect = False
                If Not IsNothing(objHFConnection) Then
                    objHFConnection.Close()
                    objHFConnection = Nothing
                    enmState = ELinkStates.Disconnected
                Else
                    enmState = ELinkStates.LinkFailed
                End If
            Else
                blnPendingDisconnect = True
                dttStartDisconnect = Now
                RoutingLog("Telling Trimode to disconnect", False)
                TrimodeCommand("DISCONNECT")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends nothing to Trimode itself: it only clears quiet, stops any busy check and forgets the
    ''' last reply, so callers set the link state themselves.
    ''' </summary>
    Private Function DisconnectImmediate() As Boolean

        SetQuiet(False, "Interface.DisconnectImmediate", False)

        enmChannelSkipState = ChannelSkipState.Idle

        strCommandReply = ""

        Return True

    End Function

    Private Function InitializeTheTNC() As Boolean
        'This is an obsolete routine
        Return True
    End Function

    ''' <summary>
    ''' Sends one command line and waits up to 60 seconds, in 10 ms steps, for the reply handler to
    ''' clear blnCmdPending, then returns blnCmdSuccess. Refuses all commands while aborting and
    ''' aborts if the command socket is gone. A send error aborts the session; a "would block" error
    ''' also sets blnTrimodeError so OneSecondEvent restarts Trimode. A timeout aborts, marks the
    ''' link failed and restarts Trimode before returning False. An empty command returns True
    ''' without sending.
    ''' </summary>
    Private Function TrimodeCommand(ByVal strCommand As String) As Boolean

        If blnAbortSession Then Return False

        If strCommand Is Nothing OrElse strCommand = "" Then Return True 'Do not send empty command, but do not flag as error

        If objIPPortCommands Is Nothing OrElse objIPPortCommands.Connected = False Then
            AbortSession()
            Return False
        End If

        ' These two checks only log; the command is still sent.
        If blnQuiet And strCommand <> "QUIET FALSE" Then
            Exception("Trying to send command with Trimode QUIET = True: " & strCommand, False)
        End If
        If blnCmdPending And strLastCommand <> "" Then
            Exception("Trying to send command before last command finished.  Last=" & strLastCommand & ", New=" & strCommand, False)
        End If

        ' All handshake flags are reset before sending, so a reply from an older command cannot be
        ' mistaken for this one's result.
        strCmdReply = ""
        blnCmdSuccess = True
        blnCmdPending = True 'event
        blnCmdNotRecognized = False
        strPreviousCommand = strLastCommand
        strLastCommand = strCommand

        Try
            objIPPortCommands.SendLine(strCommand)
        Catch ex As Exception

            Exception("[TrimodeCommand] Error sending command (B): " & Err.Description, False)
            If Err.Description.Contains("would block") Then
                blnTrimodeError = True
            End If

            AbortSession()
            Return False
        End Try

        Thread.Sleep(10)    ' An unwanted pause in what might be an event-driven processing stream!

        Dim dttWaitStart As Date = Now.AddSeconds(60)

        Do

            Thread.Sleep(10)

            If Not blnCmdPending Then   ' Reply and action received...
                ' A "not recognized" fault still returns False but is not logged here, since
                ' callers such as the READY check handle that case themselves.
                If blnCmdSuccess = False And blnCmdNotRecognized = False Then
                    Exception("[TrimodeCommand] Error on cmd (E) CmdSuccess=" & blnCmdSuccess.ToString & ", CmdNotRecognized=" & blnCmdNotRecognized.ToString & " : " & strCommand & " : " & strCmdReply, False)
                End If
                Return blnCmdSuccess
            End If

        Loop While dttWaitStart >= Now

        blnCmdPending = False
        RoutingLog("[TrimodeCommand] Timeout sending command to Trimode. Stopping & restarting Trimode (D): " & strCommand, False)
        AbortSession()

        enmState = ELinkStates.LinkFailed

        KillAndRestartTrimode("Timeout sending command to Trimode.")

        Return False

    End Function

    ''' <summary>
    ''' Runs for each line from the command socket. The reply is trimmed, uppercased and split on
    ''' single spaces; replies with two or more words are matched on the first word. A bare CMD or
    ''' DISCONNECTED arrives as a single word. CMD in either form clears blnCmdPending and releases
    ''' the waiting TrimodeCommand.
    ''' </summary>
    Private Sub OnTNCCommandResponse(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn

        Dim strReply As String
        Dim strParts() As String
        Dim strKeyword As String
        Dim strBuffers() As String

        strReply = e.Text.Trim.ToUpper

        'Exit if the reply is empty
        If strReply = "" Then Exit Sub

        strCmdReply = strReply

        strParts = strReply.Trim.ToUpper.Split(" "c)

        Select Case strParts.Length

            Case Is > 1

                strKeyword = strParts(0)

                Select Case strKeyword
                    Case "CMD"
                        blnCmdPending = False
                        Return

                    Case "READY"
                        ' READY TRUE only moves the state forward from ProgramInitializing, so it
                        ' cannot undo a later stop-scan state.
                        If strParts(1) = "TRUE" Then
                            If enmTrimodeScanState = TrimodeScanState.ProgramInitializing Then
                                enmTrimodeScanState = TrimodeScanState.Scanning
                            End If
                        End If
                        Return

                    Case "SCANSTOPPED"
                        If strParts(1) = "TRUE" Then
                            If enmTrimodeScanState <> TrimodeScanState.StoppedScanning Then
                                RoutingLog("Trimode reported that it stopped scanning", False)
                                enmTrimodeScanState = TrimodeScanState.StoppedScanning
                            End If
                        Else
                            If enmTrimodeScanState <> TrimodeScanState.CannotStopScanning Then
                                RoutingLog("Trimode reported that it cannot stop scanning", False)
                                enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                            End If
                        End If
                        Return

                    Case "CONNECTED"
                        ' Every "-0" in the callsign is removed, so "CALL-0" becomes "CALL".
                        strRemoteCallsign = strParts(1).Replace("-0", "")
                        RoutingLog("Trimode connected to " & strRemoteCallsign, False)

                        Dim strPropagationQuality As String = GetPropagationQuality(strRemoteCallsign, intCenterFrequency)

                        ReportEvent("ConnectedRMS", "", strRemoteCallsign, "", "",
                            "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality)


                        ' A live connection gets a new HFConnection, so Poll starts handing it the
                        ' queued data, and the connect timer is cleared to stop the call timeout.
                        queTNCStatus.Enqueue("D")

                        objHFSession.queBusyStatus.Enqueue("GConnected")

                        enmState = ELinkStates.Connected
                        intConnectTimer = 0
                        intBytesSentCount = 0

                        objHFConnection = New HFConnection(Me, blnRadioNetworkConnection)
                        objHFConnection.SetCallsign(strCurrentCallsign)
                        objHFConnection.SetCenterFrequency(intCenterFrequency)

                        Return

                    Case "FAULT"
                        ' FAULT marks failure but leaves blnCmdPending set, so TrimodeCommand
                        ' still waits for the CMD that follows.
                        blnCmdSuccess = False

                        If strReply.ToUpper.Contains("COMMAND NOT RECOGNIZED") Then
                            blnCmdNotRecognized = True
                        Else
                            queTNCStatus.Enqueue("F" & strReply)
                        End If
                        RoutingLog("Trimode reported fault: " & strReply, False)
                        Return

                    Case "SPEEDTEST"
                        ' The modal message box holds this handler until the user dismisses it.
                        MsgBox("Computer speed test result: " & strParts(1), MsgBoxStyle.Information)
                        Return


                    Case "BUSY"
                        ' TNC is acknowledging a Busy request

                        If strParts(1).ToUpper = "TRUE" Or blnForceBusy Then
                            ' The busy status is only recorded during the Checking phase, and
                            ' status messages are only queued while a busy check is running and no
                            ' call is connecting, connected or disconnected.
                            enmBusyState = BusyState.Busy
                            If enmChannelSkipState = ChannelSkipState.Checking Then
                                intChannelBusyStatus = 1
                            End If
                            If enmState <> ELinkStates.Connected And enmState <> ELinkStates.Connecting _
                                And enmState <> ELinkStates.Disconnected Then
                                If enmChannelSkipState <> ChannelSkipState.Idle Then
                                    queTNCStatus.Enqueue("AChannel Busy")
                                    objHFSession.queBusyStatus.Enqueue("RChannel busy")
                                End If
                            End If
                        End If

                        Return

                    Case "BUFFERS"

                        ' Expects three comma-separated numbers: received, then two outgoing
                        ' counts. E.g. "120,30,45" shows "In: 120  Out: 30/45". Fewer than three
                        ' fields are ignored.
                        strBuffers = strParts(1).Split(","c)
                        If strBuffers.Length >= 3 Then
                            intTotalSessionBytes = CInt(strBuffers(0)) + CInt(strBuffers(2))
                            queBufferStatus.Enqueue(GetBytes("In: " & strBuffers(0) & "  Out: " & strBuffers(1) & "/" & strBuffers(2)))
                            Try
                                OnTNCBytesSent(Math.Max(0, CInt(strBuffers(2))))
                                OnTNCBytesReceived(Math.Max(0, CInt(strBuffers(0))))
                            Catch
                                Exception("[TrimodeInterface.OnWmCommandResponse] BUFFERS response: " & strReply, False)
                            End Try
                        End If

                    Case "TRIMODEPROCESSID"

                        Try
                            intTrimodeProcessID = Convert.ToInt32(strParts(1))
                        Catch ex As Exception

                        End Try

                    Case Else
                        RoutingLog("[TrimodeInterface:OnTNCCommandResponse] -- Trimode send unexpected reply (" & strParts.Length.ToString() & ") = " & strReply, False)
                        Return
                End Select

            Case Else

                strKeyword = strParts(0)

                Select Case strKeyword
                    Case "CMD"

                        blnCmdPending = False
                        Return

                    Case "DISCONNECTED"
                        ' Disconnection successful

                        Dim blnLinkConnected As Boolean = True

                        ' DISCONNECTED ends both a pending disconnect and any outstanding command,
                        ' resets the connect timer and echo suppression, and reports the channel
                        ' free.
                        If Not (objHFConnection Is Nothing) Then
                            objHFConnection.CancelDisconnectTimer()
                        End If

                        blnPendingDisconnect = False
                        blnSuppressEcho = False
                        dttDisconnect = Now.AddYears(1)

                        queTNCStatus.Enqueue("AChannel Free")
                        objHFSession.queBusyStatus.Enqueue("GChannel free")

                        blnRequestBusy = True
                        blnCmdPending = False

                        ResetConnectTimer()

                        ' A disconnect while still Connecting means the call never connected, so
                        ' the state becomes LinkFailed. After a connection, the HFConnection's
                        ' verdict decides success, with no connection object counting as success.
                        ' Only this branch stamps dttDisconnectTime, which starts the 5-second
                        ' hold in Close and SetRadioFrequency.
                        If enmState = ELinkStates.Connecting Then
                            RoutingLog("Trimode reported disconnect while attempting to connect.  New state = LinkFailed", False)
                            enmState = ELinkStates.LinkFailed
                            blnLinkConnected = False
                        Else
                            RoutingLog("Trimode reported disconnect after connection was established.  New state = Disconnected", False)
                            If Not IsNothing(objHFConnection) Then
                                enmConnectionResult = objHFConnection.SuccessfulConnection()
                                RoutingLog("[TrimodeInterface 5] -- Disconnected received. Successful connection = " & enmConnectionResult.ToString, False)
                                If enmConnectionResult <> HFSession.ConnectionResult.Success Then
                                    blnLinkConnected = False
                                End If
                            End If
                            enmState = ELinkStates.Disconnected
                            dttDisconnectTime = System.DateTime.UtcNow
                        End If

                        Dim strPropagationQuality As String = GetPropagationQuality(strCurrentCallsign, intCenterFrequency)

                        If blnLinkConnected Then
                            ReportEvent("ConnectSuccess", "", strCurrentCallsign, "", "",
                            "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality)

                            queSessionDisplay.Enqueue("*** The connection to " & strCurrentCallsign & " was successful.")
                        Else
                            ReportEvent("ConnectFail", "", strCurrentCallsign, "", "",
                            "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strPropagationQuality)

                            queSessionDisplay.Enqueue("*** The connection to " & strCurrentCallsign & " was unsuccessful.")
                        End If

                        Return

                    Case Else
                        RoutingLog("[TrimodeInterface:OnTNCCommandResponse] -- Trimode sent unexpected reply (" & strParts.Length.ToString() & ") = " & strReply, False)

                End Select

        End Select

    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn

        ' Only queues the bytes; they stay queued until a connection object exists and Poll drains
        ' them.
        queDataInput.Enqueue(e.TextB)

    End Sub

    Private Sub OnTNCBytesSent(ByVal intBytes As Integer)

    End Sub

    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer)

    End Sub

#Region "Poll"

    ' This routine gets polled some number of times each second.  It is 
    ' the main state machine that controls what happens to the connection.

    Public Sub Poll()

        ' Counts calls: every 5th call runs HalfSecondEvent, and at the 10th the counter resets
        ' and OneSecondEvent runs. At count 10 both run, half-second first. With ten calls a
        ' second the names match the real timing.
        Static intPollCounter As Integer

        If Not (objHFConnection Is Nothing) Then
            ProcessInputData()
        End If

        intPollCounter += 1
        If intPollCounter Mod 5 = 0 Then
            HalfSecondEvent()
        End If

        If intPollCounter >= 10 Then
            intPollCounter = 0
            OneSecondEvent()
        End If

        ' The link state is reported on every call; the busy-check machine only advances while no
        ' call is connecting, connected or disconnected.
        If enmState = ELinkStates.Connecting Then
            objHFSession.queBusyStatus.Enqueue("WConnecting")
        ElseIf enmState = ELinkStates.Connected Then
            objHFSession.queBusyStatus.Enqueue("GConnected")
        ElseIf enmState = ELinkStates.Disconnected Then
            objHFSession.queBusyStatus.Enqueue("WDisconnected")
        ElseIf enmChannelSkipState <> ChannelSkipState.Idle Then

            Dim dblMillisecondsSinceLastAction As Double = Now.Subtract(dttChannelSkip).TotalMilliseconds

            Select Case enmChannelSkipState

                Case ChannelSkipState.Waiting
                    ' Waiting lasts the configured settle time, e.g. 2 seconds gives 2000 ms,
                    ' before the channel is checked with a new BUSY.
                    If dblMillisecondsSinceLastAction > (intBestChanChannelSettleTime * 1000) Then
                        intChannelBusyStatus = 0
                        SetQuiet(False, "Interface.BeginMonitoringBusy", False)

                        enmChannelSkipState = ChannelSkipState.Checking
                        objHFSession.queBusyStatus.Enqueue("YChecking Channel")

                        dttChannelSkip = Now

                        TrimodeCommand("BUSY")
                    Else
                        objHFSession.queBusyStatus.Enqueue("YWaiting for channel to settle")
                    End If

                Case ChannelSkipState.Checking
                    ' Checking ends on a busy reply or after the configured free time, e.g. 3
                    ' seconds gives 3000 ms. With no busy reply the status becomes -1, meaning
                    ' free.
                    If dblMillisecondsSinceLastAction > intBestChanFreeSeconds * 1000 Or intChannelBusyStatus <> 0 Then
                        enmChannelSkipState = ChannelSkipState.Idle
                        If intChannelBusyStatus = 1 Then
                            objHFSession.queBusyStatus.Enqueue("RBusy channel")

                            BusyChannel()

                            Thread.Sleep(1000)


                        Else
                            intChannelBusyStatus = -1
                            objHFSession.queBusyStatus.Enqueue("GFree channel")
                            FreeChannel()
                        End If

                    End If


            End Select

        End If

    End Sub

#Region "Two Second Events"

    Private Sub ProcessInputData()
        If Not (objHFConnection Is Nothing) Then
            ' Drains the queue in arrival order, stopping early if the connection object is
            ' dropped during the loop.
            While (queDataInput.Count > 0 And Not objHFConnection Is Nothing)
                Dim bytDataIn() As Byte = queDataInput.Dequeue
                objHFConnection.ChannelInput(bytDataIn)
                If blnSuppressEcho = False Then
                    UserSessionLog("In:  " & GetString(bytDataIn, 0, -1))
                End If
            End While
        Else
            RoutingLog("[TrimodeInterface:OnDataIn] -- objHFConnection is null", False)
        End If

    End Sub

    Private Sub HalfSecondEvent()

        'Do not allow code in HalfSecondEvent to run until initialization has finished
        If blnFinishedInitialization Then
            ' On program shutdown, Trimode is returned to unattended scanning if a stop was
            ' requested or done, and the state is set so the sending session ends.
            If blnMainClosing Then
                'Trying to shut program down
                RoutingLog("Aborting sending session because RMS Relay is being closed", False)

                SetQuiet(False, "Interface.IncomingCallReceived", False)
                If enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop Then
                    RoutingLog("Tell Trimode to resume scanning", False)
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    Thread.Sleep(500)
                ElseIf enmTrimodeScanState = TrimodeScanState.StoppedScanning Then
                    RoutingLog("Tell Trimode to resume scanning", False)
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    Thread.Sleep(500)
                End If

                enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                enmState = ELinkStates.LinkFailed
                Exit Sub
            End If

            ' While still initializing, READY is asked every half second until a READY TRUE reply
            ' moves the state to Scanning, and then a stop is requested. After 100 seconds without
            ' that, Trimode is restarted and the session aborted.
            If enmTrimodeScanState = TrimodeScanState.ProgramInitializing Then

                'Check Trimode readiness
                If System.DateTime.UtcNow.Subtract(dttTrimodeStartupTime).TotalSeconds > 100 Then
                    RoutingLog("Timeout while waiting for Trimode to initialize.  Restarting Trimode, and aborting sending session.", False)
                    KillAndRestartTrimode("Timeout while waiting for Trimode to initialize.")
                    enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                    enmState = ELinkStates.LinkFailed
                    AbortSession()
                    Exit Sub
                End If


                TrimodeCommand("READY")
                If enmTrimodeScanState = TrimodeScanState.Scanning Then
                    enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop
                    dttTrimodeStopScanTime = System.DateTime.UtcNow


                    enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop
                    RoutingLog("Tell Trimode to stop scanning", False)
                    If TrimodeCommand("SCANSTOP TRUE") = False Then
                        If TrimodeCommand("SCAN False") = False Then
                            enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                            Exit Sub
                        Else
                            Thread.Sleep(5000)
                        End If
                    End If
                End If
            End If

            ' If Trimode has not reported SCANSTOPPED within 60 seconds of the stop request,
            ' scanning is resumed and the link marked failed.
            If enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop Then
                If System.DateTime.UtcNow.Subtract(dttTrimodeStopScanTime).TotalSeconds > 60 Then
                    RoutingLog("Timeout while waiting for Trimode to stop scanning.  Aborting sending session.", False)
                    RoutingLog("Tell Trimode to resume scanning", False)
                    SetQuiet(False, "Interface.StopScanningTimeout", False)
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                    enmState = ELinkStates.LinkFailed
                End If
            End If

        End If

    End Sub

#End Region

#Region "One Second Events"

    Private Sub OneSecondEvent()

        'Do not allow code in OneSecondEvent to run until initialization has finished
        If blnFinishedInitialization Then
            ' The flag is raised by TrimodeCommand on a "would block" send error; the restart
            ' happens here rather than inside the failing command.
            If blnTrimodeError Then
                RoutingLog("Error sending command to Trimode through port " & intTrimodeCommandPort.ToString & ".  Stopping and restarting Trimode.", False)
                KillAndRestartTrimode("Error sending command to Trimode.")
                blnTrimodeError = False
                AbortSession()
                enmState = ELinkStates.LinkFailed
                enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                Exit Sub

            End If
            ' Decrements once per second while a call is pending. On reaching zero the call is
            ' abandoned locally and the link marked failed. The disconnect timeout below is only
            ' checked while no call timer is running.
            If intConnectTimer > 0 Then
                intConnectTimer -= 1 ' Check for a connection attempt timeout.

                If intConnectTimer <= 0 Then
                    intConnectTimer = 0
                    queSessionDisplay.Enqueue("*** Trimode connection timeout")
                    RoutingLog("Trimode connection timeout.", False)
                    blnStandby = False

                    SetQuiet(False, "Interface.ConnectCallTimeout", False)

                    DisconnectImmediate()
                    enmState = ELinkStates.LinkFailed

                End If

            ElseIf blnPendingDisconnect And Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then

                ' Check for normal disconnect timeout
                RoutingLog("Timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                DisconnectImmediate()
                System.Threading.Thread.Sleep(500)
                ' blnNormalDisconnect is cleared by Connect and not set in this class, so the
                ' timeout usually ends in LinkFailed.
                If blnNormalDisconnect Then
                    If Not IsNothing(objHFConnection) Then
                        enmConnectionResult = objHFConnection.SuccessfulConnection()
                        RoutingLog("[TrimodeInterface:Disconnect] -- Timeout disconnect. Success = " & enmConnectionResult.ToString, False)
                    End If
                    enmState = ELinkStates.Disconnected
                Else

                    enmState = ELinkStates.LinkFailed
                End If
            End If

        End If

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Drops both sockets, kills the process, waits 3 seconds, restarts it and waits 20 seconds, so
    ''' callers block for more than 23 seconds. The sockets are not reopened here.
    ''' </summary>
    Private Sub KillAndRestartTrimode(ByVal strReason As String)
        RoutingLog("Stopping and restarting Trimode due to " & strReason, False)
        ReportEvent("RestartTrimode", "", "", "", "", "Restarting Trimode due to " & strReason)
        If Not (IsNothing(objIPPortData)) Then
            objIPPortData.Disconnect()
            objIPPortData = Nothing
        End If
        If Not (IsNothing(objIPPortCommands)) Then
            objIPPortCommands.Disconnect()
            objIPPortCommands = Nothing
        End If

        RoutingLog("Stopping Trimode due to error.", False)
        KillTrimode()
        Thread.Sleep(3000)

        RoutingLog("Restarting Trimode", False)
        StartTrimode()

        'Wait for Trimode to start up
        Thread.Sleep(20000)

        objHFSession.TopMost = True
        Thread.Sleep(5)
        objHFSession.TopMost = False

    End Sub

    Public Function IsChannelBusy() As Integer

        ' 0 while unknown or checking, 1 when a busy reply arrived during Checking, and -1 when
        ' the check ended with no busy reply.
        Return intChannelBusyStatus

    End Function

    Private Sub FreeChannel()

    End Sub

    Private Sub BusyChannel()

    End Sub

    Public Sub SetRadioNetworkConnection(ByVal blnRadioNetworkConnectionArg As Boolean)

        ' Takes effect on the next SetStationCallsign and on the next HFConnection created by a
        ' CONNECTED reply.
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg

    End Sub

    ''' <summary>
    ''' Waits out the 5-second post-disconnect hold, stops scanning and pauses a second, then stores
    ''' the frequency and sets the protocol. The CHANNEL command is sent only when the frequency
    ''' differs from the last one sent; the busy check restarts either way. The input is in hertz:
    ''' 14110500 gives a display of "14110.50" kHz, a dial of "14109.00" (1.5 kHz lower) and
    ''' "CHANNEL 14110500,None,None". Decimal commas are replaced so the text does not depend on the
    ''' locale.
    ''' </summary>
    Public Function SetRadioFrequency(ByVal intNewCenterFrequency As Integer, ByVal intMode As Integer) As Boolean

        ' Routine for setting Radio frequency.  First it checks to see if 
        ' the new frequency is the same as the last time.  If so it just 
        ' restarts the channel monitoring clocks.

        'Do not let the radio frequency change while the TNC is disconnecting
        ResetConnectTimer()

        While (System.DateTime.UtcNow.Subtract(dttDisconnectTime).TotalSeconds < 5)
            Thread.Sleep(500)
        End While

        SetQuiet(False, "Interface.SetRadioFrequency", False)

        If TrimodeCommand("SCAN FALSE") = False Then
            Return False
        End If
        System.Threading.Thread.Sleep(1000)

        ' Save the frequency in a integer.
        intCenterFrequency = intNewCenterFrequency

        Dim dblCenterFrequency As Double

        dblCenterFrequency = CDbl(intCenterFrequency) / 1000
        strDisplayFrequency = dblCenterFrequency.ToString("F2").Replace(",", ".")
        strDialFrequency = (dblCenterFrequency - 1.5).ToString("F2").Replace(",", ".")

        strCenterFrequency = CStr(intCenterFrequency).Replace(",", ".")

        SetPactorLevel(dblCenterFrequency, intMode)

        If strCenterFrequency <> strLastFrequency Then

            ' set the radio to the exact frequency
            strLastFrequency = strCenterFrequency
            RoutingLog("Tune to frequency " & strDisplayFrequency, False)
            Dim strCommand As String = "CHANNEL " & strCenterFrequency
            strCommand &= ",None"
            strCommand &= ",None"
            If TrimodeCommand(strCommand) = False Then
                Return False
            End If

        End If

        BeginMonitoringBusy()
        Return True
    End Function

    Public Sub SetPactorLevel(ByVal dblFrequency As Double, ByVal intLevel As Integer)
        Dim strCommand As String = "PROTOCOL "

        ' Level 9 is passed through as its own protocol keyword. Otherwise the mode allowed for
        ' this frequency is capped by the requested level and by intMaxPactorLevel, e.g. allowed
        ' 4, requested 3, maximum 2 gives 2 and "PROTOCOL PAC2". Levels 1 and 2 both map to PAC2,
        ' and a value outside 1 to 4 sends the bare keyword.
        If intLevel = 9 Then
            strCommand &= "VARA"
            intPactorLevel = intLevel
        Else
            Dim intPactorMode As Integer = objRouting.FreqPactorMode(strBaseCallsign, dblFrequency)
            If intPactorMode > intLevel Then intPactorMode = intLevel
            If intPactorMode > intMaxPactorLevel Then intPactorMode = intMaxPactorLevel

            intPactorLevel = intPactorMode
            Select Case intPactorMode
                Case 1
                    strCommand &= "PAC2"
                Case 2
                    strCommand &= "PAC2"
                Case 3
                    strCommand &= "PAC3"
                Case 4
                    strCommand &= "PAC4"
            End Select
        End If

        TrimodeCommand(strCommand)

    End Sub

    Public Sub SendRadioCommand(ByVal strCommand As String)

    End Sub


    ''' <summary>
    ''' The value SuccessfulConnection returns is set to ConnectFail by Connect and updated from the
    ''' HFConnection on disconnect or disconnect timeout.
    ''' </summary>
    Public Function SuccessfulConnection() As HFSession.ConnectionResult

        Return enmConnectionResult

    End Function

#End Region

    Private Sub Start() Handles tmrStart.Elapsed

        tmrStart.Stop()

        Call Connect()

    End Sub

End Class
