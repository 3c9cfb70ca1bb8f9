Imports System.Threading
Imports nsoftware.IPWorks
Imports WinlinkInterop.Enumerations


Public Class TelnetCmsInterface

    ''' <summary>
    ''' Seconds left before a connection attempt is given up. OneSecondEvent counts it down while it
    ''' is nonzero, and 0 means no timeout is armed.
    ''' </summary>
    Dim intConnectTimer As Integer
    ''' <summary>
    ''' Reset to zero whenever data is sent on the plain path or received on either path.
    ''' </summary>
    Dim intActivityTimer As Integer
    ''' <summary>
    ''' Bytes written since the last successful Connect, counted only on the non-SSL send path.
    ''' </summary>
    Dim intBytesSentCount As Integer
    Dim intPeakBPM As Integer
    Dim intTotalSessionBytes As Integer
    ''' <summary>
    ''' This and the received total are copied from the HFConnection only when Disconnect sees
    ''' ConnectSuccess. Otherwise they keep their earlier values.
    ''' </summary>
    Dim intTotalMessagesSent As Integer = 0
    Dim intTotalMessagesReceived As Integer = 0
    Dim strLastCallsign As String = ""

    ''' <summary>
    ''' Cleared on every Connect. After the disconnect-acknowledgement timeout it decides between
    ''' Disconnected and LinkFailed.
    ''' </summary>
    Dim blnNormalDisconnect As Boolean
    Dim blnDisconnectProcessed As Boolean
    ''' <summary>
    ''' Together with dttStartDisconnect, this arms the 12-second wait in OneSecondEvent.
    ''' </summary>
    Dim blnPendingDisconnect As Boolean
    ''' <summary>
    ''' Gates both timed checks. Only a successful Connect sets it, and nothing here clears it
    ''' again.
    ''' </summary>
    Dim blnFinishedInitialization As Boolean = False

    Dim objTelnetCmsSession As TelnetCmsSession
    ''' <summary>
    ''' A new HFConnection is built on each Connect and released on every disconnect path.
    ''' </summary>
    Dim objTelnetConnection As HFConnection
    ''' <summary>
    ''' Declared WithEvents so that OnDataIn is wired to whichever Ipport is assigned. It is
    ''' assigned only on the non-SSL path.
    ''' </summary>
    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport
    Private WithEvents tmrStart As Timers.Timer
    ''' <summary>
    ''' The synchronized wrapper is needed because the Ipport event or the SSL reader thread
    ''' enqueues, while the input timer thread dequeues.
    ''' </summary>
    Dim queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2)) '2 means grow by factor of 2
    ' Non-blocking timer based input handler (matches HFConnection pattern)
    Private tmrInput As Timers.Timer
    Private ReadOnly objInputTimerLock As New Object
    ''' <summary>
    ''' CloseInputTimer sets this to 1, and nothing here resets it, so input polling cannot resume
    ''' after a final close.
    ''' </summary>
    Private intInputTimerClosing As Integer  ' 0 = normal, 1 = closing in progress
    ' CMS connection interface
    Dim objCMSconnection As CMSconnection
    ''' <summary>
    ''' Holds the SSL reader thread, or Nothing when none is running. Connect checks it so it does
    ''' not start a second reader.
    ''' </summary>
    Public thrReadTcpClient As Thread = Nothing
    Private dttStartDisconnect As DateTime
    ''' <summary>
    ''' Starts as ConnectFail, so SuccessfulConnection reports failure until Disconnect or the
    ''' pending-disconnect timeout records a result.
    ''' </summary>
    Private enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail

    Private enmState As ELinkStates = ELinkStates.Undefined

    Public Sub New(ByVal objCmsParent As TelnetCmsSession)

        objTelnetCmsSession = objCmsParent

        enmState = ELinkStates.Initialized
        blnFinishedInitialization = False
        ' Timer used to start the connection process
        tmrStart = New Timers.Timer
        ' Start stops this timer before it calls Connect, so one firing gives one connection
        ' attempt even with AutoReset on.
        tmrStart.AutoReset = True
        tmrStart.Interval = 1

        ' Create the non-blocking input polling timer (100ms for responsive input from incoming connections)
        tmrInput = New Timers.Timer
        AddHandler tmrInput.Elapsed, AddressOf OnInputTimer
        ' Each tick fires once, and OnInputTimer restarts the timer only after draining the queue,
        ' so ticks never overlap.
        tmrInput.AutoReset = False
        tmrInput.Interval = 100
        tmrInput.Enabled = True

    End Sub

    Public Function SetStationCallsign(ByVal blnBase As Boolean) As String
        ' The argument is ignored, and the result is always strSiteCallsign.
        strLastCallsign = strSiteCallsign
        Return strLastCallsign
    End Function
    Public Function TotalMessagesSent() As Integer
        TotalMessagesSent = intTotalMessagesSent
    End Function
    Public Function TotalMessagesReceived() As Integer
        TotalMessagesReceived = intTotalMessagesReceived
    End Function
    Public Function GetLinkState() As ELinkStates
        GetLinkState = enmState
    End Function

    ' Forced by the client
    Public Sub Abort()

        ' Both branches close the link. When already connected, Close still sees Connected and
        ' disconnects the session and the port; the state is then set to LinkFailed so the owner
        ' sees a failure rather than a normal end.
        If enmState <> ELinkStates.Connected Then ' abort the channel
            Close()
        Else ' abort the link after the connection is established
            RoutingLog("Sending abort command to TelnetCmsInterface.  New state = LinkFailed", False)

            Close()
            enmState = ELinkStates.LinkFailed

        End If

    End Sub

    Private blnClosing As Boolean
    ''' <summary>
    ''' Only blnFinalClose tears down the input timer. Ordinary closes leave it running so a later
    ''' Connect still gets its input delivered.
    ''' </summary>
    Public Function Close(Optional blnFinalClose As Boolean = False) As Boolean

        ' Use the final close flag to shut down the input timer
        If blnFinalClose Then
            CloseInputTimer()
        End If

        ' Avoid a race condition with a double Close 
        If blnClosing Then
            Return True
        Else
            blnClosing = True
        End If

        ' Stop data events
        If enmState = ELinkStates.Connected Then    ' This will also clear all queued items
            DisconnectImmediate()
        End If
        ' External reference will disconnect
        If Not (objCMSconnection Is Nothing) Then
            objCMSconnection.Close()
        End If
        blnClosing = False
        Return True

    End Function

    Private Sub CloseInputTimer()
        ' The flag is raised before the lock is taken, so a tick already running fails its
        ' end-of-drain check and does not restart the timer.
        System.Threading.Interlocked.Exchange(intInputTimerClosing, 1)
        Dim tmrLocal As Timers.Timer = Nothing
        SyncLock objInputTimerLock
            If tmrInput IsNot Nothing Then
                tmrLocal = tmrInput
                ' Clearing the field under the lock makes OnInputTimer's "tmrInput Is tmrCapture"
                ' test fail for this instance.
                tmrInput = Nothing
            End If
        End SyncLock
        If tmrLocal IsNot Nothing Then
            ' Errors here are swallowed so that shutdown always reaches Dispose.
            Try
                RemoveHandler tmrLocal.Elapsed, AddressOf OnInputTimer
            Catch
            End Try
            Try
                tmrLocal.Dispose()
            Catch
            End Try
        End If
    End Sub


    Public Function Connect() As Boolean

        queTelnetDisplay.Enqueue("*** Telnet connecting to CMS")
        RoutingLog("Telnet connecting to CMS", False)
        objTelnetCmsSession.UpdateSessionDisplay()

        ' Lets the form repaint the queued status line before ConnectToServer blocks this thread.
        Application.DoEvents()
        blnNormalDisconnect = False
        blnDisconnectProcessed = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        intActivityTimer = 0
        ' Connection timeout in seconds
        intConnectTimer = 60

        ' Create a new connection and remove when finished
        enmState = ELinkStates.Connecting
        ' Passing Me makes this object the channel the HFConnection works through. Received bytes
        ' reach it via ChannelInput.
        objTelnetConnection = New HFConnection(Me, False)
        SetStationCallsign(False)
        objTelnetConnection.SetOurCallsign(strLastCallsign)
        ' Default station callsign
        objTelnetConnection.SetCallsign("CMS")

        ' Blocks until ConnectToServer returns. A result of Nothing means failure, and the
        ' HFConnection just built is closed and dropped so no half-built session remains.
        objCMSconnection = objWL2KInterop.ConnectToServer("", 8773, True, 20)
        If IsNothing(objCMSconnection) Then
            queTelnetDisplay.Enqueue("")
            queTelnetDisplay.Enqueue("*** Unable to connect to CMS")
            objMessageTrace.TraceEvent("", "TelnetCmsSendFail", "Unable to connect to CMS", "", "", "", "", "", 0, 0)
            objTelnetCmsSession.UpdateSessionDisplay()
            RoutingLog("Telnet unable to connect to CMS", False)
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
            enmState = ELinkStates.LinkFailed
            Return False
        End If
        enmState = ELinkStates.Connected
        ' Clearing the timer on success means the 60-second countdown only matters while the
        ' connect is still unresolved.
        intConnectTimer = 0
        intActivityTimer = 0        ' Activity should delay the session timeout
        intBytesSentCount = 0
        ' Connect to CMS to start sending messages  

        If objCMSconnection.blnSSL Then
            RoutingLog("Telnet successfully connected to CMS-SSL", False)
            EventLog("", "TelnetSendConnect", "Connect to CMS-SSL", "", "", "", "", "", 0, 0)
            queTelnetDisplay.Enqueue("*** Successfully connected to CMS-SSL")
            If thrReadTcpClient Is Nothing Then
                thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                thrReadTcpClient.IsBackground = True
                thrReadTcpClient.Start()
            End If
        Else
            If blnUseTestCMS Then
                RoutingLog("Telnet successfully connected to test CMS", False)
                EventLog("", "TelnetSendConnect", "Connect to test CMS", "", "", "", "", "", 0, 0)
                queTelnetDisplay.Enqueue("*** Successfully connected to test CMS")
            Else
                RoutingLog("Telnet successfully connected to CMS", False)
                EventLog("", "TelnetSendConnect", "Connect to CMS", "", "", "", "", "", 0, 0)
                queTelnetDisplay.Enqueue("*** Successfully connected to CMS")
            End If
            objIPPortData = objCMSconnection.objIPPort
            ' DataIn events fire only once AcceptData is True.
            objIPPortData.AcceptData = True
        End If
        objTelnetCmsSession.UpdateSessionDisplay()
        ' Cleared state to wait for incoming server prompt
        blnFinishedInitialization = True
        Return True

    End Function

    Private Sub StopTcpClientRead()
        KillThread(thrReadTcpClient)
    End Sub
    Private Sub TcpClientRead()
        ' Loop is automatically terminated when the TCP connection is closed 
        Try
            ' The 2048-byte buffer is reused for every read.
            Dim bytBuffer(2047) As Byte
            Dim intByteCount As Integer = 0
            ' The loop ends when objCMSconnection or its TcpClient becomes Nothing, for example
            ' after DisconnectImmediate. It also ends when Read throws or returns 0.
            Do While Not (objCMSconnection Is Nothing OrElse objCMSconnection.objTcpClient Is Nothing)
                Try
                    intByteCount = objCMSconnection.objSSL.Read(bytBuffer, 0, bytBuffer.Length)   ' Assume this will break with a closed connection
                Catch
                    Exit Do
                End Try
                ' A zero-byte read is the end of the stream: the CMS has closed the connection.
                If intByteCount = 0 Then
                    Exit Do
                Else
                    ' The data is copied to an exact-size array because bytBuffer is reused. For
                    ' example, a 5-byte read enqueues a new 5-byte array, and the next read cannot
                    ' overwrite it.
                    Dim bytData(intByteCount - 1) As Byte
                    Array.Copy(bytBuffer, bytData, intByteCount)
                    queDataInput.Enqueue(bytData)

                    intActivityTimer = 0
                End If
            Loop
            ' The reference is cleared first, so the DisconnectImmediate reached through
            ' Disconnect passes Nothing to KillThread rather than this running thread.
            thrReadTcpClient = Nothing
            Disconnect()
        Catch
            Exception("TelnetCmsInterface.TcpClientRead exception: " & Err.Description, False)
            thrReadTcpClient = Nothing
            Disconnect()
        End Try

    End Sub
    Public Sub DataToSend(ByVal strData As String)
        DataToSend(GetBytes(strData))
    End Sub
    Public Sub DataToSend(ByVal bytData() As Byte)

        ' Data is silently dropped when no CMS connection exists.
        If IsNothing(objCMSconnection) Then
            Exit Sub
        End If

        If objCMSconnection.blnSSL Then
            DataToSendSSL(bytData)
        Else

            ' On the plain path, a missing or closed Ipport is logged and the send is skipped.
            If objIPPortData Is Nothing OrElse Not objIPPortData.Connected Then
                Exception("[TelnetCmsInterface.DataToSend] - Telnet connection is closed", False)
                Exit Sub
            End If

            intActivityTimer = 0
            Try
                If bytData.Length > 0 Then
                    ' Assigning DataToSendB sends the bytes through the Ipport. An empty array
                    ' sends nothing.
                    objIPPortData.DataToSendB = bytData
                    If Not blnSuppressEcho Then
                        UserSessionLog("Out: " & GetString(bytData, 0, -1))
                    End If
                    intBytesSentCount += bytData.Length
                End If
            Catch
                Exception("[TelnetCmsInterface.DataToSend] - " & Err.Description, False)
            End Try
        End If
    End Sub
    Private Sub DataToSendSSL(ByVal bytOutput() As Byte)

        IoTrace("Out to CMS", bytOutput)
        ' The bytes are traced and written straight to the SSL stream. Any exception from Write
        ' goes to the caller.
        objCMSconnection.objSSL.Write(bytOutput)

    End Sub

    ' Disconnect for a normal end of session
    Public Sub Disconnect()

        ' Records the last step begun, so the exception log shows where Disconnect failed.
        Dim strStep As String = "Starting"
        Try
            ' With no HFConnection, Disconnect leaves the state and counters unchanged.
            If Not IsNothing(objTelnetConnection) Then
                ' Retrieve the status of the connection that has failed
                strStep = "Get connection result"
                ' The result must be read before the HFConnection is closed and released below.
                enmConnectionResult = objTelnetConnection.SuccessfulConnection
                If enmConnectionResult = HFSession.ConnectionResult.ConnectSuccess Then
                    strStep = "Record statistics"
                    intTotalMessagesSent = objTelnetConnection.TotalMessagesSent
                    intTotalMessagesReceived = objTelnetConnection.TotalMessagesReceived
                    enmState = ELinkStates.Disconnected
                Else
                    enmState = ELinkStates.LinkFailed
                End If
                ' Errors during closing are swallowed because the final state has already been
                ' set.
                Try
                    If Not objTelnetConnection Is Nothing Then
                        strStep = "Cancel disconnect timer"
                        objTelnetConnection.CancelDisconnectTimer()
                        strStep = "Close connection"
                        objTelnetConnection.Close()
                        objTelnetConnection = Nothing
                    End If
                    ' Disconnect without resetting the TCP connection
                    strStep = "Disconnect immediate"
                    ' The HFConnection is already cleared, so DisconnectImmediate only stops the
                    ' reader and releases the CMS and Ipport objects.
                    DisconnectImmediate()

                Catch
                End Try

            End If
        Catch
            Exception("TelnetCmsInterface.Disconnect (" & strStep & ") exception: " & Err.Description, False)
        End Try


    End Sub

    Private Sub DisconnectImmediate()

        RoutingLog("Telnet disconnecting from CMS", False)

        ' The reader thread is stopped before the connection it reads from is closed.
        StopTcpClientRead()

        ' Forced and final disconnect of CMS connection 
        If Not (objCMSconnection Is Nothing) Then
            objCMSconnection.Close()
        End If

        ' May have been closed in another thread
        ' First part handles TCP connection close
        If Not (objIPPortData Is Nothing) AndAlso objIPPortData.Connected Then
            objIPPortData.Disconnect()
            Try
                objIPPortData.Dispose()
            Catch
            End Try


            objIPPortData = Nothing
        End If

        ' Cleared in all cases, so the reader loop condition and DataToSend both see that no
        ' connection exists.
        objCMSconnection = Nothing
        If Not (objTelnetConnection Is Nothing) Then
            objTelnetConnection.CancelDisconnectTimer()
            objTelnetConnection.Close()

            objTelnetConnection = Nothing

        End If


    End Sub
    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        ' Raw bytes are queued here, and processing is left to the input timer thread.
        queDataInput.Enqueue(e.TextB)
        intActivityTimer = 0
    End Sub

    ' Timer-based non-blocking input handler (matches HFConnection pattern)
    Private Sub OnInputTimer(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        ' Capture timer reference under lock to prevent race with CloseInputTimer
        Dim tmrCapture As Timers.Timer = Nothing
        SyncLock objInputTimerLock
            ' If closing has begun or the timer is gone, the method returns without processing and
            ' without restarting the timer.
            If Interlocked.CompareExchange(intInputTimerClosing, 0, 0) <> 0 OrElse tmrInput Is Nothing Then
                Return
            End If
            tmrCapture = tmrInput
        End SyncLock

        Try
            tmrCapture.Stop()
        Catch
        End Try

        ' All queued chunks are drained in arrival order, so one tick may handle many receives.
        Try
            Do While queDataInput.Count > 0
                Dim bytData() As Byte = CType(queDataInput.Dequeue, Byte())
                ProcessReceivedData(bytData)
            Loop
        Finally
            ' Restart timer only if still open and still the same timer instance
            SyncLock objInputTimerLock
                ' The timer restarts only if no close began during the drain and it is still the
                ' current instance.
                If Interlocked.CompareExchange(intInputTimerClosing, 0, 0) = 0 AndAlso tmrInput Is tmrCapture Then
                    tmrCapture.Start()
                End If
            End SyncLock
        End Try
    End Sub

    Private Sub ProcessReceivedData(ByVal bytData() As Byte)
        If Not (objTelnetConnection Is Nothing) Then
            ' Hands the bytes to the HFConnection's protocol handling, then echoes them to the
            ' session log unless echo is suppressed.
            objTelnetConnection.ChannelInput(bytData)
            If Not blnSuppressEcho Then
                UserSessionLog("In:  " & GetString(bytData, 0, -1))
            End If
        Else
            ' Data that arrives with no HFConnection is logged and discarded.
            UserSessionLog("[ProcessReceivedData] -- objTelnetConnection is null")
        End If
    End Sub

    ' break the cycle of received data
    Private intPollCounter As Integer
    Public Sub Poll()

        ' Over ten calls, HalfSecondEvent runs at calls 5 and 10. OneSecondEvent runs at call 10,
        ' which also resets the counter, so the pattern repeats.
        intPollCounter += 1

        If intPollCounter Mod 5 = 0 Then
            HalfSecondEvent()
        End If

        If intPollCounter >= 10 Then
            intPollCounter = 0
            OneSecondEvent()
        End If

    End Sub

    Private Sub HalfSecondEvent()
        If blnFinishedInitialization Then
            ' This only marks LinkFailed. Closing the link is left to whoever watches
            ' GetLinkState.
            If blnMainClosing Then
                RoutingLog("Aborting telnet sending session because RMS Relay is being closed", False)
                enmState = ELinkStates.LinkFailed
            End If
        Else
            ' Avoid incomplete state until waiting for an incoming connect
            Exit Sub
        End If

    End Sub

    Private Sub OneSecondEvent()

        If blnFinishedInitialization Then
            ' Starting from 60, the 60th call reaches 0. That call does the immediate disconnect,
            ' marks LinkFailed and stops the checks for this tick.
            If intConnectTimer > 0 Then
                intConnectTimer -= 1
                If intConnectTimer <= 0 Then
                    intConnectTimer = 0
                    queTelnetDisplay.Enqueue("*** Telnet connection timeout")
                    RoutingLog("Telnet connection timeout", False)
                    DisconnectImmediate()
                    enmState = ELinkStates.LinkFailed
                    Exit Sub
                End If
            ElseIf blnPendingDisconnect And Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then
                ' Example of hangup where the generic "busy" message is displayed and the pending disconnect needs a timeout.
                RoutingLog("Telnet timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                DisconnectImmediate()
                ' Blocks the polling thread for half a second before the final state is chosen.
                Thread.Sleep(500)
                If blnNormalDisconnect Then ' A normal disconnect takes precedence.  
                    If Not IsNothing(objTelnetConnection) Then
                        enmConnectionResult = objTelnetConnection.SuccessfulConnection
                    End If
                    enmState = ELinkStates.Disconnected
                Else
                    enmState = ELinkStates.LinkFailed
                End If
            End If
        End If


    End Sub

    Function SuccessfulConnection() As HFSession.ConnectionResult
        ' Returns ConnectFail until Disconnect or the pending-disconnect timeout stores another
        ' result.
        SuccessfulConnection = enmConnectionResult
    End Function

    ''' <summary>
    ''' Stops the timer before Connect so that a long blocking connect does not trigger a second
    ''' attempt.
    ''' </summary>
    Private Sub Start() Handles tmrStart.Elapsed
        Try
            tmrStart.Stop()
        Catch
        End Try
        Connect()

    End Sub


End Class
