Option Compare Text
Imports System.Threading
Imports RMSDatabaseLib.MQTTClient
Imports RoutingLib
Imports nsoftware.IPWorks
Imports WinlinkInterop

''' <summary>
''' Drives the Trimode helper program over two TCP sockets: a line-based command socket and a data
''' socket. Each command blocks in TrimodeCommand until OnTNCCommandResponse sees a CMD line, and a
''' FAULT line before it marks the command failed; bytes on the data socket are queued by OnDataIn
''' for the session. ConnectToTrimode must run first: it starts or restarts the helper, opens both
''' sockets and stops its scanning. SetRadioFrequency, SetCallsign and Connect then tune and place a
''' call whose outcome comes back later as CONNECTED and DISCONNECTED replies. Each Poll call feeds
''' queued input to the HFConnection created on CONNECTED, runs the busy-channel check and, on every
''' fifth and tenth call, the timeout checks in HalfSecondEvent and OneSecondEvent. The calling
''' thread and the socket event handlers share enmState, enmTrimodeScanState, the busy fields and
''' the Interlocked flags, and failures end in LinkFailed, an aborted session or a background kill
''' and restart of the helper.
''' </summary>
Public Class HFInterface
    ''' <summary>
    ''' Countdown of OneSecondEvent calls for a call attempt. ResetConnectTimer loads 370 and
    ''' CONNECTED sets it to 0. A count that reaches 0 by decrement triggers the connection-timeout
    ''' failure; while it is 0, OneSecondEvent checks the pending-disconnect timeout instead.
    ''' </summary>
    Private intConnectTimer As Integer
    Private intBytesSentCount As Integer
    Private intCenterFrequency As Integer
    Private intPeakBPM As Integer
    Private intTotalSessionBytes As Integer
    ''' <summary>
    ''' Byte counts for the current attempt, zeroed by BeginTelemetryAttempt and overwritten from
    ''' the third and first fields of each BUFFERS reply.
    ''' </summary>
    Private intSessionBytesSent As Integer = 0
    Private intSessionBytesReceived As Integer = 0
    ''' <summary>
    ''' Channel check outcome returned by IsChannelBusy. BeginMonitoringBusy and the start of
    ''' Checking reset it to 0, a BUSY reply during Checking sets 1, and Poll sets -1 when the check
    ''' window closes without one.
    ''' </summary>
    Private intChannelBusyStatus As Integer = 0
    ''' <summary>
    ''' Recorded when the READY command succeeds; HalfSecondEvent gives the helper 100 seconds from
    ''' this moment to leave ProgramInitializing.
    ''' </summary>
    Private dttTrimodeStartupTime As DateTime
    ''' <summary>
    ''' Protocol level last chosen by SetPactorLevel, with 9 meaning VARA; it is used in the call
    ''' and connection reports.
    ''' </summary>
    Private intPactorLevel As Integer = 0
    Private strCommandReply As String
    Private strStatus As String
    Private strRemoteCallsign As String
    ''' <summary>
    ''' Last non-empty upper-cased line from the command socket; it is cleared before each command
    ''' and quoted in the error when a command fails.
    ''' </summary>
    Private strCmdReply As String = ""
    ''' <summary>
    ''' The command now awaiting its reply; TrimodeCommand logs a warning when a new command is sent
    ''' while intCmdPending is still set for this one.
    ''' </summary>
    Private strLastCommand As String = ""
    Private strPreviousCommand As String = ""
    ''' <summary>
    ''' Centre frequency text last sent in a CHANNEL command; SetRadioFrequency skips retuning when
    ''' the new value matches it.
    ''' </summary>
    Private strLastFrequency As String = ""
    ''' <summary>
    ''' MYCALLSIGN value last sent, so BlockIncomingCalls sends its command only when the value
    ''' differs.
    ''' </summary>
    Private strLastCallsign As String = ""
    ''' <summary>
    ''' Station being called, set by SetCallsign and used in the call, the reports and the new
    ''' HFConnection.
    ''' </summary>
    Private strCurrentCallsign As String = ""
    Private strCenterFrequency As String = ""
    Private strDialFrequency As String = ""
    ''' <summary>
    ''' The display value is in kHz with two decimals, and the dial value is 1.5 kHz below it; both
    ''' are worked out in SetRadioFrequency.
    ''' </summary>
    Private strDisplayFrequency As String = ""
    Private blnHostMode, blnNormalDisconnect, blnIDSending, blnStandby, blnDisconnectProcessed, blnPendingDisconnect, blnDoFECId As Boolean
    ''' <summary>
    ''' Integer flags shared between the thread that sends a command and the command socket's event
    ''' handler; they are changed with Interlocked and read with VolatileRead. Pending is 1 from
    ''' sending until a CMD or DISCONNECTED line arrives. Success is set to 1 before each command
    ''' and cleared by a FAULT line.
    ''' </summary>
    Private intCmdPending As Integer = 0
    Private intCmdSuccess As Integer = 1
    ''' <summary>
    ''' Set by a FAULT line containing COMMAND NOT RECOGNIZED. TrimodeCommand then fails without
    ''' logging an error, and ConnectToTrimode treats READY as unsupported.
    ''' </summary>
    Private blnCmdNotRecognized As Boolean = False
    ''' <summary>
    ''' blnRadioNetworkConnection makes SetStationCallsign add an R suffix when calling out.
    ''' </summary>
    Private blnSendingID, blnRequestBusy, blnRadioNetworkConnection As Boolean
    Private blnStartedTrimode As Boolean = False
    ''' <summary>
    ''' Gates HalfSecondEvent and OneSecondEvent; ConnectToTrimode sets it on most of its exits.
    ''' </summary>
    Private blnFinishedInitialization As Boolean = False
    ''' <summary>
    ''' Set when a command send fails with a would block error; OneSecondEvent then restarts the
    ''' helper and fails the link.
    ''' </summary>
    Private blnTrimodeError As Boolean = False
    ''' <summary>
    ''' Mirrors the last QUIET value sent, so SetQuiet can skip commands that would change nothing.
    ''' </summary>
    Private blnQuiet As Boolean = False
    ''' <summary>
    ''' Once set, every TrimodeCommand returns False without sending, Connect refuses to call, and
    ''' Close skips its closing commands. Only AbortSession(False) clears it.
    ''' </summary>
    Private blnAbortSession As Boolean = False
    Private blnConnectionCompletedNormally As Boolean = False
    ''' <summary>
    ''' When set, any BUSY reply counts as busy whatever its value.
    ''' </summary>
    Private blnForceBusy As Boolean = False
    Private objHFSession As HFSession
    ''' <summary>
    ''' Exists only after a CONNECTED reply, and Poll feeds received data to it while it is set.
    ''' Only the second Disconnect call sets it back to Nothing.
    ''' </summary>
    Private objHFConnection As HFConnection = Nothing
    Private objRadioControl As Interfaces.IRadio
    ''' <summary>
    ''' Its Elapsed handler, Start, places a call; the timer is created here with a 1 ms interval
    ''' but is not started.
    ''' </summary>
    Private WithEvents tmrStart As Timers.Timer
    ''' <summary>
    ''' dttStartDisconnect times the 12-second wait for a disconnect acknowledgement; dttChannelSkip
    ''' marks the start of the current settle or check window in Poll.
    ''' </summary>
    Private dttStartDisconnect, dttChannelSkip As DateTime
    Private dttDisconnect As DateTime = Now.AddYears(1)
    Private dttTrimodeStopScanTime As DateTime
    ''' <summary>
    ''' Close and SetRadioFrequency wait until 5 seconds after this time. It starts at construction
    ''' and is renewed by each DISCONNECTED reply that follows a connection.
    ''' </summary>
    Private dttDisconnectTime As DateTime = Date.UtcNow
    ''' <summary>
    ''' Telemetry identifiers attached to every call report. The attempt ID is a new GUID per
    ''' attempt, and the prepared flag tells Connect whether BeginTelemetryAttempt already ran.
    ''' </summary>
    Private strTelemetryConnectionAttemptID As String = ""
    Private strTelemetryRouteDecisionID As String = ""
    Private strTelemetryPropagationQuality As String = ""
    Private blnTelemetryAttemptPrepared As Boolean = False
    Private WithEvents objIPPortData As Ipport
    Private WithEvents objIPPortCommands As Ipport
    ''' <summary>
    ''' Synchronized because socket event handlers enqueue while other threads dequeue; queDataInput
    ''' starts with room for 32000 items and doubles in size when full.
    ''' </summary>
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' Outcome reported by SuccessfulConnection; Connect resets it to ConnectFail, and disconnect
    ''' handling copies the HFConnection's verdict into it.
    ''' </summary>
    Private enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail
    Private enmState As ELinkStates = ELinkStates.Undefined
    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle
    Private enmBusyState As BusyState = BusyState.Unknown
    ''' <summary>
    ''' Scan state of the helper, advanced by ConnectToTrimode, by HalfSecondEvent and by the READY
    ''' and SCANSTOPPED replies; callers read it through TrimodeReady.
    ''' </summary>
    Private enmTrimodeScanState As TrimodeScanState = TrimodeScanState.ProgramInitializing

    ''' <summary>
    ''' Reads the helper's address and command port from the INI file. The data port is always the
    ''' next port, so the default 8510 gives 8511. The start timer is only configured here with
    ''' AutoReset on, so Start has to stop it.
    ''' </summary>
    Public Sub New(objParent As HFSession, blnRadioNetworkConnectionArg As Boolean)
        objHFSession = objParent
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
        intTrimodeCommandPort = objINIFile.GetInteger("Properties", "Trimode Command Port", 8510)
        intTrimodeDataPort = intTrimodeCommandPort + 1    '8511
        strTrimodeAddress = objINIFile.GetString("Properties", "Trimode IP Address", "127.0.0.1")
        enmState = ELinkStates.Initialized
        enmTrimodeScanState = TrimodeScanState.ProgramInitializing
        blnFinishedInitialization = False
        tmrStart = New Timers.Timer
        tmrStart.AutoReset = True
        tmrStart.Interval = 1
    End Sub

    ''' <summary>
    ''' Blocking setup that leaves the helper running, both sockets open and scanning stopped or
    ''' stopping. It can sleep for well over a minute when the helper has to be started or
    ''' restarted. intStep records progress so the Catch message names the stage that threw, and any
    ''' failure returns False after logging it.
    ''' </summary>
    Function ConnectToTrimode() As Boolean
        'Called from SendingSession to establish communications with Trimode
        enmTrimodeScanState = TrimodeScanState.ProgramInitializing
        Dim intStep As Integer = 0
        Try
            intStep = 1
            ' blnFirstHFSend is cleared before configuring, so the helper's configuration is
            ' rewritten with True only on the first send; the restart path below rewrites it with
            ' False.
            If blnFirstHFSend Then
                blnFirstHFSend = False
                ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)
            End If

            intStep = 2
            ' A newly started helper gets 20 seconds before any socket is opened. Setting TopMost
            ' briefly raises the session form above other windows again.
            If IsTrimodeRunning() = False Then
                intStep = 3
                Dim blnStatus As Boolean = StartTrimode()

                If blnStatus = False Then
                    intStep = 4
                    Exception("[TrimodeInterface 1] Unable to start Trimode", False)
                    RoutingLog("Unable to start Trimode", False)
                    queSessionDisplay.Enqueue("*** Unable to start Trimode")
                    blnFinishedInitialization = True
                    Return False
                Else
                    blnStartedTrimode = True
                    Thread.Sleep(20000)
                    objHFSession.TopMost = True
                    Thread.Sleep(5)
                    objHFSession.TopMost = False
                End If
            End If

            intStep = 5
            ' If the command socket cannot be opened, both sockets are dropped and the helper is
            ' killed, reconfigured and started again, with 5- and 20-second pauses. The socket is
            ' then tried once more, and a second failure marks CannotConnectToTrimode.
            If OpenCommandPort() = False Then
                intStep = 6
                RoutingLog("Unable to open command port to Trimode.  Restarting Trimode.", False)

                If objIPPortCommands IsNot Nothing Then
                    If objIPPortCommands.Connected Then
                        objIPPortCommands.Disconnect()
                    End If
                End If

                objIPPortCommands = Nothing
                intStep = 7

                If objIPPortData IsNot Nothing Then
                    If objIPPortData.Connected Then
                        objIPPortData.Disconnect()
                    End If
                End If

                objIPPortData = Nothing
                intStep = 8
                RoutingLog("Attempting to stop Trimode", False)
                KillTrimode()
                Thread.Sleep(5000)
                intStep = 9
                ConfigureTrimodeForRMSRelay(strTrimodeFolder, False)
                intStep = 10
                RoutingLog("Restarting Trimode", False)
                StartTrimode()
                Thread.Sleep(20000)
                objHFSession.TopMost = True
                Thread.Sleep(5)
                objHFSession.TopMost = False
                intStep = 11
                If OpenCommandPort() Then
                    RoutingLog("Successfully connected to Trimode after stopping and restarting it.", False)
                Else
                    intStep = 12
                    Exception("[TrimodeInterface 2] Unable to open command port to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make command connection to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress)
                    enmTrimodeScanState = TrimodeScanState.CannotConnectToTrimode
                    blnFinishedInitialization = True
                    Return False
                End If
            End If

            Thread.Sleep(100)
            intStep = 13
            ' Forcing sends QUIET FALSE even when blnQuiet already reads False, so the helper's
            ' quiet setting matches the local flag from here on.
            SetQuiet(False, "Interface.ConnectToTrimode", True)

            ' The READY reply handler moves ProgramInitializing to Scanning. If READY fails or is
            ' not recognized, the helper is assumed to be scanning. Otherwise the startup time is
            ' recorded, so HalfSecondEvent can time out if READY TRUE never arrives.
            Dim blnStatus2 As Boolean = TrimodeCommand("READY")
            intStep = 14

            If blnStatus2 = False Or blnCmdNotRecognized Then
                enmTrimodeScanState = TrimodeScanState.Scanning
            Else
                dttTrimodeStartupTime = Date.UtcNow
            End If

            intStep = 15
            ' The reply handler stores the returned process ID in intTrimodeProcessID; the Boolean
            ' result is not used.
            Dim blnStatus4 As Boolean = TrimodeCommand("TRIMODEPROCESSID")
            intStep = 16

            ' SCAN TRUE followed by SCANSTOP FALSE puts scanning into one known state before the
            ' code decides whether to stop it; either failure aborts the session.
            If TrimodeCommand("SCAN TRUE") = False Then
                intStep = 17
                RoutingLog("Error sending SCAN TRUE.  Aborting session.", False)
                blnFinishedInitialization = True
                AbortSession()
                Return False
            End If
            intStep = 18

            If TrimodeCommand("SCANSTOP FALSE") = False Then
                intStep = 19
                RoutingLog("Error sending SCANSTOP FALSE.  Aborting session.", False)
                blnFinishedInitialization = True
                AbortSession()
                Return False
            End If

            Thread.Sleep(500)

            intStep = 20
            ' A successful SCANSTOP TRUE leaves the state WaitingForScanToStop until a SCANSTOPPED
            ' reply arrives or HalfSecondEvent's 60-second timeout fires. If it fails, SCAN False
            ' is tried instead, and after 5 seconds scanning is taken as stopped without waiting
            ' for a reply.
            If enmTrimodeScanState = TrimodeScanState.Scanning Then
                intStep = 21
                RoutingLog("Ask Trimode to stop scanning", False)
                dttTrimodeStopScanTime = Date.UtcNow
                enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop
                intStep = 22

                If TrimodeCommand("SCANSTOP TRUE") = False Then
                    intStep = 23

                    If TrimodeCommand("SCAN False") = False Then
                        intStep = 24
                        enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                        blnFinishedInitialization = True
                        RoutingLog("Unable to stop Trimode scanning", False)
                        Return False
                    Else
                        intStep = 25
                        Thread.Sleep(5000)
                        enmTrimodeScanState = TrimodeScanState.StoppedScanning
                    End If
                End If
            End If

            intStep = 26
            ' A data socket failure drops both sockets, then kills and restarts the helper on this
            ' thread, so the reopen attempts below run only after the restart has finished.
            If OpenDataPort() = False Then
                intStep = 27
                RoutingLog("Unable to open data port to Trimode.  Stopping and restarting Trimode.", False)

                If objIPPortCommands IsNot Nothing Then
                    If objIPPortCommands.Connected Then
                        objIPPortCommands.Disconnect()
                    End If
                End If

                objIPPortCommands = Nothing
                intStep = 28

                If objIPPortData IsNot Nothing Then
                    If objIPPortData.Connected Then
                        objIPPortData.Disconnect()
                    End If
                End If
                intStep = 29
                objIPPortData = Nothing
                RoutingLog("Stopping and restarting Trimode due to Unable to open data port to Trimode.", False)
                ReportEvent("RestartTrimode", "", "", "", "", "Restarting Trimode due to Unable to open data port to Trimode.", "", "", "", "")
                KillTrimode()
                Thread.Sleep(3000)
                RoutingLog("Restarting Trimode", False)
                StartTrimode()
                Thread.Sleep(20000)
                objHFSession.TopMost = True
                Thread.Sleep(5)
                objHFSession.TopMost = False
                intStep = 30

                If OpenCommandPort() = False OrElse OpenDataPort() = False Then
                    intStep = 31
                    Exception("[TrimodeInterface 3] Unable to open data port to Trimode on port " & intTrimodeDataPort.ToString & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make data connection to Trimode on port " & intTrimodeDataPort.ToString & " at " & strTrimodeAddress)
                    blnFinishedInitialization = True
                    AbortSession()
                    Return False
                End If
            End If

            intStep = 32
            ' From here HalfSecondEvent and OneSecondEvent start their checks.
            blnFinishedInitialization = True
            Return True
        Catch
            Exception("[TrimodeInterface 4, Stage " & intStep & "] Exception: " & Err.Description, False)
            blnFinishedInitialization = True
            Return False
        End Try
    End Function    ' ConnectToTrimode

    ''' <summary>
    ''' Callers poll this after ConnectToTrimode to learn whether scanning has stopped; reply events
    ''' can change the value at any time.
    ''' </summary>
    Public Function TrimodeReady() As TrimodeScanState
        'Called from SendingSession to establish communications with Trimode
        Return enmTrimodeScanState
    End Function ' bool TrimodeReady()

    Function OpenSerialPort() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Tries for up to 15 seconds to connect, then waits up to 20 seconds for a CMD line to clear
    ''' intCmdPending, returning True when it does. If the socket drops during the wait, Linger is
    ''' turned off and the next attempt starts after 500 ms. An attempt that ends without a socket
    ''' or without a connection returns False at once instead of retrying.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean
        Dim dttOpenStartTime As DateTime = Now
        Dim intStage As Integer = 1

        Try

            If objIPPortCommands IsNot Nothing Then
                objIPPortCommands = Nothing
            End If

            intStage = 2
            objIPPortCommands = New Ipport
            queSessionDisplay.Enqueue("*** Connecting to Trimode port " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString)
            RoutingLog("Connecting to Trimode port " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString, False)

            'Timeout to allow Trimode time to start automatically
            While Now.Subtract(dttOpenStartTime).TotalSeconds < 15
                intStage = 3

                If objIPPortCommands Is Nothing Then
                    RoutingLog("Unable to open command port to Trimode stage 3 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                Try

                    With objIPPortCommands
                        .Timeout = 600
                        .Linger = True
                        .KeepAlive = True
                        .AcceptData = True
                        ' With EOL set to a carriage return, each reply line reaches
                        ' OnTNCCommandResponse as its own event, and SendLine ends commands with
                        ' the same character.
                        .EOL = vbCr
                        .RemoteHost = strTrimodeAddress
                        .RemotePort = intTrimodeCommandPort
                        .Connected = False
                        Thread.Sleep(10)
                        ' Armed before connecting, so the wait loop below needs a CMD line to
                        ' succeed; a CMD line that arrives on connect clears pending before any
                        ' command is sent.
                        Interlocked.Exchange(intCmdSuccess, 1)
                        Interlocked.Exchange(intCmdPending, 1)
                        .Connected = True
                        Thread.Sleep(100)
                    End With
                Catch
                    Exception("[TrimodeInterface.OpenCommandPort stage " & intStage.ToString & "] Exception opening command port: " & Err.Description, False)
                    ' An exception leaves the field Nothing, so the check below returns False.
                    objIPPortCommands = Nothing
                End Try

                intStage = 4
                Thread.Sleep(100)

                If objIPPortCommands Is Nothing Then
                    RoutingLog("Unable to open command port to Trimode stage 4 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                If (Not objIPPortCommands.Connected) Then
                    RoutingLog("Unable to open command port to Trimode stage 4 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                intStage = 5
                ' Goes through TrimodeCommand, which normally waits for the CMD reply itself, so
                ' the loop below usually returns True on its first pass. It only waits when
                ' TrimodeCommand returned without sending, as when the session is aborted.
                SetQuiet(False, "Interface.OpenCommandPort", True)
                intStage = 6

                dttOpenStartTime = Now

                While objIPPortCommands.Connected
                    If Now.Subtract(dttOpenStartTime).TotalSeconds > 20 Then
                        Exception("[TrimodeInterface.OpenCommandPort 5] CMD Response 20 sec Timeout", False)
                        Return False
                    End If

                    If Thread.VolatileRead(intCmdPending) = 0 Then
                        Return True
                    End If

                    Thread.Sleep(100)
                End While

                intStage = 7
                If objIPPortCommands Is Nothing Then
                    RoutingLog("Unable to open command port to Trimode stage 7 " & strTrimodeAddress & ":" & intTrimodeCommandPort.ToString & " Restarting Trimode", False)
                    Return False
                End If

                If objIPPortCommands.Connected = False Then
                    objIPPortCommands.Linger = False

                    'Give the TNC time to close and be ready to accept a connection
                    Thread.Sleep(500)
                End If
            End While

            Exception("[TrimodeInterface.OpenCommandPort 6] 20 sec Timeout. Could not connect to Trimode Command Port on port " & intTrimodeCommandPort.ToString, False)
        Catch
            Exception("[TrimodeInterface.OpenCommandPort stage " & intStage.ToString & "] Exception opening command port: " & Err.Description, False)
        End Try

        Return False
    End Function 'OpenCommandPort

    ''' <summary>
    ''' Connects the data socket and polls Connected every 100 ms for up to 10 seconds, then returns
    ''' its final value. A connect exception runs the full Close sequence, which also drops the
    ''' command socket, before returning False.
    ''' </summary>
    Private Function OpenDataPort() As Boolean
        objIPPortData = New Ipport

        Try

            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True

                'Open a connection to the TNC
                .Connect(strTrimodeAddress, intTrimodeDataPort)

            End With
        Catch
            Exception("[TrimodeInterface.OpenDataPort] " & Err.Description, False)
            Exception("[TrimodeInterface.OpenDataPort] Unable to open TCP/IP port - " & strTrimodeAddress & ": " & intTrimodeDataPort.ToString & " - restarting session", False)
            Close()
            Return False
        End Try

        Dim TimeoutDateTime As DateTime = Now.AddSeconds(10)

        While DateTime.Compare(TimeoutDateTime, Now) >= 0
            If objIPPortData.Connected Then Exit While
            Thread.Sleep(100)
        End While

        Return objIPPortData.Connected

    End Function    ' Boolean OpenDataPort()

    ''' <summary>
    ''' Sends QUIET only when the wanted value differs from blnQuiet, or when un-quieting is forced.
    ''' For example, with blnQuiet False, SetQuiet(False) sends nothing and returns True, while
    ''' SetQuiet(False, , True) sends QUIET FALSE. blnQuiet takes the new value even if the command
    ''' failed.
    ''' </summary>
    Public Function SetQuiet(blnQuietValue As Boolean, Optional strCaller As String = "", Optional blnForce As Boolean = False) As Boolean
        Dim blnSuccessStatus As Boolean = True

        If blnQuietValue <> blnQuiet Or (blnQuietValue = False And blnForce = True) Then

            If blnQuietValue Then
                blnSuccessStatus = TrimodeCommand("QUIET TRUE")
            Else
                blnSuccessStatus = TrimodeCommand("QUIET FALSE")
            End If

            blnQuiet = blnQuietValue
        End If

        Return blnSuccessStatus
    End Function   ' Boolean SetQuiet(bool blnQuietValue)

    ''' <summary>
    ''' Stops at the first failed command. ENABLEBUSY chooses the enhanced busy detector when
    ''' blnPactorBusy is set, and incoming calls are then blocked. A successful FLAGCALLSIGN True
    ''' also sets the global flag and saves it to the INI file. The busy state then starts as Free
    ''' with a fresh channel-skip clock.
    ''' </summary>
    Public Function SetTrimodeParameters() As Boolean
        'Called from ReceivingSession to set the Trimode parameters needed to receive a connection
        Dim strEnableBusyCommand As String

        If SetQuiet(False, "Interface.SetTrimodeParameters 1") = False Then
            Return False
        End If

        If blnPactorBusy Then
            'Tell Trimode the radio is a Pactor rig, so it should take electrical readings
            strEnableBusyCommand = "ENABLEBUSY Enhanced"
        Else
            strEnableBusyCommand = "ENABLEBUSY True"
        End If

        If TrimodeCommand(strEnableBusyCommand) = False Then Return False

        BlockIncomingCalls()

        If TrimodeCommand("FLAGCALLSIGN True") = True Then
            Globals.blnFlagHFcalls = True
            Globals.objINIFile.WriteBoolean("Properties", "Flag HF Calls", True)
        Else
            Return False
        End If
        enmBusyState = BusyState.Free
        dttChannelSkip = Now

        If SetQuiet(False, "Interface.SetTrimodeParameters 2") = False Then
            Return False
        End If

        Return True
    End Function  ' Boolean SetTrimodeParameters

    ''' <summary>
    ''' Sends MYCALLSIGN XXXXX, which the log line ties to refusing incoming calls, and remembers it
    ''' so repeated calls send nothing; SetStationCallsign replaces it later.
    ''' </summary>
    Sub BlockIncomingCalls()
        If strLastCallsign <> "XXXXX" Then
            RoutingLog("Set TNC not to accept incoming calls", False)
            SetQuiet(False, "Interface.BlockIncomingCalls")
            TrimodeCommand("MYCALLSIGN XXXXX")
            strLastCallsign = "XXXXX"
        End If
    End Sub

    ''' <summary>
    ''' An outgoing call on a radio network connection (blnBase False) uses the site callsign with a
    ''' suffix: -R when it is under 7 characters, and just R otherwise. So a 5-character callsign
    ''' grows to 7 and a 7-character one to 8. Base use and other links send the site callsign
    ''' unchanged.
    ''' </summary>
    Public Function SetStationCallsign(blnBase As Boolean) As Boolean
        'Tell the TNC who we are

        If blnRadioNetworkConnection And Not blnBase Then
            If strSiteCallsign.Length < 7 Then
                strLastCallsign = strSiteCallsign & "-R"
            Else
                strLastCallsign = strSiteCallsign & "R"
            End If
        Else
            strLastCallsign = strSiteCallsign
        End If

        Return TrimodeCommand("MYCALLSIGN " & strLastCallsign)

    End Function   ' bool SetCallsign();

    ''' <summary>
    ''' Starts a channel check. It clears any pending disconnect, returns the link to Initialized
    ''' with an unknown busy state, and enters Waiting so Poll sends a second BUSY after the settle
    ''' time. The BUSY sent here is answered while the state is Waiting, so it can report Channel
    ''' Busy but never sets intChannelBusyStatus.
    ''' </summary>
    Public Sub BeginMonitoringBusy()
        SetQuiet(False, "Interface.BeginMonitoringBusy")
        blnPendingDisconnect = False
        enmState = ELinkStates.Initialized
        enmBusyState = BusyState.Unknown
        intChannelBusyStatus = 0
        dttChannelSkip = Now
        enmChannelSkipState = ChannelSkipState.Waiting
        TrimodeCommand("BUSY")

    End Sub

    ''' <summary>
    ''' True for the whole settle-and-check cycle started by BeginMonitoringBusy, until Poll returns
    ''' the state to Idle.
    ''' </summary>
    Public Function CheckingBusy() As Boolean
        If enmChannelSkipState = ChannelSkipState.Checking Or enmChannelSkipState = ChannelSkipState.Waiting Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetLinkState() As ELinkStates
        Return enmState
    End Function

    ''' <summary>
    ''' Only sets or clears the flag; nothing is closed here.
    ''' </summary>
    Public Sub AbortSession(Optional blnAbort As Boolean = True)
        blnAbortSession = blnAbort

        If blnAbort Then
            RoutingLog("Aborting the current HF session.", False)
        End If
    End Sub

    Public Function GetAbortSession() As Boolean
        Return blnAbortSession
    End Function

    ''' <summary>
    ''' When not connected it only closes. When connected, the state is set to LinkFailed first, so
    ''' Close skips DisconnectImmediate.
    ''' </summary>
    Public Sub Abort()
        'Called when the RMS is being shut down.  Just shuts down the TNC connection.
        If enmState <> ELinkStates.Connected Then
            Close()
            Exit Sub
        End If
        RoutingLog("Sending abort command to Trimode.  New state = LinkFailed", False)

        SetQuiet(False, "Interface.Abort")
        enmState = ELinkStates.LinkFailed
        Close()
    End Sub

    ''' <summary>
    ''' The Static flag belongs to this instance and turns a nested call into an immediate True. The
    ''' method waits until 5 seconds have passed since the last disconnect. Unless the session was
    ''' aborted, it then restores the base callsign, restarts scanning and sends CLOSE. After a 500
    ''' ms pause it drops both sockets, and the Finally clears the flag even when a step throws.
    ''' </summary>
    Public Function Close() As Boolean
        'Parent should send a flush after call to this function

        Static blnClosing As Boolean = False

        If blnClosing Then

            ' If we are already closing don't close again
            Return True
        Else
            blnClosing = True
            Try
                enmChannelSkipState = ChannelSkipState.Idle

                ' This code has been added to ensure that any disconnection operations are completed prior to
                ' shutdown of the HFInterface routine

                If enmState = ELinkStates.Connected Then DisconnectImmediate()

                While Date.UtcNow.Subtract(dttDisconnectTime).TotalSeconds < 5
                    Thread.Sleep(500)
                End While

                If blnAbortSession = False Then
                    SetQuiet(False, "Interface.Close")
                    SetStationCallsign(True)
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    RoutingLog("Closing command connection to Trimode", False)
                    TrimodeCommand("CLOSE")
                End If

                Thread.Sleep(500)

                If objIPPortData IsNot Nothing Then
                    If objIPPortData.Connected = True Then objIPPortData.Disconnect()
                End If

                objIPPortData = Nothing

                If objIPPortCommands IsNot Nothing Then
                    If objIPPortCommands.Connected Then
                        RoutingLog("Disconnecting TCP/IP command socket connection to Trimode", False)
                        objIPPortCommands.Disconnect()
                    End If
                End If

                objIPPortCommands = Nothing
                Return True
            Finally
                blnClosing = False
            End Try
        End If
    End Function    ' boolean Close();

    ''' <summary>
    ''' Also re-arms the 370-count connect timeout.
    ''' </summary>
    Public Sub SetCallsign(strCallsign As String)
        strCurrentCallsign = strCallsign
        ResetConnectTimer()
    End Sub

    Private Sub ResetConnectTimer()
        intConnectTimer = 370

    End Sub

    ''' <summary>
    ''' Starts a telemetry attempt: a new GUID in N format (32 hex digits, no dashes), route and
    ''' quality with Nothing turned into empty text, and zeroed byte counts. The flag lets the next
    ''' Connect reuse this ID instead of making its own.
    ''' </summary>
    Public Function BeginTelemetryAttempt(strRouteDecisionID As String, Optional strPropagationQuality As String = "") As String
        strTelemetryConnectionAttemptID = Guid.NewGuid().ToString("N")
        strTelemetryRouteDecisionID = If(strRouteDecisionID, "")
        strTelemetryPropagationQuality = If(strPropagationQuality, "")
        intSessionBytesSent = 0
        intSessionBytesReceived = 0
        blnTelemetryAttemptPrepared = True
        Return strTelemetryConnectionAttemptID
    End Function

    ''' <summary>
    ''' Starts a call and returns before its outcome. True only means MYCALLSIGN, TARGETCALLSIGN and
    ''' INITIATECALL were all accepted. The result arrives later as CONNECTED and DISCONNECTED
    ''' replies, or as the connect timeout in OneSecondEvent. Every failed return clears the stored
    ''' propagation quality.
    ''' </summary>
    Public Function Connect() As Boolean
        Dim strLevel As String

        If blnAbortSession Then
            strTelemetryPropagationQuality = ""
            Return False
        End If

        ' Without a prepared attempt, a new ID with an empty route decision is made. Clearing the
        ' flag means the following call needs its own.
        If Not blnTelemetryAttemptPrepared Then
            BeginTelemetryAttempt("")
        End If

        blnTelemetryAttemptPrepared = False

        Dim strTelemetryQuality As String = strTelemetryPropagationQuality

        ' A quality passed to BeginTelemetryAttempt takes priority; otherwise it is looked up for
        ' this callsign and centre frequency.
        If strTelemetryQuality = "" Then
            strTelemetryQuality = Globals.GetPropagationQuality(strCurrentCallsign, intCenterFrequency)
        End If

        Dim intTelemetryBias As Integer = Globals.objRouting.ConnectionBias(Globals.strSiteCallsign, strCurrentCallsign, True)
        ' The format string signs the bias: 3 becomes +3, -2 stays -2, and 0 stays 0.
        ReportEvent("CallingRMS", "", strCurrentCallsign, "", "", "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"), strDisplayFrequency, PactorLevelToText(intPactorLevel), strTelemetryConnectionAttemptID, strTelemetryRouteDecisionID)

        'Tell the user what is going on.
        queSessionDisplay.Enqueue("*** Calling " & strCurrentCallsign & " on " & strDisplayFrequency & " kHz (" & strDialFrequency & " dial) via " & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"))
        RoutingLog("Calling " & strCurrentCallsign & " on " & strDisplayFrequency & " kHz (" & strDialFrequency & " dial) via " & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"), False)
        ' The result fields and the timer are reset, and the state set to Connecting, before any
        ' command is sent, so an early reply finds the new attempt's state.
        blnNormalDisconnect = False
        blnDisconnectProcessed = False
        blnConnectionCompletedNormally = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        ResetConnectTimer()
        enmChannelSkipState = ChannelSkipState.Idle
        enmState = ELinkStates.Connecting
        SetQuiet(False, "Interface.Connect")

        If SetStationCallsign(False) = False Then
            strTelemetryPropagationQuality = ""
            Return False
        End If

        ' An HFConnection left from an earlier call gets the new frequency; a new one is made on
        ' CONNECTED anyway.
        If (Not objHFConnection Is Nothing) Then
            objHFConnection.SetCenterFrequency(intCenterFrequency)
        End If

        If TrimodeCommand("TARGETCALLSIGN " & strCurrentCallsign) = False Then
            strTelemetryPropagationQuality = ""
            Return False
        End If

        RoutingLog("Tell Trimode to start calling " & strCurrentCallsign, False)

        ' The level argument sent with INITIATECALL is fixed here, whatever intPactorLevel holds.
        strLevel = "300"

        If TrimodeCommand("INITIATECALL " & strLevel) = False Then
            strTelemetryPropagationQuality = ""
            Return False
        End If

        Return True

    End Function ' bool Connect();

    ''' <summary>
    ''' Assigning DataToSendB writes the bytes to the data socket. Empty arrays and a missing socket
    ''' send nothing, and a Nothing array throws inside the Try and is only logged. The text log is
    ''' skipped while blnSuppressEcho is set.
    ''' </summary>
    Public Sub DataToSend(ByVal bytData() As Byte)
        Try
            If bytData.Length > 0 And objIPPortData IsNot Nothing Then
                objIPPortData.DataToSendB = bytData
                If Not blnSuppressEcho Then
                    UserSessionLog("Out: " & GetString(bytData, 0, -1))
                End If
            End If
        Catch
            Exception("[TrimodeInterface.DataToSend] - " & Err.Description, False)
        End Try
    End Sub   ' DataToSend(ByVal bytData() As Byte)

    Public Sub DataToSend(ByVal strData As String)
        DataToSend(GetBytes(strData))
    End Sub   ' DataToSend(ByVal strData As String)

    ''' <summary>
    ''' Disconnecting takes two calls. The first sends DISCONNECT and marks it pending. A second
    ''' call while still pending disconnects locally, closes the HFConnection and sets Disconnected,
    ''' or LinkFailed if there was none. The outcome from any HFConnection is captured first, even
    ''' when the link has already ended, and an unanswered DISCONNECT is finished by OneSecondEvent
    ''' after 12 seconds.
    ''' </summary>
    Public Sub Disconnect()
        'Can be called to force a disconnect - Sets up variables to trigger clean-up sequence
        RoutingLog("[TrimodeInterface:Disconnect] -- Disconnect called", False)
        If Not IsNothing(objHFConnection) Then
            enmConnectionResult = objHFConnection.SuccessfulConnection()
            blnConnectionCompletedNormally = objHFConnection.ConnectionCompletedNormally
            RoutingLog("[TrimodeInterface:Disconnect] -- Disconnection occurred. Successful connection =" & enmConnectionResult.ToString, False)
        End If
        If (enmState = ELinkStates.Disconnected) Or (enmState = ELinkStates.LinkFailed) Then
            Exit Sub
        End If

        If objHFConnection IsNot Nothing Then
            objHFConnection.CancelDisconnectTimer()
        End If

        If blnPendingDisconnect Then
            'Two disconnect requests in a row.  Do an immediate disconnect
            DisconnectImmediate()
            blnPendingDisconnect = False

            If Not IsNothing(objHFConnection) Then
                objHFConnection.Close()
                objHFConnection = Nothing
                enmState = ELinkStates.Disconnected
            Else
                enmState = ELinkStates.LinkFailed
            End If

            Exit Sub
        End If

        blnPendingDisconnect = True
        dttStartDisconnect = Now
        RoutingLog("Telling Trimode to disconnect", False)
        TrimodeCommand("DISCONNECT")
    End Sub

    ''' <summary>
    ''' Works locally and sends no DISCONNECT: it un-quiets the helper, ends any channel check and
    ''' clears strCommandReply, leaving the link state to the caller.
    ''' </summary>
    Private Function DisconnectImmediate() As Boolean
        SetQuiet(False, "Interface.DisconnectImmediate")

        enmChannelSkipState = ChannelSkipState.Idle
        strCommandReply = ""

        Return True
    End Function    ' bool DisconnectImmediate()

    Private Function InitializeTheTNC() As Boolean
        'Attempt to initialize communication with Trimode
        ' Added to start communication with Trimode

        Return True
    End Function

    ''' <summary>
    ''' Sends one line and blocks, polling every 10 ms for up to 60 seconds, until the reply handler
    ''' clears intCmdPending. It returns False if a FAULT line cleared intCmdSuccess first. A FAULT
    ''' without a later CMD or DISCONNECTED line leaves the command pending until the timeout.
    ''' </summary>
    Private Function TrimodeCommand(ByVal strCommand As String) As Boolean
        'Sends a command to Trimode and waits for the "command complete" reply
        Dim dttTimeout As DateTime

        ' Exit immediately if inhibited
        If blnAbortSession = True Then Return False

        ' A Nothing or empty command counts as a success and nothing is sent.
        If strCommand Is Nothing Then Return True
        If strCommand = "" Then
            Return True
        End If

        ' A missing or closed command socket aborts the session, so all later commands also fail
        ' until the flag is cleared.
        If objIPPortCommands Is Nothing OrElse objIPPortCommands.Connected = False Then
            AbortSession()
            Return False
        End If

        'We have a command to send
        If blnQuiet And strCommand <> "QUIET FALSE" Then
            Exception("Trying to send command with Trimode QUIET = True: " & strCommand, False)
        End If

        If Thread.VolatileRead(intCmdPending) <> 0 And strLastCommand <> "" Then
            Exception("Trying to send command before last command finished.  Last=" & strLastCommand & ", New=" & strCommand, False)
        End If

        ' The quiet and overlap checks above only log, and the command is still sent. The reply
        ' fields are reset before sending, so the handler records the outcome for this command
        ' only.
        strCmdReply = ""
        Interlocked.Exchange(intCmdSuccess, 1)
        Interlocked.Exchange(intCmdPending, 1)
        blnCmdNotRecognized = False
        strPreviousCommand = strLastCommand
        strLastCommand = strCommand

        Try
            objIPPortCommands.SendLine(strCommand)
        Catch
            Exception("[TrimodeCommand] Error sending command (B): " & Err.Description, False)

            ' Only a would block error flags the helper for a restart by OneSecondEvent, but every
            ' send error aborts the session.
            If Err.Description.Contains("would block") Then
                blnTrimodeError = True
            End If

            AbortSession()
            Return False
        End Try

        System.Threading.Thread.Sleep(10)

        ' Don't go completely anal on retention of self, if we are waiting for command response allow & honor close requests
        dttTimeout = Now.AddSeconds(60)

        While True

            System.Threading.Thread.Sleep(10)

            If Threading.Thread.VolatileRead(intCmdPending) = 0 Then

                ' A not-recognized fault still returns False but is not logged here.
                If Threading.Thread.VolatileRead(intCmdSuccess) = 0 And blnCmdNotRecognized = False Then
                    Exception("[TrimodeCommand] Error on cmd (E) CmdSuccess=" & Threading.Thread.VolatileRead(intCmdSuccess).ToString & ", CmdNotRecognized=" & blnCmdNotRecognized.ToString & " : " & strCommand & " : " & strCmdReply, False)
                End If

                Return Threading.Thread.VolatileRead(intCmdSuccess) <> 0
            End If

            ' On timeout the pending flag is cleared, the session aborted, the link failed and a
            ' background restart of the helper started.
            If Now > dttTimeout Then
                Threading.Interlocked.Exchange(intCmdPending, 0)
                RoutingLog("[TrimodeCommand] Timeout sending command to Trimode. Stopping & restarting Trimode (D): " & strCommand, False)
                AbortSession()
                enmState = ELinkStates.LinkFailed

                KillAndRestartTrimode("Timeout sending command to Trimode.")

                Return False
            End If

        End While

    End Function 'TrimodeCommand(ByVal strCommand As String) As Boolean


    ''' <summary>
    ''' Runs on the command socket's event and interprets one upper-cased reply line split on
    ''' spaces. Lines with two or more words are status replies keyed by the first word; single-word
    ''' lines are CMD or DISCONNECTED. CMD in either form ends the pending command. Other replies
    ''' update the scan, link and busy state or queue status for the session.
    ''' </summary>
    Private Sub OnTNCCommandResponse(ByVal s As Object, e As IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        'A txt line has from the command port
        ' Successful results are echoed on the socket, failures are returned as FAULT
        Dim strReply As String = e.Text.Trim.ToUpper
        If strReply = "" Then Exit Sub

        strCmdReply = strReply
        Dim strTokens(), strFrame() As String

        strTokens = strReply.Trim.ToUpper.Split(" ")

        ' For example, BUSY TRUE gives the tokens BUSY and TRUE.
        If strTokens.Length > 1 Then
            Select Case strTokens(0)
                Case "CMD"
                    'The CMD completed section of a command has been received
                    Interlocked.Exchange(intCmdPending, 0)
                ' READY TRUE only advances ProgramInitializing; later states are kept.
                Case "READY"
                    If strTokens(1) = "TRUE" Then
                        If enmTrimodeScanState = TrimodeScanState.ProgramInitializing Then
                            enmTrimodeScanState = TrimodeScanState.Scanning
                        End If
                    End If
                ' The change is logged only when the state actually differs from the reply.
                Case "SCANSTOPPED"
                    If strTokens(1) = "TRUE" Then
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
                ' Any -0 in the reported callsign is removed, so AB1CD-0 becomes AB1CD. The
                ' connect timer is zeroed so OneSecondEvent stops counting. A new HFConnection is
                ' created for strCurrentCallsign at the current frequency, replacing any earlier
                ' one.
                Case "CONNECTED"
                    'Connection successfully established
                    strRemoteCallsign = strTokens(1).Replace("-0", "")
                    RoutingLog("Trimode connected to " & strRemoteCallsign, False)
                    Dim strTelemetryQuality As String = strTelemetryPropagationQuality

                    If strTelemetryQuality = "" Then
                        strTelemetryQuality = GetPropagationQuality(strRemoteCallsign, intCenterFrequency)
                    End If

                    Dim intTelemetryBias As Integer = objRouting.ConnectionBias(strSiteCallsign, strRemoteCallsign, True)
                    ReportEvent("ConnectedRMS", "", strRemoteCallsign, "", "", "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"), strDisplayFrequency, PactorLevelToText(intPactorLevel), strTelemetryConnectionAttemptID, strTelemetryRouteDecisionID)
                    queTNCStatus.Enqueue("D")
                    objHFSession.queBusyStatus.Enqueue("GConnected")
                    enmState = ELinkStates.Connected
                    intConnectTimer = 0
                    intBytesSentCount = 0
                    objHFConnection = New HFConnection(Me, blnRadioNetworkConnection)
                    objHFConnection.SetCallsign(strCurrentCallsign)
                    objHFConnection.SetCenterFrequency(intCenterFrequency)

                ' Clears intCmdSuccess but not intCmdPending, so the waiting command still needs a
                ' CMD line to finish. Not-recognized faults set blnCmdNotRecognized; other faults
                ' are queued with an F prefix.
                Case "FAULT"
                    'Command failed

                    Interlocked.Exchange(intCmdSuccess, 0)

                    If strReply.ToUpper.Contains("COMMAND NOT RECOGNIZED") Then
                        blnCmdNotRecognized = True
                    Else
                        queTNCStatus.Enqueue("F" & strReply)
                    End If

                    RoutingLog("Trimode reported fault: " & strReply, False)

                Case "SPEEDTEST"
                    MsgBox("Computer speed test result: " & strTokens(1), vbInformation)

                ' A value other than TRUE, with blnForceBusy off, changes nothing, and the busy
                ' state is never set back to Free here. A busy reply marks the channel check only
                ' during Checking. It is reported as Channel Busy only outside Connecting,
                ' Connected and Disconnected while a check is running.
                Case "BUSY"
                    Dim blnBusy As Boolean = False

                    If strTokens(1).ToUpper = "TRUE" Then blnBusy = True

                    If blnBusy = True Or blnForceBusy = True Then
                        enmBusyState = BusyState.Busy

                        If enmChannelSkipState = ChannelSkipState.Checking Then
                            intChannelBusyStatus = 1
                        End If

                        If enmState <> ELinkStates.Connected And enmState <> ELinkStates.Connecting And enmState <> ELinkStates.Disconnected And enmChannelSkipState <> ChannelSkipState.Idle Then

                            queTNCStatus.Enqueue("AChannel Busy")
                            objHFSession.queBusyStatus.Enqueue("RChannel busy")

                            Exit Sub
                        End If
                    End If

                ' The second token holds comma-separated counts. For BUFFERS 120,40,300 the
                ' display gets In: 120 Out: 40/300, bytes received become 120 and bytes sent 300.
                ' Negative counts are clamped to 0, and a non-numeric field is only logged.
                Case "BUFFERS"
                    strFrame = strTokens(1).Split(",")

                    If strFrame.Length >= 3 Then
                        'Sending Trimode State, the Trimode port buffer needs processing!
                        queBufferStatus.Enqueue(GetBytes("In: " & strFrame(0) & "  Out: " & strFrame(1) & "/" & strFrame(2)))

                        Try
                            intSessionBytesSent = Math.Max(0, CInt(strFrame(2)))
                            OnTNCBytesSent(intSessionBytesSent)
                            intSessionBytesReceived = Math.Max(0, CInt(strFrame(0)))
                            intTotalSessionBytes = intSessionBytesReceived + intSessionBytesSent
                            OnTNCBytesReceived(intSessionBytesReceived)

                        Catch
                            Exception("[TrimodeInterface.OnWmCommandResponse] BUFFERS response: " & strReply, False)
                        End Try
                    End If

                ' A non-numeric process ID is ignored and the previous value kept.
                Case "TRIMODEPROCESSID"
                    Try
                        intTrimodeProcessID = Convert.ToInt32(strTokens(1))

                    Catch ex As Exception
                    End Try
                Case Else
                    RoutingLog("[TrimodeInterface:OnTNCCommandResponse] -- Trimode send unexpected reply (" & strTokens.Length.ToString & ") = " & strReply, False)

            End Select
        Else
            Select Case strTokens(0)
                Case "CMD"
                    'The CMD completed section of a command has been received
                    Interlocked.Exchange(intCmdPending, 0)

                ' Also clears intCmdPending, so a DISCONNECT command still waiting for its CMD
                ' reply finishes. A disconnect while Connecting counts as a failed call. After
                ' that point the outcome comes from the HFConnection if there is one, and
                ' otherwise counts as a success; the time is recorded for the 5-second hold-off.
                ' The HFConnection is kept, so its totals stay readable.
                Case "DISCONNECTED"
                    'The connection has been lost - This message is sometimes received
                    ' instead of a disconnect reply, and always received when DISCONNECT is
                    ' unsuccessful.

                    Dim blnSuccessfulConnect As Boolean = True

                    If (Not objHFConnection Is Nothing) Then
                        objHFConnection.CancelDisconnectTimer()
                    End If
                    blnPendingDisconnect = False
                    blnSuppressEcho = False
                    dttDisconnect = Now.AddYears(1)

                    queTNCStatus.Enqueue("AChannel Free")
                    objHFSession.queBusyStatus.Enqueue("GChannel free")
                    blnRequestBusy = True
                    Interlocked.Exchange(intCmdPending, 0)
                    ' Re-arms the 370-count timer, so OneSecondEvent counts down again after the
                    ' link ends.
                    ResetConnectTimer()

                    If enmState = ELinkStates.Connecting Then
                        RoutingLog("Trimode reported disconnect while attempting to connect.  New state = LinkFailed", False)
                        enmState = ELinkStates.LinkFailed
                        blnSuccessfulConnect = False
                    Else
                        RoutingLog("Trimode reported disconnect after connection was established.  New state = Disconnected", False)

                        If Not IsNothing(objHFConnection) Then
                            enmConnectionResult = objHFConnection.SuccessfulConnection()
                            blnConnectionCompletedNormally = objHFConnection.ConnectionCompletedNormally
                            RoutingLog("[TrimodeInterface 5] -- Disconnected received. Successful connection = " & enmConnectionResult.ToString, False)
                            If enmConnectionResult <> HFSession.ConnectionResult.Success Then blnSuccessfulConnect = False
                        End If

                        enmState = ELinkStates.Disconnected
                        dttDisconnectTime = Date.UtcNow
                    End If

                    ' The call report and the display line always name strCurrentCallsign. The
                    ' stored quality is cleared afterwards, so the next attempt looks it up afresh
                    ' unless BeginTelemetryAttempt supplies one.
                    Dim strTelemetryQuality As String = strTelemetryPropagationQuality

                    If strTelemetryQuality = "" Then
                        strTelemetryQuality = GetPropagationQuality(strCurrentCallsign, intCenterFrequency)
                    End If

                    Dim intTelemetryBias As Integer = objRouting.ConnectionBias(strSiteCallsign, strCurrentCallsign, True)

                    If blnSuccessfulConnect Then
                        ReportEvent("ConnectSuccess", "", strCurrentCallsign, "", "", "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"), strDisplayFrequency, PactorLevelToText(intPactorLevel), strTelemetryConnectionAttemptID, strTelemetryRouteDecisionID)
                        queSessionDisplay.Enqueue("*** The connection to " & strCurrentCallsign & " was successful.")
                    Else
                        ReportEvent("ConnectFail", "", strCurrentCallsign, "", "", "Freq=" & strDisplayFrequency & " Mode=" & PactorLevelToText(intPactorLevel) & ", Prop. quality=" & strTelemetryQuality & ", Bias=" & intTelemetryBias.ToString("+0;-0;0"), strDisplayFrequency, PactorLevelToText(intPactorLevel), strTelemetryConnectionAttemptID, strTelemetryRouteDecisionID)
                        queSessionDisplay.Enqueue("*** The connection to " & strCurrentCallsign & " was unsuccessful.")
                    End If
                    strTelemetryPropagationQuality = ""

                Case Else

                    RoutingLog("[TrimodeInterface:OnTNCCommandResponse] -- Trimode sent unexpected reply (" & strTokens.Length.ToString & ") = " & strReply, False)

            End Select

        End If
    End Sub ' OnTNCCommandResponse()

    ''' <summary>
    ''' Runs on the data socket's event and only queues the raw bytes; Poll hands them to the
    ''' HFConnection.
    ''' </summary>
    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        'Called when data was received on the data port from Trimode
        queDataInput.Enqueue(e.TextB)

    End Sub

    Private Sub OnTNCBytesSent(intBytes As Integer)
    End Sub

    Private Sub OnTNCBytesReceived(intBytes As Integer)
    End Sub

    ''' <summary>
    ''' Each call first drains received data. It runs HalfSecondEvent on every fifth call and
    ''' OneSecondEvent on every tenth, so both run on the tenth, and then queues a status line. The
    ''' Static counter belongs to this instance. While Connecting, Connected or Disconnected, only
    ''' the link status is queued and the channel check is skipped.
    ''' </summary>
    Public Sub Poll()
        Static intQuarter As Integer = 0

        If objHFConnection IsNot Nothing Then

            'We are connected to a remote callsign
            ProcessInputData()
        End If

        intQuarter += 1

        'Half second timers
        If (intQuarter Mod 5 = 0) Then HalfSecondEvent()

        If intQuarter >= 10 Then
            intQuarter = 0
            OneSecondEvent()
        End If

        Dim strTimeBusyStatus As String = ""

        If enmState = ELinkStates.Connecting Then
            strTimeBusyStatus = "WConnecting"
            objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
            Exit Sub

        ElseIf enmState = ELinkStates.Connected Then
            strTimeBusyStatus = "GConnected"
            objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
            Exit Sub

        ElseIf enmState = ELinkStates.Disconnected Then
            strTimeBusyStatus = "WDisconnected"
            objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
            Exit Sub

        ElseIf enmChannelSkipState <> ChannelSkipState.Idle Then
            ' Milliseconds since the current settle or check window began.
            Dim dblMilliseconds As Double = Now.Subtract(dttChannelSkip).TotalMilliseconds

            Select Case enmChannelSkipState
                Case ChannelSkipState.Waiting
                    ' Waiting lasts the settle time, then Checking starts: the status is reset to
                    ' unknown, a new BUSY is sent and the clock restarts. With a settle time of 3
                    ' and a free time of 10, BUSY goes out after 3 seconds, and the channel is
                    ' declared free if no busy report arrives in the following 10.
                    If dblMilliseconds > (intBestChanChannelSettleTime * 1000) Then     'If the channel has had time to settle we are ready
                        intChannelBusyStatus = 0    'Assume free
                        SetQuiet(False, "Interface.BeginMonitoringBusy")
                        enmChannelSkipState = ChannelSkipState.Checking
                        strTimeBusyStatus = "YChecking Channel"
                        objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
                        dttChannelSkip = Now

                        TrimodeCommand("BUSY")

                    Else
                        strTimeBusyStatus = "YWaiting for channel to settle"
                        objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)

                    End If
                Case ChannelSkipState.Checking
                    'Check if we are stuck in a loop and if so stopped listening and let's go some place else
                    If dblMilliseconds > (intBestChanFreeSeconds * 1000) Or intChannelBusyStatus <> 0 Then
                        ' Checking ends at the first busy report or when the free window runs out.
                        ' A busy result calls BusyChannel; otherwise the status becomes -1 and
                        ' FreeChannel runs.
                        enmChannelSkipState = ChannelSkipState.Idle

                        If intChannelBusyStatus = 1 Then
                            strTimeBusyStatus = "RBusy channel"
                            objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
                            BusyChannel()
                        Else
                            intChannelBusyStatus = -1
                            strTimeBusyStatus = "GFree channel"
                            objHFSession.queBusyStatus.Enqueue(strTimeBusyStatus)
                            FreeChannel()
                        End If
                    End If
            End Select


        End If
    End Sub 'Poll()

    ''' <summary>
    ''' Runs only with a live HFConnection. The loop re-checks it on each pass and passes the queued
    ''' chunks to ChannelInput in arrival order, logging them as text unless echo is suppressed.
    ''' </summary>
    Private Sub ProcessInputData()
        If Not (objHFConnection Is Nothing) Then
            While queDataInput.Count > 0 And objHFConnection IsNot Nothing    ' data from the callee
                Dim dataInput() As Byte = queDataInput.Dequeue
                objHFConnection.ChannelInput(dataInput)
                If Not blnSuppressEcho Then
                    Dim logData As String = GetString(dataInput, 0, -1)
                    UserSessionLog("In:  " & logData)
                End If
            End While
        Else
            RoutingLog("[TrimodeInterface:OnDataIn] -- objHFConnection is null", False)
        End If
    End Sub

    ''' <summary>
    ''' Runs only after ConnectToTrimode has finished. It handles relay shutdown, the wait for READY
    ''' and the wait for scanning to stop, and each of these ends in CannotStopScanning or
    ''' LinkFailed on failure.
    ''' </summary>
    Private Sub HalfSecondEvent()
        If blnFinishedInitialization = True Then

            ' On shutdown, scanning is resumed only if this code had stopped it or was stopping
            ' it, and then the attempt is failed. Setting CannotStopScanning keeps later ticks
            ' from resending the scan commands.
            If blnMainClosing = True Then
                RoutingLog("Aborting sending session because RMS Relay is being closed", False)
                SetQuiet(False, "Interface.IncomingCallReceived")

                If enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop Then
                    RoutingLog("Tell Trimode to resume scanning", False)
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    Thread.Sleep(500)
                Else
                    If enmTrimodeScanState = TrimodeScanState.StoppedScanning Then
                        RoutingLog("Tell Trimode to resume scanning", False)
                        TrimodeCommand("SCAN TRUE")
                        TrimodeCommand("SCANSTOP FALSE")
                        Thread.Sleep(500)
                    End If
                End If

                enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                enmState = ELinkStates.LinkFailed
                Exit Sub
            End If

            ' Each tick re-sends READY until the reply handler moves the state to Scanning, then
            ' asks for scanning to stop as ConnectToTrimode does. Once 100 seconds have passed
            ' since the recorded startup time, the helper is restarted and the session aborted.
            If enmTrimodeScanState = TrimodeScanState.ProgramInitializing Then

                If Date.UtcNow.Subtract(dttTrimodeStartupTime).TotalSeconds > 100 Then
                    RoutingLog("Timeout while waiting for Trimode to initialize.  Restarting Trimode, and aborting sending session.", False)
                    KillAndRestartTrimode("Timeout while waiting for Trimode to initialize.")
                    enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                    enmState = ELinkStates.LinkFailed
                    AbortSession()
                    Exit Sub
                Else

                    TrimodeCommand("READY")

                    If enmTrimodeScanState = TrimodeScanState.Scanning Then
                        enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop
                        dttTrimodeStopScanTime = Date.UtcNow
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
            End If

            ' After 60 seconds without a SCANSTOPPED TRUE reply, scanning is resumed and the
            ' attempt failed.
            If enmTrimodeScanState = TrimodeScanState.WaitingForScanToStop Then

                If Date.UtcNow.Subtract(dttTrimodeStopScanTime).TotalSeconds > 60 Then
                    RoutingLog("Timeout while waiting for Trimode to stop scanning.  Aborting sending session.", False)

                    RoutingLog("Tell Trimode to resume scanning", False)
                    SetQuiet(False, "Interface.StopScanningTimeout")
                    TrimodeCommand("SCAN TRUE")
                    TrimodeCommand("SCANSTOP FALSE")
                    enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                    enmState = ELinkStates.LinkFailed

                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Runs only after initialization. A flagged send error first restarts the helper and fails the
    ''' link. Otherwise it counts the connect timer down and fails the call locally when the count
    ''' reaches zero. With the timer at zero, it gives a pending disconnect 12 seconds before
    ''' disconnecting locally.
    ''' </summary>
    Private Sub OneSecondEvent()
        If blnFinishedInitialization = True Then
            If blnTrimodeError Then
                RoutingLog("Error sending command to Trimode through port " & intTrimodeCommandPort.ToString & ".  Stopping and restarting Trimode.", False)
                KillAndRestartTrimode("Error sending command to Trimode.")
                blnTrimodeError = False
                AbortSession()
                enmState = ELinkStates.LinkFailed
                enmTrimodeScanState = TrimodeScanState.CannotStopScanning
                Exit Sub
            End If


            If intConnectTimer > 0 Then

                ' For example, after ResetConnectTimer the failure comes on the 370th call.
                intConnectTimer -= 1

                If intConnectTimer <= 0 Then
                    intConnectTimer = 0
                    queSessionDisplay.Enqueue("*** Trimode connection timeout")
                    RoutingLog("Trimode connection timeout.", False)
                    blnStandby = False
                    SetQuiet(False, "Interface.ConnectCallTimeout")
                    DisconnectImmediate()

                    enmState = ELinkStates.LinkFailed
                    Exit Sub
                End If
            Else
                If blnPendingDisconnect = True Then

                    If Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then
                        ' following timed-out while waiting for a disconnect acknowledgement from the command state
                        RoutingLog("Timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                        DisconnectImmediate()
                        blnPendingDisconnect = False
                        System.Threading.Thread.Sleep(500)

                        ' After the timeout the link counts as Disconnected, with the
                        ' HFConnection's outcome captured, only when blnNormalDisconnect is set;
                        ' otherwise it becomes LinkFailed.
                        If blnNormalDisconnect Then
                            If Not IsNothing(objHFConnection) Then
                                enmConnectionResult = objHFConnection.SuccessfulConnection()
                                blnConnectionCompletedNormally = objHFConnection.ConnectionCompletedNormally
                                RoutingLog("[TrimodeInterface:Disconnect] -- Timeout disconnect. Success = " & enmConnectionResult.ToString, False)
                            End If
                            enmState = ELinkStates.Disconnected
                        Else
                            enmState = ELinkStates.LinkFailed
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
    End Sub  ' OneSecondEvent(HFInterface)


    ''' <summary>
    ''' The task is not awaited, so the caller continues at once. Meanwhile the task drops both
    ''' sockets, kills the helper, waits 3 seconds, starts it and waits 20 more. The socket fields
    ''' are set to Nothing from that task, so code on other threads can find them gone at any point.
    ''' The TopMost toggle is marshalled to the form's thread with Invoke.
    ''' </summary>
    Private Sub KillAndRestartTrimode(strReason As String)
        'Routine to restart Trimode in another thread.
        Dim ThreadTrimode As Task = Task.Run(
            Sub()

                RoutingLog("Stopping and restarting Trimode due to " & strReason, False)
                ReportEvent("RestartTrimode", "", "", "", "", "Restarting Trimode due to " & strReason, "", "", "", "")

                If Not IsNothing(objIPPortData) Then
                    objIPPortData.Disconnect()
                    objIPPortData = Nothing
                End If

                If Not IsNothing(objIPPortCommands) Then
                    objIPPortCommands.Disconnect()
                    objIPPortCommands = Nothing
                End If

                RoutingLog("Stopping Trimode due to error.", False)
                KillTrimode()
                Thread.Sleep(3000)
                RoutingLog("Restarting Trimode", False)
                StartTrimode()
                Thread.Sleep(20000)
                objHFSession.Invoke(Sub()
                                        objHFSession.TopMost = True
                                        objHFSession.TopMost = False
                                    End Sub)
            End Sub)
    End Sub


    Public Function IsChannelBusy() As Integer
        ' Deliberately not making this an outright Boolean function
        ' if intChannelBusyStatus = -1 then free, = 0 then unknown, = 1 then busy
        Return intChannelBusyStatus
    End Function 'bool IsChannelBusy()

    Private Sub FreeChannel()
    End Sub ' FreeChannel()

    Private Sub BusyChannel()
    End Sub  ' BusyChannel()

    Public Sub SetRadioNetworkConnection(blnRadioNetworkConnectionArg As Boolean)
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
    End Sub

    ''' <summary>
    ''' Blocks the caller until 5 seconds have passed since the last disconnect, stops scanning and
    ''' pauses a second. It then derives the frequency strings, sets the protocol and tunes. The
    ''' protocol command is sent on every call, but CHANNEL only when the centre frequency changed;
    ''' either way a new channel check starts.
    ''' </summary>
    Public Function SetRadioFrequency(intNewCenterFrequency As Integer, intMode As Integer) As Boolean
        ' Called from the command state to change frequency - This code needs to consider that
        ' different types of HF interface (like Trimode vs. Packet, vs. other radio networks)
        ' need to have different MODE codes sent to the radio network - This code assumes that
        ' the private objRadioControl module has been configured to the correct type
        Dim dblFrequency As Double

        ResetConnectTimer()

        Task.Run(Sub()

                     While Date.UtcNow.Subtract(dttDisconnectTime).TotalSeconds < 5
                         Thread.Sleep(500)
                     End While

                 End Sub).Wait()

        SetQuiet(False, "Interface.SetRadioFrequency")
        If TrimodeCommand("SCAN FALSE") = False Then Return False

        Task.Run(Sub() Thread.Sleep(1000)).Wait()

        ' Worked example: 7102500 gives 7102.5, shown as 7102.50, with dial 7101.00 and centre
        ' text 7102500. Replacing commas keeps a period as the decimal point under cultures that
        ' format with commas.
        intCenterFrequency = intNewCenterFrequency
        dblFrequency = intCenterFrequency / 1000
        strDisplayFrequency = dblFrequency.ToString("F2").Replace(",", ".")
        strDialFrequency = (dblFrequency - 1.5).ToString("F2").Replace(",", ".")
        strCenterFrequency = intCenterFrequency.ToString.Replace(",", ".")

        SetPactorLevel(dblFrequency, intMode)

        If strCenterFrequency = strLastFrequency Then
            BeginMonitoringBusy()
            Return True
        End If

        strLastFrequency = strCenterFrequency

        RoutingLog("Tune to frequency " & strDisplayFrequency, False)
        Dim strLine As String

        ' For the example above, the tuning line reads CHANNEL 7102500,None,None.
        strLine = "CHANNEL " & strCenterFrequency
        strLine = strLine & ",None"
        strLine = strLine & ",None"

        'CHANNEL
        If TrimodeCommand(strLine) = False Then
            Return False
        End If

        BeginMonitoringBusy()

        Return True

    End Function

    ''' <summary>
    ''' VARA is chosen only by level 9. Any other level becomes the frequency's routing mode, capped
    ''' by the requested level and then by intMaxPactorLevel. For example, a mode of 4 with a
    ''' request of 3 and a cap of 2 gives 2, sent as PAC2. Levels 1 and 2 both send PAC2, and the
    ''' command's result is not checked.
    ''' </summary>
    Public Sub SetPactorLevel(dblFrequency As Double, intLevel As Integer)
        Dim strParam As String = "PROTOCOL "

        If intLevel = 9 Then
            strParam = strParam & "VARA"
            intPactorLevel = intLevel

        Else
            intPactorLevel = objRouting.FreqPactorMode(strBaseCallsign, dblFrequency)

            If intPactorLevel > intLevel Then
                intPactorLevel = intLevel
            End If

            If intPactorLevel > intMaxPactorLevel Then

                ' This code imposes a cap locally so a Pakratt session is never conducted above the specified level
                intPactorLevel = intMaxPactorLevel

            End If

            Select Case intPactorLevel
                Case 1
                    strParam = strParam & "PAC2"
                Case 2
                    strParam = strParam & "PAC2"
                Case 3
                    strParam = strParam & "PAC3"
                Case 4
                    strParam = strParam & "PAC4"
            End Select

        End If

        TrimodeCommand(strParam)

    End Sub

    Public Sub SendRadioCommand(strCommand As String)     ' Sends a command out to the radio interface
        ' This code has no use in a Trimode application - It exists because the Interfaces.IRadio interface
        ' Needs it
    End Sub ' SendRadioCommand(String strCommand)

    ''' <summary>
    ''' Last captured outcome: ConnectFail from the start of a call until disconnect handling copies
    ''' in the HFConnection's verdict.
    ''' </summary>
    Public Function SuccessfulConnection() As HFSession.ConnectionResult
        Return enmConnectionResult
    End Function
    Public Function ConnectionCompletedNormally() As Boolean
        Return blnConnectionCompletedNormally
    End Function

    ''' <summary>
    ''' Counts come from the current HFConnection, which survives a DISCONNECTED reply and is
    ''' replaced on the next CONNECTED, so they describe the latest connection.
    ''' </summary>
    Public Function TotalMessagesSent() As Integer
        ' Return the number of RMS Express format messages that have been sent
        If objHFConnection Is Nothing Then
            Return 0
        Else
            Return objHFConnection.TotalMessagesSent
        End If
    End Function

    Public Function TotalMessagesConfirmedDelivered() As Integer
        ' Return the number of RMS Express format confirmed delivered messages that have been sent
        If objHFConnection Is Nothing Then
            Return 0
        Else
            Return objHFConnection.TotalMessagesConfirmedDelivered
        End If
    End Function

    Public Function TotalMessagesReceived() As Integer

        ' Return the number of RMS Express format messages that have been received
        If objHFConnection Is Nothing Then
            Return 0
        Else
            Return objHFConnection.TotalMessagesReceived
        End If
    End Function

    ''' <summary>
    ''' Values from the latest BUFFERS reply, zeroed when a telemetry attempt begins.
    ''' </summary>
    Public Function SessionBytesSent() As Integer
        Return intSessionBytesSent
    End Function

    Public Function SessionBytesReceived() As Integer
        Return intSessionBytesReceived
    End Function

    ''' <summary>
    ''' Identifiers of the current or most recent attempt; they change only when
    ''' BeginTelemetryAttempt runs, whether called directly or from Connect.
    ''' </summary>
    Public Function TelemetryConnectionAttemptID() As String
        Return strTelemetryConnectionAttemptID
    End Function

    Public Function TelemetryRouteDecisionID() As String
        Return strTelemetryRouteDecisionID
    End Function

    ''' <summary>
    ''' Elapsed handler, run on a thread-pool thread. The timer is stopped first because AutoReset
    ''' would otherwise raise the event again every millisecond, and any Stop error is ignored
    ''' before Connect runs.
    ''' </summary>
    Private Sub Start() Handles tmrStart.Elapsed
        Try
            tmrStart.Stop()
        Catch
        End Try
        Connect()
    End Sub
End Class  ' HFInterface
