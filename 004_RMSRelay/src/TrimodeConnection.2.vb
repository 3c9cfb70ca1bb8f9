Option Compare Text

Public Class TrimodeConnection
    Private strCmdReply As String = ""
    Private blnCmdPending As Boolean = False
    Private blnCmdSuccess As Boolean
    Private blnCmdNotRecognized As Boolean = False
    Private blnStartedTrimode As Boolean = False
    Private blnFinishedInitialization As Boolean = False
    Private blnTrimodeError As Boolean = False
    Private WithEvents tmrStart As System.Timers.Timer
    Private dttStartDisconnect As Date
    Private dttTrimodeStartupTime As Date
    Private queIncomingData As New Queue(Of Byte())
    Private queCommandResponse As New Queue(Of String)
    Private objIncomingDataLock As New Object
    Private objCommandResponseLock As New Object
    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport
    Private enmTrimodeConnectionState As TrimodeConnectionState = TrimodeConnectionState.ProgramInitializing

    Public Sub New()
        ''' Called to initialize a TrimodeConnection
        Globals.intTrimodeCommandPort = Globals.objINIFile.GetInteger("Properties", "Trimode Command Port", 8510)
        ' The data port is always the command port plus one, e.g. 8510 gives 8511.
        Globals.intTrimodeDataPort = Globals.intTrimodeCommandPort + 1
        Globals.strTrimodeAddress = Globals.objINIFile.GetString("Properties", "Trimode IP Address", "127.0.0.1")
        enmTrimodeConnectionState = TrimodeConnectionState.ProgramInitializing
        blnFinishedInitialization = False
        tmrStart = New Timers.Timer
        tmrStart.AutoReset = True
        tmrStart.Interval = 1
    End Sub

    Public Function Close() As Boolean
        ''' Called to close connection between Trimode program and this program (i.e. command and data ports)
        If Not objIPPortData Is Nothing Then
            If objIPPortData.Connected Then
                objIPPortData.Disconnect()
            End If
        End If
        ' Both sockets are released even if they were never connected. This method always returns
        ' True.
        objIPPortData = Nothing
        If Not objIPPortCommands Is Nothing Then
            If objIPPortCommands.Connected Then
                RoutingLog("Disconnecting command socket", False)
                objIPPortCommands.Disconnect()
            End If
        End If
        objIPPortCommands = Nothing
        Return True
    End Function

    Public Function ConnectToTrimode() As Boolean
        ''' Called to start a new Trimode instance and/or open a command/data connection between this program and Trimode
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
                    ' This flag is set only when this object launched Trimode itself.
                    blnStartedTrimode = True
                    ''' allow new instance to fully start up
                    Threading.Thread.Sleep(30000)
                End If
            End If
            ''' try to open the command socket between this program and Trimode
            If Not OpenCommandPort() Then
                ''' opening the command port failed, try to stop Trimode and then start Trimode before abandoning the session
                RoutingLog("Unable to open command port to Trimode.  Restarting Trimode.", False)
                If Not objIPPortCommands Is Nothing AndAlso objIPPortCommands.Connected Then
                    objIPPortCommands.Disconnect()
                End If
                objIPPortCommands = Nothing
                If Not objIPPortData Is Nothing AndAlso objIPPortData.Connected Then
                    objIPPortData.Disconnect()
                End If
                objIPPortData = Nothing
                ' The result of StartTrimode is not checked here. The second OpenCommandPort call
                ' decides whether the session continues.
                KillTrimode()
                Threading.Thread.Sleep(2000)
                StartTrimode()
                Threading.Thread.Sleep(30000)
                If OpenCommandPort() Then
                    RoutingLog("Successfully connected to Trimode after stopping and restarting it.", False)
                Else
                    Exception("[TrimodeConnection] Unable to open command port to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress, False)
                    queSessionDisplay.Enqueue("*** Unable to make command connection to Trimode on port " & intTrimodeCommandPort.ToString & " at " & strTrimodeAddress)
                    blnFinishedInitialization = True
                    Return False
                End If
            End If
            Threading.Thread.Sleep(100)
            ''' once the command socket is open we can start sending commands to Trimode
            If Not TrimodeCommand("READY") Or blnCmdNotRecognized Then
                enmTrimodeConnectionState = TrimodeConnectionState.Scanning
            Else
                dttTrimodeStartupTime = Date.UtcNow
            End If
            ''' now try to open the data port to Trimode
            If Not OpenDataPort() Then
                ''' opening the data port failed, so try to close Trimode and restart it before ending the session
                RoutingLog("Unable to open data port to Trimode.  Stopping and restarting Trimode.", False)
                If Not objIPPortCommands Is Nothing AndAlso objIPPortCommands.Connected Then
                    objIPPortCommands.Disconnect()
                End If
                objIPPortCommands = Nothing
                If Not objIPPortData Is Nothing AndAlso objIPPortData.Connected Then
                    objIPPortData.Disconnect()
                End If
                objIPPortData = Nothing
                StopTrimode("Unable to open data port", True)
                Threading.Thread.Sleep(2000)
                StartTrimode()
                Threading.Thread.Sleep(30000)
                ''' try to open both the data port and command port again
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
            ''' at this point the data/command connection was successful so there is nothing more to do
            blnFinishedInitialization = True
            Return True
        Catch
            ' After an exception the code falls through to the common failure return below.
            Exception("[TrimodeConnection] " & Err.Description, False)
        End Try
        blnFinishedInitialization = True
        Return False
    End Function

    Private Function OpenCommandPort() As Boolean
        ''' called to open the command connection between this program and an existing Trimode instance
        Dim dttStart As Date = Now
        If Not objIPPortCommands Is Nothing Then objIPPortCommands = Nothing
        objIPPortCommands = New nsoftware.IPWorks.Ipport
        Do While Now.Subtract(dttStart).TotalSeconds < 15
            Try
                With objIPPortCommands
                    .Linger = True
                    .KeepAlive = True
                    .AcceptData = True
                    ' Lines on the command socket end with CR, so each reply arrives as one
                    ' trimmed line in OnTNCCommandResponse.
                    .EOL = vbCr
                    .RemoteHost = strTrimodeAddress
                    .RemotePort = intTrimodeCommandPort
                    ' Forcing Connected to False first clears any earlier connection state on this
                    ' object before reconnecting.
                    .Connected = False
                    Threading.Thread.Sleep(10)
                    ' Both flags are armed before connecting so that the acknowledgement Trimode
                    ' sends on a new connection clears blnCmdPending and ends the wait below.
                    blnCmdSuccess = True
                    blnCmdPending = True
                    .Connected = True
                    Threading.Thread.Sleep(100)
                End With
            Catch
                Exception("[TrimodeConnection.OpenCommandPort] Error: " & Err.Description, False)
            End Try
            ' The connect time is taken here, so the 20 second acknowledgement wait is counted from
            ' the connect attempt, while the 15 second retry window keeps its original start.
            Dim dttConnect As Date = Now
            ' Only a socket that stays connected is waited on. If it drops, the outer loop retries
            ' with a fresh connect.
            Do While objIPPortCommands.Connected
                If Now.Subtract(dttConnect).TotalSeconds > 20 Then
                    Exception("[TrimodeConnection.OpenCommandPort] CMD Response 20 sec Timeout", False)
                    Return False
                End If
                If Not blnCmdPending Then
                    Return blnCmdSuccess
                End If
                Threading.Thread.Sleep(100)
            Loop
            If Not objIPPortCommands.Connected Then
                ' Linger is turned off after a dropped connection before the next connect attempt.
                objIPPortCommands.Linger = False
                Threading.Thread.Sleep(500)
            End If
        Loop
        Exception("[TrimodeConnection.OpenCommandPort] 20 sec Timeout. Could not connect to Trimode Command Port on port " & intTrimodeCommandPort.ToString, False)
        Return False
    End Function

    Private Function OpenDataPort() As Boolean
        ''' called to open the data port between this program and an existing Trimode instance
        objIPPortData = New nsoftware.IPWorks.Ipport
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
        ' After Connect returns, the data socket has up to 10 seconds to report itself connected,
        ' polled every 100 ms.
        Dim dttTimeout As Date = Now.AddSeconds(10)
        Do While dttTimeout >= Now
            If objIPPortData.Connected Then
                Exit Do
            Else
                Threading.Thread.Sleep(100)
            End If
        Loop
        Return objIPPortData.Connected
    End Function

    Private Function TrimodeCommand(ByVal strCommand As String) As Boolean
        ''' Called to Send the specified TRIMODE command and wait up to 10 seconds for return
        ''' Return True if the command is acknowledged without a FAULT reply
        '''            False if a FAULT reply is seen or no acknowledgement is seen within 10 seconds
        ''' We rely on the module-level variables strCmdReply and blnCmdPending

        If objIPPortCommands Is Nothing Then
            Return False
        End If
        If Not objIPPortCommands.Connected Then
            Return False
        End If
        ' These flags are reset before sending because the reply handler runs on the socket's
        ' event thread and may set them as soon as the line is sent.
        blnCmdSuccess = True
        blnCmdPending = True
        blnCmdNotRecognized = False
        Try
            objIPPortCommands.SendLine(strCommand)
        Catch
            Exception("[TrimodeCommand] Error sending command (B): " & Err.Description, False)
            ' A send failure that reports "would block" is also flagged as a Trimode error, like a
            ' reply timeout.
            If Err.Description.Contains("would block") Then
                blnTrimodeError = True
            End If
            Return False
        End Try
        Dim dttTimeout As Date

        Threading.Thread.Sleep(10)
        ' The 10 second timeout starts after the send, and the flags are polled every 10 ms.
        dttTimeout = Now.AddSeconds(10)

        Do
            Threading.Thread.Sleep(10)
            If Not blnCmdPending Then
                If Not blnCmdSuccess Then
                    Exception("[TrimodeCommand] Error on cmd (E):" & strCommand & " : " & strCmdReply, False)
                End If
                Return blnCmdSuccess
            End If

        Loop While dttTimeout >= Now
        Exception("[TrimodeCommand] Timeout sending command to Trimode (D): " & strCommand, False)
        blnTrimodeError = True
        Return False
    End Function

    Public Function GetIncomingData() As Byte()
        ''' Called to return the first byte array of incoming data from Trimode
        SyncLock objIncomingDataLock
            If queIncomingData.Count > 0 Then
                ' An empty queue returns Nothing rather than an empty array.
                Return queIncomingData.Dequeue
            End If
            Return Nothing
        End SyncLock
    End Function

    Public Function GetCommandResponse() As String
        ''' Called to return the first command response from Trimode command connection
        SyncLock objCommandResponseLock
            If queCommandResponse.Count > 0 Then
                Return queCommandResponse.Dequeue
            End If
            ' An empty queue returns "", the same value a blank reply would give, but blank
            ' replies are never queued.
            Return ""
        End SyncLock
    End Function

    Private Sub OnDataIn(ByVal s As Object, _
                         ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) _
                     Handles objIPPortData.OnDataIn
        ''' Called when text is received on the Trimode data connection
        SyncLock objIncomingDataLock
            ' Each data event is queued as one byte array in the order received, with no joining
            ' or splitting.
            queIncomingData.Enqueue(e.TextB)
        End SyncLock
    End Sub

    Private Sub OnTNCCommandResponse(ByVal s As Object, _
                         ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) _
                     Handles objIPPortCommands.OnDataIn
        ''' Called when text is received back from a Trimode command port.
        ''' Check for certain text (CMD, FAULT, DISCONNECTED)
        ''' Set various flags with the results of the command based on the response
        Dim strReply As String = e.Text.Trim
        ' Blank lines are neither queued nor allowed to change the command flags.
        If strReply = "" Then Exit Sub
        SyncLock objCommandResponseLock
            queCommandResponse.Enqueue(strReply)
            ' The last non-blank reply is kept so that a failed command can be logged together
            ' with Trimode's reply text.
            strCmdReply = strReply
        End SyncLock
        Dim strReplyWords() As String = strReply.Trim.ToUpper.Split(" "c)
        ' A multi-word reply is only checked for FAULT. A FAULT marks failure but leaves
        ' blnCmdPending set, so the caller keeps waiting for a later one-word CMD or DISCONNECTED
        ' or for its own timeout.
        If strReplyWords.Length > 1 Then
            If strReplyWords(0) = "FAULT" Then
                blnCmdSuccess = False
                If strReply.ToUpper.Contains("COMMAND NOT RECOGNIZED") Then
                    blnCmdNotRecognized = True
                End If
            End If
        Else
            ' Only one-word replies can end a pending command. DISCONNECTED ends it as well, with
            ' blnCmdSuccess unchanged.
            Select Case strReplyWords(0)
                Case "CMD"
                    blnCmdPending = False
                Case "DISCONNECTED"
                    blnCmdPending = False
            End Select
        End If
    End Sub
End Class
