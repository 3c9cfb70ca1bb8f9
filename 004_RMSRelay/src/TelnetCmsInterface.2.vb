' Links a relay session to the CMS over a plain or SSL TCP connection and passes the traffic
' through an HFConnection protocol object. Connect opens the server connection and creates the
' HFConnection. Received bytes come from the IPWorks OnDataIn event (plain) or a dedicated reader
' thread (SSL), go onto one synchronized queue, and are drained every 100 ms by the input timer
' into HFConnection.ChannelInput. Outgoing data goes through DataToSend to whichever transport is
' active. The connect timeout and disconnect-wait checks run only when Poll is called, and
' enmState reports the outcome through GetLinkState.
Imports System.Timers
Imports System.Threading
Imports System.ComponentModel
Imports nsoftware.IPWorks
Imports System.Text
Imports RMS_Relay.Globals

Public Class TelnetCmsInterface

    ''' <summary>
    ''' Seconds left before a connection attempt times out: Connect sets it to 60, success clears
    ''' it, and OneSecondEvent counts it down by one.
    ''' </summary>
    Dim intConnectTimer As Integer
    ''' <summary>
    ''' Reset to zero whenever data is sent or received.
    ''' </summary>
    Dim intActivityTimer As Integer
    ''' <summary>
    ''' Bytes handed to the plain-TCP port since the last successful connect; the SSL path does not
    ''' add to it.
    ''' </summary>
    Dim intBytesSentCount As Integer
    Dim intPeakBPM As Integer

    Dim intTotalSessionBytes As Integer
    Dim intTotalMessagesSent As Integer = 0
    Dim intTotalMessagesReceived As Integer = 0

    Dim strLastCallsign As String = ""

    ''' <summary>
    ''' Reset by Connect; when a pending disconnect times out, OneSecondEvent uses it to choose
    ''' Disconnected over LinkFailed.
    ''' </summary>
    Dim blnNormalDisconnect As Boolean
    Dim blnDisconnectProcessed As Boolean

    ''' <summary>
    ''' Together with dttStartDisconnect, this arms the 12-second disconnect-acknowledgement timeout
    ''' in OneSecondEvent.
    ''' </summary>
    Dim blnPendingDisconnect As Boolean
    Dim blnFinishedInitialization As Boolean = False

    Dim objTelnetCmsSession As TelnetCmsSession
    ''' <summary>
    ''' Created anew by each Connect; every received chunk is passed to it, and Disconnect reads its
    ''' totals and result before closing it.
    ''' </summary>
    Dim objTelnetConnection As HFConnection
    ''' <summary>
    ''' Declared WithEvents so that assigning the plain-TCP port here attaches OnDataIn; it stays
    ''' Nothing on the SSL path.
    ''' </summary>
    Dim WithEvents objIPPortData As Ipport

    ''' <summary>
    ''' With AutoReset and a 1 ms interval, Start must stop it before connecting.
    ''' </summary>
    Dim WithEvents tmrStart As System.Timers.Timer
    ''' <summary>
    ''' Filled by the IPWorks event or the SSL reader thread and emptied on the input-timer thread,
    ''' hence the synchronized wrapper; each item is one byte-array chunk.
    ''' </summary>
    Dim queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))

    ''' <summary>
    ''' One-shot timer that OnInputTimer re-arms after each drain, so drains never overlap.
    ''' </summary>
    Dim tmrInput As System.Timers.Timer
    Dim objCMSconnection As WinlinkInterop.Enumerations.CMSconnection

    ''' <summary>
    ''' Connect starts a reader only while this is Nothing; the reader clears it when it exits.
    ''' </summary>
    Public thrReadTcpClient As Thread = Nothing

    Dim dttStartDisconnect As Date
    ''' <summary>
    ''' Connect resets it to ConnectFail; it changes only when Disconnect copies a result from the
    ''' HFConnection.
    ''' </summary>
    Dim enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail
    Dim enmState As ELinkStates = ELinkStates.Undefined

    ''' <summary>
    ''' Leaves the link Initialized without connecting; only the input timer is enabled here.
    ''' </summary>
    Public Sub New(ByVal objCmsParent As TelnetCmsSession)
        objTelnetCmsSession = objCmsParent
        enmState = ELinkStates.Initialized

        blnFinishedInitialization = False
        tmrStart = New System.Timers.Timer                      'do a Start() almost immediately after instantiation
        tmrStart.AutoReset = True
        tmrStart.Interval = 1
        tmrInput = New System.Timers.Timer                      'used to set-up tmrInput
        AddHandler tmrInput.Elapsed, AddressOf OnInputTimer
        tmrInput.AutoReset = False
        tmrInput.Interval = 100
        tmrInput.Enabled = True
        blnFinishedInitialization = True

    End Sub

    ''' <summary>
    ''' The argument is ignored; the site callsign is always stored and returned, and Connect gives
    ''' it to the HFConnection as our callsign.
    ''' </summary>
    Public Function SetStationCallsign(blnBase As Boolean) As String
        strLastCallsign = Globals.strSiteCallsign
        Return strLastCallsign
    End Function

    Public Function TotalMessagesSent() As Integer
        Return intTotalMessagesSent
    End Function

    Public Function TotalMessagesReceived() As Integer
        Return intTotalMessagesReceived
    End Function

    Public Function GetLinkState() As ELinkStates
        Return enmState
    End Function

    ''' <summary>
    ''' On a link that is not connected, resources are closed but the state is left alone; only a
    ''' connected link is marked LinkFailed.
    ''' </summary>
    Public Sub Abort()
        'Aborts all channel link activity

        If enmState <> ELinkStates.Connected Then
            Close()
            Exit Sub
        End If

        Globals.RoutingLog("Sending abort command to TelnetCmsInterface.  New state = LinkFailed", False)

        Close()
        enmState = ELinkStates.LinkFailed

    End Sub

    Public Function Close() As Boolean

        'Closes channel to free all resources

        Static blnClosing As Boolean
        If blnClosing Then Return True
        blnClosing = True

        ' DisconnectImmediate clears objCMSconnection, so the close below is skipped after a
        ' connected close; Close never changes enmState.
        If enmState = ELinkStates.Connected Then
            DisconnectImmediate()
        End If

        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
        End If
        blnClosing = False
        Return True

    End Function

    Public Function Connect() As Boolean

        'Connect to the CMS.

        Globals.queTelnetDisplay.Enqueue("*** Telnet connecting to CMS")
        Globals.RoutingLog("Telnet connecting to CMS", False)
        objTelnetCmsSession.UpdateSessionDisplay()
        Application.DoEvents()

        blnNormalDisconnect = False
        blnDisconnectProcessed = False

        ' Every attempt starts as a failure, so SuccessfulConnection reports ConnectFail unless a
        ' later Disconnect records success.
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        intActivityTimer = 0
        intConnectTimer = 60
        enmState = ELinkStates.Connecting

        objTelnetConnection = New HFConnection(Me, False)

        SetStationCallsign(False)                               'use site callsign, not standinCallsign
        objTelnetConnection.SetOurCallsign(strLastCallsign)
        objTelnetConnection.SetCallsign("CMS")

        ' A Nothing result means the server was not reached; otherwise blnSSL picks the
        ' reader-thread path or the IPWorks event path.
        objCMSconnection = Globals.objWL2KInterop.ConnectToServer("", 8773, True, 20)

        If objCMSconnection Is Nothing Then
            Globals.queTelnetDisplay.Enqueue("")
            Globals.queTelnetDisplay.Enqueue("*** Unable to connect to CMS")
            Globals.objMessageTrace.AddEntry("", "TelnetCmsSendFail", "Unable to connect to CMS", "", "", "", "", "", 0, 0)
            objTelnetCmsSession.UpdateSessionDisplay()
            Globals.RoutingLog("Telnet unable to connect to CMS", False)
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
            enmState = ELinkStates.LinkFailed
            Return False
        End If

        enmState = ELinkStates.Connected
        ' Clearing the connect timer moves OneSecondEvent from the connect timeout to the
        ' disconnect-wait check.
        intConnectTimer = 0
        intActivityTimer = 0
        intBytesSentCount = 0

        If objCMSconnection.blnSSL Then
            Globals.RoutingLog("Telnet successfully connected to CMS-SSL", False)
            Globals.EventLog("", "TelnetSendConnect", "Connect to CMS-SSL", "", "", "", "", "", 0, 0)
            Globals.queTelnetDisplay.Enqueue("*** Successfully connected to CMS-SSL")
            If thrReadTcpClient Is Nothing Then
                thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                thrReadTcpClient.Start()
            End If
        Else
            Globals.RoutingLog("Telnet successfully connected to CMS", False)
            Globals.EventLog("", "TelnetSendConnect", "Connect to CMS", "", "", "", "", "", 0, 0)
            Globals.queTelnetDisplay.Enqueue("*** Successfully connected to CMS")
            objIPPortData = objCMSconnection.objIPPort                'allows automatic event delegate define by "Handles" keyword to function on our object communications pool
            ' Lets the port accept incoming data so that OnDataIn delivers it.
            objIPPortData.AcceptData = True
        End If

        objTelnetCmsSession.UpdateSessionDisplay()
        Return True

    End Function

    Private Sub StopTcpClientRead()
        Globals.KillThread(thrReadTcpClient)
    End Sub

    ''' <summary>
    ''' The 2048-byte buffer is reused for every read, so each chunk is copied into a right-sized
    ''' array before queueing; a 300-byte read queues a 300-element array.
    ''' </summary>
    Private Sub TcpClientRead()
        'Reads data from an SSL connection until either error or disconnect
        Dim bytReadBuffer(2047) As Byte
        While objCMSconnection IsNot Nothing AndAlso objCMSconnection.objTcpClient IsNot Nothing
            Dim bytData() As Byte
            Dim intDataLen As Integer
            Try
                intDataLen = objCMSconnection.objSSL.Read(bytReadBuffer, 0, bytReadBuffer.Length)
            Catch ex As Exception
                Exit While
            End Try
            ' An exception or a read of zero bytes ends the loop, as does clearing
            ' objCMSconnection or its TcpClient.
            If intDataLen <= 0 Then Exit While
            ReDim bytData(intDataLen - 1)
            Array.Copy(bytReadBuffer, bytData, intDataLen)
            queDataInput.Enqueue(bytData)
            intActivityTimer = 0
        End While
        ' Cleared before Disconnect, so the thread-kill inside DisconnectImmediate is handed
        ' Nothing rather than this running thread, and a later Connect can start a new reader.
        thrReadTcpClient = Nothing
        Disconnect()
    End Sub

    Public Sub DataToSend(ByVal strData As String)
        DataToSend(Globals.GetBytes(strData))
    End Sub

    ''' <summary>
    ''' SSL takes priority; otherwise the plain port must exist and be connected, or the data is
    ''' dropped with an exception log. Empty arrays send nothing.
    ''' </summary>
    Public Sub DataToSend(ByVal bytData() As Byte)

        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            DataToSendSSL(bytData)
            Exit Sub
        End If

        If objIPPortData Is Nothing OrElse objIPPortData.Connected = False Then
            Globals.Exception("[TelnetCmsInterface.DataToSend] - Telnet connection is closed", False)
            Exit Sub
        End If

        intActivityTimer = 0
        Try
            If bytData.Length > 0 Then
                ' Assigning DataToSendB transmits the bytes through the IPWorks port.
                objIPPortData.DataToSendB() = bytData
                If Globals.blnSuppressEcho = False Then Globals.UserSessionLog("Out: " & Globals.GetString(bytData, 0, -1))
                intBytesSentCount += bytData.Length
            End If
        Catch
            Globals.Exception("[TelnetCmsInterface.DataToSend] - " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reached only from DataToSend once objCMSconnection is known to be set and SSL.
    ''' </summary>
    Private Sub DataToSendSSL(ByVal bytOutput() As Byte)
        Globals.IoTrace("Out to CMS", bytOutput)
        objCMSconnection.objSSL.Write(bytOutput)
    End Sub


    ''' <summary>
    ''' The HFConnection's result decides between Disconnected, with message totals copied, and
    ''' LinkFailed; when no HFConnection exists, the last stored result is used. DisconnectImmediate
    ''' then tears down the transports.
    ''' </summary>
    Public Sub Disconnect()

        If Information.IsNothing(objTelnetConnection) = False Then enmConnectionResult = objTelnetConnection.SuccessfulConnection()

        If enmConnectionResult = HFSession.ConnectionResult.ConnectSuccess Then
            If objTelnetConnection IsNot Nothing Then
                intTotalMessagesSent = objTelnetConnection.TotalMessagesSent()
                intTotalMessagesReceived = objTelnetConnection.TotalMessagesReceived()
            End If
            enmState = ELinkStates.Disconnected
        Else
            enmState = ELinkStates.LinkFailed
        End If
        ' Closing it here leaves nothing for the matching block in DisconnectImmediate to do.
        If objTelnetConnection IsNot Nothing Then
            objTelnetConnection.CancelDisconnectTimer()
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
        End If
        DisconnectImmediate()

    End Sub

    ''' <summary>
    ''' Stops the reader thread before closing the SSL connection, and releases the plain port only
    ''' if it is still connected. It never sets enmState; callers do.
    ''' </summary>
    Private Sub DisconnectImmediate()
        Globals.RoutingLog("Telnet disconnecting from CMS", False)
        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
        End If
        If objIPPortData IsNot Nothing AndAlso objIPPortData.Connected Then
            objIPPortData.Disconnect()
            objIPPortData.Dispose()
            objIPPortData = Nothing
        End If
        objCMSconnection = Nothing
        If objTelnetConnection IsNot Nothing Then
            objTelnetConnection.CancelDisconnectTimer()
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the IPWorks event thread and only queues the bytes, so protocol handling happens on
    ''' the input-timer thread.
    ''' </summary>
    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn

        'Called when data is received over the TCP connection (the ipport object says that it can accept

        queDataInput.Enqueue(e.TextB)
        intActivityTimer = 0

    End Sub

    Private Sub OnInputTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)

        'Called when our input timer pops to process data queued from the connection

        tmrInput.Stop()
        ' If a chunk throws, the loop stops and the exception is logged; that chunk is not
        ' retried, and the remaining chunks wait for the next tick.
        Try
            Do While queDataInput.Count > 0
                ProcessReceivedData(queDataInput.Dequeue())
            Loop
        Catch ex As Exception
            Globals.Exception("[TelnetCmsInterface.OnInputTimer] - " & ex.Message, False)
        Finally
            tmrInput.Start()
        End Try

    End Sub

    ''' <summary>
    ''' Without an HFConnection, the chunk is logged and discarded.
    ''' </summary>
    Private Sub ProcessReceivedData(ByVal bytData() As Byte)

        If objTelnetConnection IsNot Nothing Then
            objTelnetConnection.ChannelInput(bytData)
            If blnSuppressEcho = False Then Globals.UserSessionLog("In:  " & GetString(bytData, 0, -1))
        Else
            Globals.UserSessionLog("[ProcessReceivedData] -- objTelnetConnection is null")
        End If

    End Sub

    ''' <summary>
    ''' Calls 5 and 10 run HalfSecondEvent; call 10 also runs OneSecondEvent and resets the count,
    ''' so every ten calls give two half-second events and one one-second event.
    ''' </summary>
    Public Sub Poll()
        Static intPollCount As Integer
        intPollCount += 1
        If intPollCount Mod 5 = 0 Then HalfSecondEvent()
        If intPollCount >= 10 Then
            intPollCount = 0
            OneSecondEvent()
        End If
    End Sub

    Private Sub HalfSecondEvent()
        If blnFinishedInitialization = False Then Exit Sub
        ' Only the state changes here; no connection is closed.
        If blnMainClosing Then
            Globals.RoutingLog("Aborting telnet sending session because RMS Relay is being closed", False)
            enmState = ELinkStates.LinkFailed
            Exit Sub
        End If
    End Sub
    Private Sub OneSecondEvent()

        'Called every second and used to check for link timeout

        If blnFinishedInitialization = False Then Exit Sub

        ' Positive only while an attempt started by Connect has not yet succeeded; after 60
        ' one-second events the attempt is torn down and marked LinkFailed.
        If intConnectTimer > 0 Then
            intConnectTimer -= 1
            If intConnectTimer <= 0 Then
                intConnectTimer = 0
                Globals.queTelnetDisplay.Enqueue("*** Telnet connection timeout")
                Globals.RoutingLog("Telnet connection timeout", False)
                DisconnectImmediate()
                enmState = ELinkStates.LinkFailed
                Exit Sub
            End If
        Else
            ' Fires once more than 12 seconds have passed since dttStartDisconnect while a
            ' disconnect is pending; the final state follows blnNormalDisconnect.
            If blnPendingDisconnect And Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then
                Globals.RoutingLog("Telnet timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                DisconnectImmediate()
                Thread.Sleep(500)
                If blnNormalDisconnect Then
                    If Information.IsNothing(objTelnetConnection) = False Then enmConnectionResult = objTelnetConnection.SuccessfulConnection()
                    enmState = ELinkStates.Disconnected
                Else
                    enmState = ELinkStates.LinkFailed
                End If
            End If

        End If

    End Sub

    Public Function SuccessfulConnection() As HFSession.ConnectionResult
        Return enmConnectionResult
    End Function
    ''' <summary>
    ''' Stopping first matters, because AutoReset would otherwise raise Elapsed again every
    ''' millisecond while Connect runs.
    ''' </summary>
    Private Sub Start() Handles tmrStart.Elapsed
        tmrStart.Stop()
        Connect()
    End Sub

End Class
