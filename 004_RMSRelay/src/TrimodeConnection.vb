Option Compare Text

Imports System.Threading
Imports nsoftware

''' <summary>
''' Keeps a TCP connection pair to the local Trimode program and exchanges commands and data with
''' it. ConnectToTrimode makes sure Trimode is running, opens the command socket, sends READY, and
''' then opens the data socket; if a socket fails, it tears both down, restarts Trimode, waits 30
''' seconds and tries once more. Commands are synchronous: TrimodeCommand and OpenCommandPort set
''' shared flags and poll them, while the command-socket event handler clears or changes those flags
''' as reply lines arrive. Data bytes and command reply lines are queued by the socket event
''' handlers and drained by other threads through GetIncomingData and GetCommandResponse.
''' </summary>
Public Class TrimodeConnection
    ''' <summary>
    ''' Last non-empty reply line from the command socket, kept so a failed command can be logged
    ''' with its reply.
    ''' </summary>
    Private strCmdReply As String = ""
    ''' <summary>
    ''' True while a command waits for its reply; only a single-word CMD or DISCONNECTED reply
    ''' clears it.
    ''' </summary>
    Private blnCmdPending As Boolean = False
    ''' <summary>
    ''' Set True before each command and set False by any multi-word reply beginning with FAULT.
    ''' </summary>
    Private blnCmdSuccess As Boolean
    ''' <summary>
    ''' Reset before each command, so it describes only the reply to the most recent command.
    ''' </summary>
    Private blnCmdNotRecognized As Boolean = False
    Private blnStartedTrimode As Boolean = False
    Private blnFinishedInitialization As Boolean = False
    Private blnTrimodeError As Boolean = False
    Private WithEvents tmrStart As System.Timers.Timer
    Private dttStartDisconnect As Date
    Private dttTrimodeStartupTime As Date
    ''' <summary>
    ''' Both queues are filled on socket event threads and drained by callers, so every access goes
    ''' through its matching lock object.
    ''' </summary>
    Private queIncomingData As New Queue(Of Byte())
    Private queCommandResponse As New Queue(Of String)
    Private objIncomingDataLock As New Object
    Private objCommandResponseLock As New Object
    Private WithEvents objIPPortData As IPWorks.Ipport
    Private WithEvents objIPPortCommands As IPWorks.Ipport

    Private enmTrimodeConnectionState As TrimodeConnectionState = TrimodeConnectionState.ProgramInitializing

    Sub New()
        intTrimodeCommandPort = objINIFile.GetInteger("Properties", "Trimode Command Port", 8510)
        ' The data port is always the command port plus one, for example 8510 and 8511.
        intTrimodeDataPort = intTrimodeCommandPort + 1
        strTrimodeAddress = objINIFile.GetString("Properties", "Trimode IP Address", "127.0.0.1")

        enmTrimodeConnectionState = TrimodeConnectionState.ProgramInitializing
        blnFinishedInitialization = False

        tmrStart = New System.Timers.Timer
        tmrStart.AutoReset = True
        tmrStart.Interval = 1
    End Sub

    ''' <summary>
    ''' Safe to call when the sockets were never opened; it disconnects only connected sockets and
    ''' drops both references.
    ''' </summary>
    Public Function Close() As Boolean
        If objIPPortData IsNot Nothing Then
            If objIPPortData.Connected Then
                objIPPortData.Disconnect()
            End If
        End If
        objIPPortData = Nothing

        If objIPPortCommands IsNot Nothing Then
            If objIPPortCommands.Connected Then
                RoutingLog("Disconnecting command socket", False)
                objIPPortCommands.Disconnect()
            End If
        End If
        objIPPortCommands = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Blocks the caller, possibly for more than a minute because of the fixed 30-second startup
    ''' waits. Every exit path sets blnFinishedInitialization so anything watching it knows the
    ''' attempt has ended.
    ''' </summary>
    Public Function ConnectToTrimode() As Boolean
        enmTrimodeConnectionState = TrimodeConnectionState.ProgramInitializing

        Try

            If Not IsTrimodeRunning() Then

                If Not StartTrimode() Then
                    Exception("[TrimodeConnection] Unable to start Trimode", False)
                    RoutingLog("Unable to start Trimode", False)
                    queSessionDisplay.Enqueue("*** Unable to start Trimode")
                    blnFinishedInitialization = True
                    Return False
                Else
                    blnStartedTrimode = True
                End If

                'Give Trimode time to start up
                Task.Run(Sub() Thread.Sleep(30000)).Wait()
            End If

            ' The recovery path drops both sockets before killing Trimode, so no handler stays
            ' attached to a socket on the old process.
            If Not OpenCommandPort() Then
                RoutingLog("Unable to open command port to Trimode.  Restarting Trimode.", False)

                If objIPPortCommands IsNot Nothing Then
                    If objIPPortCommands.Connected Then
                        objIPPortCommands.Disconnect()
                    End If
                End If
                objIPPortCommands = Nothing

                If objIPPortData IsNot Nothing Then
                    If objIPPortData.Connected Then
                        objIPPortData.Disconnect()
                    End If
                End If
                objIPPortData = Nothing


                KillTrimode()
                Thread.Sleep(2000)
                StartTrimode()

                'Give Trimode time to start up
                Task.Run(Sub() Thread.Sleep(30000)).Wait()

                If OpenCommandPort() Then
                    RoutingLog("Successfully connected to Trimode after stopping and restarting it.", False)
                Else
                    Exception("[TrimodeConnection] Unable to open command port to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make command connection to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress)
                    blnFinishedInitialization = True
                    Return False
                End If
            End If

            Thread.Sleep(100)

            ' Or evaluates both sides, and TrimodeCommand clears blnCmdNotRecognized before
            ' sending, so the flag reflects only the READY reply; a reply such as "FAULT Command
            ' not recognized" makes the command fail and leaves the state at Scanning.
            If Not TrimodeCommand("READY") Or blnCmdNotRecognized Then
                'We executed a READY command, Trimode isn't in application mode
                enmTrimodeConnectionState = TrimodeConnectionState.Scanning        'The capture thread will put us into takeover mode if need be
            Else
                ' The startup time is recorded only when READY was accepted.
                dttTrimodeStartupTime = Date.UtcNow
            End If

            If Not OpenDataPort() Then
                RoutingLog("Unable to open data port to Trimode.  Stopping and restarting Trimode.", False)

                If objIPPortCommands IsNot Nothing Then
                    If objIPPortCommands.Connected Then
                        objIPPortCommands.Disconnect()
                    End If
                End If
                objIPPortCommands = Nothing

                If objIPPortData IsNot Nothing Then
                    If objIPPortData.Connected Then
                        objIPPortData.Disconnect()
                    End If
                End If
                objIPPortData = Nothing

                StopTrimode("Unable to open data port", True)
                Thread.Sleep(2000)
                StartTrimode()

                'Give Trimode time to start up
                Task.Run(Sub() Thread.Sleep(30000)).Wait()


                ' Or runs both opens even if the command port fails, so each retry is attempted
                ' before the single failure report.
                If Not OpenCommandPort() Or Not OpenDataPort() Then
                    Exception("[TrimodeConnection] Unable to open data port to Trimode on port " & intTrimodeDataPort.ToString & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make data connection to Trimode on port " & intTrimodeDataPort.ToString & " at " & strTrimodeAddress)
                    blnFinishedInitialization = True
                    Return False
                End If

                ' The restarted Trimode needs its own READY before it enters application mode.
                If Not TrimodeCommand("READY") Or blnCmdNotRecognized Then
                    enmTrimodeConnectionState = TrimodeConnectionState.Scanning
                Else
                    enmTrimodeConnectionState = TrimodeConnectionState.ProgramInitializing
                    dttTrimodeStartupTime = Date.UtcNow
                End If

            End If


            blnFinishedInitialization = True
            Return True

        Catch
            Exception("[TrimodeConnection] " & Err.Description, False)
            blnFinishedInitialization = True
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries for up to 15 seconds, reusing one Ipport object; each try waits up to 20 more seconds
    ''' for the greeting, so the worst case is longer than 15 seconds.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean
        Dim dttStartTime As Date = Now

        If objIPPortCommands IsNot Nothing Then
            objIPPortCommands = Nothing
        End If

        objIPPortCommands = New IPWorks.Ipport()

        Do While Now.Subtract(dttStartTime).TotalSeconds < 15     'Try for 15 seconds to make a command connection

            Try

                With objIPPortCommands
                    .Linger = True
                    .KeepAlive = True
                    .AcceptData = True
                    ' A carriage-return line ending makes the command socket deliver one reply
                    ' line per OnDataIn event, which the reply parser relies on.
                    .EOL = vbCr
                    .RemoteHost = strTrimodeAddress
                    .RemotePort = intTrimodeCommandPort
                    ' Forcing a disconnect first lets the same object be reconnected on a later
                    ' pass of the loop.
                    .Connected = False

                    System.Threading.Thread.Sleep(10)

                    ' The flags are armed before connecting because the greeting Trimode sends on
                    ' connect is handled like a command reply.
                    blnCmdSuccess = True
                    blnCmdPending = True

                    .Connected = True            'This sends the version string from Trimode - takes about 5 sec
                    System.Threading.Thread.Sleep(100)
                End With

            Catch
                Exception("[TrimodeConnection.OpenCommandPort] Error: " & Err.Description, False)
            End Try

            Dim dttResponseStart As Date = Now                      'Initialize timeout clock

            'The Connected = True parameter above will set off a chain of events.  This waits until it either completes or takes 20 sec.
            While objIPPortCommands.Connected
                If Now.Subtract(dttResponseStart).TotalSeconds > 20 Then
                    Exception("[TrimodeConnection.OpenCommandPort] CMD Response 20 sec Timeout", False)
                    Return False
                End If
                ' Pending clears when the greeting ends with CMD; success is False if a FAULT line
                ' came first.
                If Not blnCmdPending Then
                    Return blnCmdSuccess
                End If
                System.Threading.Thread.Sleep(100)
            End While

            ' Trimode disconnects us if we execute a command other than QUIT.  The KeepAlive property setting within Trimode should
            ' do the trick but it doesn't appear to execute unless there is traffic at least every second.

            If Not objIPPortCommands.Connected Then
                ' Reached only when Trimode dropped the socket; Linger is turned off before
                ' pausing and retrying.
                objIPPortCommands.Linger = False
                System.Threading.Thread.Sleep(500)
            End If

        Loop

        Exception("[TrimodeConnection.OpenCommandPort] 20 sec Timeout. Could not connect to Trimode Command Port on port " & intTrimodeCommandPort.ToString, False)
        Return False

    End Function

    ''' <summary>
    ''' No line ending is set here, so data arrives as raw byte chunks rather than lines.
    ''' </summary>
    Private Function OpenDataPort() As Boolean
        objIPPortData = New IPWorks.Ipport

        Try
            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strTrimodeAddress, intTrimodeDataPort)
            End With
        Catch
            Exception("[TrimodeConnection.OpenDataPort] " & Err.Description, False)
            Exception("[TrimodeConnection.OpenDataPort] Unable to open TCP/IP port - " & strTrimodeAddress & ": " & intTrimodeDataPort.ToString & " - restarting session", False)
            Return False
        End Try

        ' Connect may return before the socket is up, so the connection is polled every 100 ms for
        ' up to 10 seconds.
        Dim dttTimeout As Date = Now.AddSeconds(10)

        While dttTimeout >= Now
            If objIPPortData.Connected Then Exit While
            System.Threading.Thread.Sleep(100)
        End While

        Return objIPPortData.Connected
    End Function

    ''' <summary>
    ''' Returns False at once when there is no connected command socket, without touching the flags.
    ''' </summary>
    Private Function TrimodeCommand(strCommand As String) As Boolean
        'Send a command to Trimode	

        If objIPPortCommands Is Nothing Then Return False
        If Not objIPPortCommands.Connected Then Return False

        blnCmdSuccess = True
        blnCmdPending = True
        blnCmdNotRecognized = False

        Try
            objIPPortCommands.SendLine(strCommand)
        Catch
            Exception("[TrimodeCommand] Error sending command (B): " & Err.Description, False)
            ' A would-block send error marks Trimode as in error, as a reply timeout does, but
            ' other send errors do not.
            If Err.Description.Contains("would block") Then
                blnTrimodeError = True
            End If
            Return False
        End Try

        System.Threading.Thread.Sleep(10)

        ' Polls the flags every 10 ms for up to 10 seconds; a FAULT line alone does not end the
        ' wait, so a failing command returns False only after the closing CMD arrives.
        Dim dttTimeout As Date = Now.AddSeconds(10)

        Do
            System.Threading.Thread.Sleep(10)
            If Not blnCmdPending Then
                If Not blnCmdSuccess Then
                    Exception("[TrimodeCommand] Error on cmd (E):" & strCommand & " : " & strCmdReply, False)
                End If
                Return blnCmdSuccess
            End If
        Loop Until dttTimeout < Now

        Exception("[TrimodeCommand] Timeout sending command to Trimode (D): " & strCommand, False)
        blnTrimodeError = True
        Return False

    End Function

    ''' <summary>
    ''' Returns Nothing when the queue is empty; each call yields one received chunk in arrival
    ''' order.
    ''' </summary>
    Public Function GetIncomingData() As Byte()
        SyncLock objIncomingDataLock
            If queIncomingData.Count > 0 Then
                Return queIncomingData.Dequeue
            End If
        End SyncLock


        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string when no reply is queued; empty replies are never queued, so ""
    ''' always means none.
    ''' </summary>
    Public Function GetCommandResponse() As String
        SyncLock objCommandResponseLock
            If queCommandResponse.Count > 0 Then
                Return queCommandResponse.Dequeue
            End If
        End SyncLock

        Return ""
    End Function

    Private Sub OnDataIn(s As Object, e As IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn

        SyncLock (objIncomingDataLock)
            ' TextB is queued unchanged, so callers get the exact bytes Trimode sent.
            queIncomingData.Enqueue(e.TextB)
        End SyncLock

    End Sub

    Private Sub OnTNCCommandResponse(s As Object, e As IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        ' Blank lines are ignored entirely and change no flags.
        Dim strText As String = e.Text.Trim

        If strText <> "" Then

            SyncLock (objCommandResponseLock)
                queCommandResponse.Enqueue(strText)
                strCmdReply = strText
            End SyncLock

            ' Splitting on single spaces means any reply with two or more words takes the FAULT
            ' branch below and never clears pending. For example, "FAULT Not connected" sets
            ' failure, and the command completes only when a later "CMD" line arrives.
            Dim strParts As String() = strText.Trim.ToUpper.Split(" "c)
            If strParts.Length > 1 Then

                If strParts(0) = "FAULT" Then
                    blnCmdSuccess = False
                    If strText.ToUpper.Contains("COMMAND NOT RECOGNIZED") Then blnCmdNotRecognized = True
                End If

                Return
            End If


            ' Only one-word replies reach here; CMD marks normal completion, and DISCONNECTED also
            ' ends a waiting command so the caller stops polling.
            Select Case strParts(0)
                Case "CMD"
                    blnCmdPending = False
                Case "DISCONNECTED"
                    blnCmdPending = False
            End Select

        End If

    End Sub

End Class
