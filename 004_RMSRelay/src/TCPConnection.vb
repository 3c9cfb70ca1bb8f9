Option Compare Text

Imports System.Threading

''' <summary>
''' Parses the first block a caller sends as a callsign line and decides, from its suffixes and the
''' station's operating mode, whether a LocalConnection serves the session or a TCPOutbound link
''' forwards it. Input arrives through DataInFromUser into a synchronized queue, which a 100 ms poll
''' timer drains into ProcessReceivedData. Output goes through Send or SendDataToUser into a second
''' queue, and a 100 ms send timer writes it to the daemon one block per tick once ReadyToSend has
''' been called. DisconnectFromUser sets blnDisconnecting, which stops new input and output ahead of
''' a delayed socket disconnect. Close tears down the timers and both child connections.
''' </summary>
Public Class TCPConnection
    ''' <summary>
    ''' Key used to find this socket in objTCPInbound.tcpIpdaemon.Connections, and passed to the
    ''' daemon's Send and Disconnect.
    ''' </summary>
    Public strConnectionId As String
    Private strRemoteHost As String
    Public ReadOnly Property RemoteHost() As String
        Get
            Return strRemoteHost
        End Get
    End Property
    ''' <summary>
    ''' Empty until the first block arrives; after parsing it holds the base callsign with the -X,
    ''' -R, -L and -T suffixes removed.
    ''' </summary>
    Public strCallsign As String = ""
    ''' <summary>
    ''' Second space-separated field of the first line, if any; it follows the callsign whenever the
    ''' callsign is reported to the CMS.
    ''' </summary>
    Public strRMSCallsign As String = ""
    ''' <summary>
    ''' True sends input to objLocalConnection and False sends it to objTCPOutbound; it is worked
    ''' out again from the first block.
    ''' </summary>
    Private blnLocal As Boolean = False
    Private blnLocalUserHold As Boolean = False
    Private blnRelayForwarding As Boolean = False
    Private blnHFcall As Boolean = False
    ''' <summary>
    ''' Starts False, so OnSendTimer holds every queued block, including the constructor's prompt,
    ''' until ReadyToSend is called.
    ''' </summary>
    Private blnReadyToSend As Boolean
    ''' <summary>
    ''' Set before the line is checked, so a rejected or short callsign line is never parsed a
    ''' second time.
    ''' </summary>
    Private blnCallsign As Boolean = False
    Private blnRadioNetworkRequest As Boolean = False
    Private blnRadioOnlyRequest As Boolean = False
    Private blnClientConnection As Boolean = True
    Private blnDisconnecting As Boolean = False
    ''' <summary>
    ''' Set by GetCallsignForCMS when it is asked before the callsign is known; ProcessReceivedData
    ''' then pushes the callsign to the outbound link itself.
    ''' </summary>
    Private blnCMSWaitingForCallsign As Boolean = False
    ''' <summary>
    ''' 0 or 1, taken with Interlocked so that only one thread drains queDataInput at a time.
    ''' </summary>
    Private intInputBusy As Integer = 0
    Public dttStart As Date
    Public dttLastIO As Date
    Private queBlocksToSend As Queue
    Private objTCPInbound As TCPInbound
    Private objTCPOutbound As TCPOutbound
    Private objLocalConnection As LocalConnection
    ''' <summary>
    ''' Initial capacity 32000 entries with growth factor 2; each entry is one byte array exactly as
    ''' it was delivered.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2)) 'Synchronized FIFO queue 

    Private tmrDisconnect As Timers.Timer
    Private tmrSend As Timers.Timer
    Private tmrPoll As Timers.Timer

    ''' <summary>
    ''' The initial blnLocal is only provisional, because ProcessReceivedData resets it. The prompt
    ''' is queued before the timers exist and leaves only after ReadyToSend.
    ''' </summary>
    Public Sub New(ByVal objParent As TCPInbound, ByVal strNewConnectionId As String, ByVal strNewRemoteHost As String)

        objTCPInbound = objParent
        strConnectionId = strNewConnectionId
        strRemoteHost = strNewRemoteHost

        If Not UploadThroughInternet() Then
            blnLocal = True
        Else
            blnLocal = False
        End If

        dttStart = Now
        dttLastIO = Now
        intTotalConnectionCount += 1

        queBlocksToSend = Queue.Synchronized(New Queue)

        Me.Send("Callsign :", True, True)

        tmrSend = New Timers.Timer()
        AddHandler tmrSend.Elapsed, New Timers.ElapsedEventHandler(AddressOf OnSendTimer)
        ' Without AutoReset each handler re-arms its own timer at the end, so ticks never overlap;
        ' a slow send delays the next tick instead of stacking them.
        tmrSend.AutoReset = False
        tmrSend.Interval = 100
        tmrSend.Enabled = True

        tmrPoll = New Timers.Timer()
        AddHandler tmrPoll.Elapsed, New Timers.ElapsedEventHandler(AddressOf OnInputTimer)
        tmrPoll.AutoReset = False
        tmrPoll.Interval = 100
        tmrPoll.Enabled = True

    End Sub

    ''' <summary>
    ''' Stops the timers first so no handler re-arms or touches the child objects while they close.
    ''' Exceptions from the children are swallowed so teardown always finishes and both references
    ''' are cleared.
    ''' </summary>
    Public Sub Close(ByVal strCloseCaller As String)

        CloseTimer(tmrDisconnect, New Timers.ElapsedEventHandler(AddressOf OnDisconnectTimer))
        CloseTimer(tmrSend, New Timers.ElapsedEventHandler(AddressOf OnSendTimer))
        CloseTimer(tmrPoll, New Timers.ElapsedEventHandler(AddressOf OnInputTimer))

        If queBlocksToSend IsNot Nothing Then
            queBlocksToSend.Clear()
        End If

        Try
            If objLocalConnection IsNot Nothing Then
                objLocalConnection.Close(strCloseCaller)
            End If
        Catch ex As Exception
            'Nothing to do
        End Try

        Try
            If objTCPOutbound IsNot Nothing Then
                objTCPOutbound.Close()
            End If

        Catch ex As Exception
            'Nothing to do
        End Try

        objLocalConnection = Nothing
        objTCPOutbound = Nothing

    End Sub

    ''' <summary>
    ''' ByRef sets the caller's field itself to Nothing, and the handlers compare that field with
    ''' their local copy, so a closed timer is never restarted. Each step has its own Try so one
    ''' failure cannot skip disposal.
    ''' </summary>
    Private Sub CloseTimer(ByRef objTimer As Timers.Timer, ByVal objHandler As Timers.ElapsedEventHandler)
        If objTimer IsNot Nothing Then
            Try
                objTimer.Stop()
            Catch
            End Try
            Try
                RemoveHandler objTimer.Elapsed, objHandler
            Catch
            End Try
            Try
                objTimer.Dispose()
            Catch
            End Try
            objTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only queues the data; the poll timer thread processes it later, in arrival order.
    ''' </summary>
    Public Sub DataInFromUser(ByVal bytData() As Byte)
        queDataInput.Enqueue(bytData)
    End Sub

    ''' <summary>
    ''' Stops the timer while draining, and the 0 to 1 exchange keeps a second thread out. The timer
    ''' restarts only if tmrPoll still refers to the same object, so a timer closed or replaced
    ''' meanwhile stays off.
    ''' </summary>
    Private Sub OnInputTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim timerRefLocal = tmrPoll
        If timerRefLocal Is Nothing Then Exit Sub

        Try
            timerRefLocal.Stop()
        Catch ex As ObjectDisposedException
            Return
        End Try

        If Interlocked.CompareExchange(intInputBusy, 1, 0) = 0 Then
            Try
                Do While queDataInput.Count > 0
                    ProcessReceivedData(CType(queDataInput.Dequeue, Byte()))
                Loop
            Finally
                Interlocked.Exchange(intInputBusy, 0)
            End Try
        End If
        If tmrPoll Is timerRefLocal Then
            Try
                timerRefLocal.Start()
            Catch ex As ObjectDisposedException
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The first block is used for callsign parsing and routing, and then every block, including
    ''' that first one, goes to the chosen channel. strIPaction is saved and restored around the
    ''' work.
    ''' </summary>
    Private Sub ProcessReceivedData(ByVal bytData() As Byte)

        Dim strRemoteCallsign As String = ""
        Dim strLogMessage As String

        Dim blnHoldLocally As Boolean = False
        Dim blnSendCallsignToCMS As Boolean = False

        ' After DisconnectFromUser, all input is dropped.
        If Not blnDisconnecting Then
            Dim strActionSave As String
            strActionSave = strIPaction
            strIPaction = "DataInFromUser.  Length = " & bytData.Length
            IoTrace("In from user", bytData)

            If Not blnCallsign Then
                blnSendCallsignToCMS = True
                strIPaction = "DataInFromUser -- Start check for callsign"
                blnCallsign = True 'Check the first network input data for the callsign

                ' Takes the whole first block as text, upper-cased and trimmed.
                strCallsign = GetString(bytData, 0, -1).ToUpper.Trim
                strIPaction = "DataInFromUser -- Check for callsign: " & strCallsign

                ' Resets the routing flags to a plain CMS client before the suffix rules adjust
                ' them.
                blnRadioNetworkRequest = False
                blnRadioOnlyRequest = False
                blnClientConnection = True

                blnLocal = False
                blnLocalUserHold = False
                blnHFcall = False

                objUsageStats.CountConnection()

                Dim strCallsignFields() As String
                ' For example, "ABCDEFG-R XYZ" gives strCallsign "ABCDEFG-R" and strRMSCallsign
                ' "XYZ".
                strCallsignFields = strCallsign.Split(" ")
                strCallsign = strCallsignFields(0)
                ' Only the first field is measured, before suffixes are removed. The disconnect it
                ' schedules sets blnDisconnecting, so later blocks are dropped.
                If strCallsign.Length > 30 Then
                    Dim strRejectReason As String = "Initial callsign field exceeds 30 characters"
                    Dim strLogMsg As String = "Remote=Unknown, Client=Unknown, State=InitialCallsign, Reason=" & strRejectReason & ", ReceivedLength=" & strCallsign.Length.ToString
                    RoutingLog("Incoming connection rejected. RemoteHost=" & strRemoteHost & ", " & strLogMsg, True)
                    DisconnectFromUser()
                    ReportEvent("IncomingRejected", "", "", "", "", strLogMsg, "", "", "", "")
                    Exit Sub
                End If

                If strCallsignFields.Count > 1 Then
                    strRMSCallsign = strCallsignFields(1)
                End If

                ' A callsign of 3 characters or fewer skips every routing rule. blnLocal stays
                ' False, so the session goes to StartRemoteConnection with an empty
                ' strRemoteCallsign in the logs.
                If strCallsign.Length > 3 Then
                    If strCallsign.StartsWith(".") Then
                        strCallsign = strCallsign.Substring(1)
                    End If

                    strRemoteCallsign = strCallsign

                    'Determine HF configuration from callsign  
                    Dim intXHposition As Integer
                    ' "-X" marks an HF call. The callsign is cut there, dropping anything after
                    ' it, and "-X" is also removed from bytData, so the chosen channel receives
                    ' the first line without it.
                    intXHposition = strCallsign.IndexOf("-X")
                    If intXHposition <> -1 Then
                        blnHFcall = True
                        strCallsign = strCallsign.Substring(0, intXHposition)
                        strRemoteCallsign = strRemoteCallsign.Replace("-X", "")
                        bytData = GetBytes(GetString(bytData, 0, -1).Replace("-X", ""))
                    End If

                    ' An 8-character callsign with no dash treats a final R, T or L as a suffix,
                    ' so "ABCDEFGR" becomes "ABCDEFG-R" and the checks below see it.
                    If strCallsign.Length = 8 And Not strCallsign.Contains("-") Then
                        Dim cLastChar As String = strCallsign(7)
                        Select Case cLastChar
                            Case "R", "T", "L"
                                strCallsign = strCallsign.Substring(0, 7) & "-" & cLastChar
                        End Select
                    End If

                    Dim intDashPosition As Integer
                    ' In PostOffice or LocalStore mode a "-R" caller is held locally. Otherwise it
                    ' is an HF non-client session, and on a radio network node it is relayed
                    ' locally; this is the only place blnRelayForwarding is set.
                    intDashPosition = strCallsign.IndexOf("-R")
                    If intDashPosition <> -1 Then 'Posible RMS relay extended callsign...but could also be an single ssid of "R" instead of 0 for RMS Express
                        strCallsign = strCallsign.Substring(0, intDashPosition)
                        If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
                            blnHFcall = False
                            blnRadioNetworkRequest = False
                            blnRadioOnlyRequest = False
                            blnClientConnection = False
                            blnLocal = True
                            blnLocalUserHold = True
                        Else
                            blnHFcall = True
                            blnClientConnection = False
                            If RadioNetworkNode() Then
                                blnRadioNetworkRequest = True
                                blnLocal = True
                                blnLocalUserHold = False
                                blnRelayForwarding = True
                            End If
                        End If
                    End If

                    ' A "-L" suffix or HoldUserLocally forces local holding and overrides whatever
                    ' the "-R" rule set.
                    intDashPosition = strCallsign.IndexOf("-L")
                    If intDashPosition <> -1 Then 'local queing request.  Used to prevent an infinite forwarding loop
                        blnHoldLocally = True
                        strCallsign = strCallsign.Substring(0, intDashPosition)
                    ElseIf HoldUserLocally(strCallsign) Then
                        blnHoldLocally = True    'Local
                    End If
                    If blnHoldLocally Then
                        blnHFcall = False
                        blnRadioNetworkRequest = False
                        blnRadioOnlyRequest = False
                        blnClientConnection = False
                        blnLocal = True
                        blnLocalUserHold = True
                    End If

                    ' "-T" gives local unheld handling in PostOffice or LocalStore mode. Otherwise
                    ' it forces HF, and on a radio network node it forces a radio-only client
                    ' session.
                    intDashPosition = strCallsign.IndexOf("-T")
                    If intDashPosition <> -1 Then 'Telnet or packet client request
                        If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
                            strCallsign = strCallsign.Substring(0, intDashPosition)
                            blnHFcall = False
                            blnRadioNetworkRequest = False
                            blnRadioOnlyRequest = False
                            blnClientConnection = False
                            blnLocal = True
                            blnLocalUserHold = False
                        Else
                            'Force client radio connection
                            strCallsign = strCallsign.Substring(0, intDashPosition)
                            blnHFcall = True
                            If RadioNetworkNode() Then
                                blnRadioNetworkRequest = True
                                blnRadioOnlyRequest = True
                                blnClientConnection = True
                                blnLocal = True
                                blnLocalUserHold = False
                            End If
                        End If
                    End If

                    ' A radio network node that cannot reach the CMS turns every session into a
                    ' radio-only client, overriding all earlier rules.
                    If RadioNetworkNode() And Not CanSendToCMS() Then
                        blnRadioNetworkRequest = True
                        blnRadioOnlyRequest = True
                        blnClientConnection = True
                        blnLocal = True
                        blnLocalUserHold = False
                    End If

                    ' Without internet upload the session is always local, though the other flags
                    ' keep their values.
                    If Not UploadThroughInternet() Then
                        blnLocal = True
                    End If

                    ' Only plain client sessions are auto-added. A True result from
                    ' UpdateLocalUser together with blnHoldLocalUserMail holds the user's mail
                    ' locally.
                    If blnAutoAddLocalUsers And Not blnRadioNetworkRequest And Not blnRadioOnlyRequest And Not blnHFcall And blnClientConnection Then
                        If objLocalDatabase.UpdateLocalUser(strCallsign, True) Then
                            If blnHoldLocalUserMail Then
                                blnLocal = True
                                blnLocalUserHold = True
                            End If
                        End If
                    End If

                    ' These are shared counters, updated from many connections' timer threads.
                    If blnRadioNetworkRequest Then
                        Threading.Interlocked.Increment(intRadioForwardingConnectionCount)
                    Else
                        Threading.Interlocked.Increment(intCMSConnectionCount)
                    End If


                    ' Uses the callsign after suffix removal, so "ABC-R" is cut to "ABC" and gives
                    ' no display entry.
                    If strCallsign.Length > 3 Then
                        queUpdateConnectionsDisplay.Enqueue(strConnectionId & "|" & strCallsign)
                    End If
                End If

                Dim strHFflag As String = "Packet or telnet"
                If blnHFcall Then strHFflag = "HF"
                RoutingLog("---  Received connection from " & strRemoteCallsign & "  ---", False)
                If blnClientConnection Then
                    strLogMessage = strHFflag & " client connection from " & strRemoteCallsign & ", RadioNetworkRequest = " & blnRadioNetworkRequest.ToString & ", RadioOnlyRequest = " & blnRadioOnlyRequest.ToString & ", Local = " & blnLocal.ToString & ", RadioNetworkNode = " & RadioNetworkNode.ToString & ", ID = " & strConnectionId
                    RoutingLog(strLogMessage, False)
                    EventLog("", "HFconnection", strLogMessage, "", "", "", "", "", 0, 0)
                Else
                    strLogMessage = strHFflag & " RMS connection from " & strRemoteCallsign & ", RadioNetworkRequest = " & blnRadioNetworkRequest.ToString & ", RadioOnlyRequest = " & blnRadioOnlyRequest.ToString & ", Local = " & blnLocal.ToString & ", RadioNetworkNode = " & RadioNetworkNode.ToString & ", ID = " & strConnectionId
                    RoutingLog(strLogMessage, False)
                    EventLog("", "NonHFconnection", strLogMessage, "", "", "", "", "", 0, 0)
                End If

                ' If no LocalConnection can be created, the method exits, so this block and,
                ' because blnCallsign is already set, every later block does nothing.
                If blnLocal Then
                    objUsageStats.CountConnectionRadio()
                    Me.StartLocalConnection()
                    If objLocalConnection Is Nothing Then
                        Exception("[TCPConnection.DataInFromUser] Unable to start local connection", False)
                        Exit Sub
                    End If
                Else
                    objUsageStats.CountConnectionCMS()
                    RoutingLog("Starting connection to CMS for " & strRemoteCallsign, False)
                    StartRemoteConnection()
                End If
            End If

            ' Runs for every block, including the callsign block just parsed.
            If blnLocal Then
                If objLocalConnection Is Nothing Then Exit Sub 'The connection has been moved, so don't try to process any incoming data
                strIPaction = "DataInFromUser -- call ChannelInput.  Length = " & bytData.Length
                objLocalConnection.ChannelInput(bytData)
            Else
                strIPaction = "DataInFromUser -- call Send.  Length = " & bytData.Length

                If objTCPOutbound IsNot Nothing Then
                    ' The first block is never forwarded raw to the CMS. The callsign is sent here
                    ' only if GetCallsignForCMS was already asked and returned empty; otherwise it
                    ' answers later calls itself. If objTCPOutbound is Nothing, the data is
                    ' dropped.
                    If blnSendCallsignToCMS Then
                        blnSendCallsignToCMS = False
                        If blnCMSWaitingForCallsign Then
                            blnCMSWaitingForCallsign = False
                            If strRMSCallsign <> "" Then
                                objTCPOutbound.Send(StringToByteArray(strCallsign & " " & strRMSCallsign))
                            Else
                                objTCPOutbound.Send(StringToByteArray(strCallsign))
                            End If
                        End If
                    Else
                        objTCPOutbound.Send(bytData)
                    End If
                End If

            End If
            strIPaction = strActionSave
            dttLastIO = Now
        End If
    End Sub

    ''' <summary>
    ''' Until this is called, OnSendTimer leaves queued output unsent.
    ''' </summary>
    Public Sub ReadyToSend()
        blnReadyToSend = True
    End Sub

    ''' <summary>
    ''' Adds a CR by default and logs errors instead of raising them.
    ''' </summary>
    Public Sub Send(ByVal strOutput As String, Optional ByVal blnLog As Boolean = False, Optional ByVal blnCR As Boolean = True)
        Try
            If blnCR Then
                SendDataToUser(GetBytes(strOutput & vbCr))
            Else
                SendDataToUser(GetBytes(strOutput))
            End If

            dttLastIO = Now
        Catch
            Exception("[TCPConnection.Send (String)] " & Err.Description, False)
        End Try
    End Sub

    ''' <summary>
    ''' Splits output into blocks of at most 2000 bytes. With one block per 100 ms tick, output tops
    ''' out near 20,000 bytes per second.
    ''' </summary>
    Public Sub SendDataToUser(ByVal bytOutput() As Byte)
        If Not blnDisconnecting Then
            Dim intX As Integer
            Try
                IoTrace("Send to user", bytOutput)
                If bytOutput.Length <= 2000 Then
                    queBlocksToSend.Enqueue(bytOutput)
                Else
                    ' For 5000 bytes, full blocks go at 0 and 2000, the loop exits at 4000 because
                    ' 6000 > 4999, and a 1000-byte tail follows. For 4000 bytes, one block goes at
                    ' 0, the loop exits at 2000 because 4000 > 3999, and the tail holds the
                    ' remaining 2000.
                    For intX = 0 To bytOutput.Length Step 2000
                        Dim bytTempArray(1999) As Byte
                        If intX + 2000 > UBound(bytOutput) Then Exit For
                        Array.Copy(bytOutput, intX, bytTempArray, 0, 2000)
                        queBlocksToSend.Enqueue(bytTempArray)
                    Next
                    Dim intRemainder As Integer = bytOutput.Length - intX
                    If intRemainder > 0 Then
                        Dim bytTempArray2(intRemainder - 1) As Byte
                        Array.Copy(bytOutput, intX, bytTempArray2, 0, intRemainder)
                        queBlocksToSend.Enqueue(bytTempArray2)
                    End If
                End If

            Catch
                Exception("[SendDataToUser] " & Err.Description, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refuses new input and output at once, but OnSendTimer keeps sending blocks already queued
    ''' until the delayed disconnect, 5000 ms by default, fires. A second call restarts the delay.
    ''' </summary>
    Public Sub DisconnectFromUser(Optional ByVal intDisconnectInterval As Integer = 5000)
        blnDisconnecting = True

        If tmrDisconnect IsNot Nothing Then
            CloseTimer(tmrDisconnect, New Timers.ElapsedEventHandler(AddressOf OnDisconnectTimer))
        End If

        tmrDisconnect = New Timers.Timer
        AddHandler tmrDisconnect.Elapsed, New Timers.ElapsedEventHandler(AddressOf OnDisconnectTimer)
        tmrDisconnect.Interval = intDisconnectInterval
        tmrDisconnect.AutoReset = False
        tmrDisconnect.Start()

    End Sub

    ''' <summary>
    ''' Disconnects only if the daemon still has the connection and it is connected, ignoring
    ''' errors. The handler then closes its own timer unless another call has replaced it.
    ''' </summary>
    Private Sub OnDisconnectTimer(ByVal s As Object, ByVal e As Timers.ElapsedEventArgs)

        Dim timerRefLocal = tmrDisconnect
        If timerRefLocal Is Nothing Then Exit Sub

        If objTCPInbound IsNot Nothing Then
            If objTCPInbound.tcpIpdaemon.Connections(strConnectionId) IsNot Nothing Then
                If objTCPInbound.tcpIpdaemon.Connections(strConnectionId).Connected Then
                    strIPaction = "OnDisconnectTimer.Disconnect"

                    Try
                        objTCPInbound.tcpIpdaemon.Disconnect(strConnectionId)
                    Catch
                    End Try
                    strIPaction = ""
                End If
            End If
        End If

        If tmrDisconnect Is timerRefLocal Then CloseTimer(tmrDisconnect, New Timers.ElapsedEventHandler(AddressOf OnDisconnectTimer))

    End Sub

    ''' <summary>
    ''' On failure objLocalConnection keeps its previous value (Nothing on first use), which
    ''' ProcessReceivedData checks before passing data on.
    ''' </summary>
    Private Sub StartLocalConnection()
        Try
            objLocalConnection = New LocalConnection(Me, strConnectionId, strRemoteHost, blnRadioNetworkRequest, blnRadioOnlyRequest, blnHFcall, blnLocalUserHold, blnRelayForwarding)
            RoutingLog("Successfully started a local connection", False)
        Catch
            Exception("StartLocalConnection A: " & Err.Description, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to a local connection when the constructor throws, returns Nothing, or Open fails
    ''' or throws.
    ''' </summary>
    Private Sub StartRemoteConnection()
        Try
            objTCPOutbound = New TCPOutbound(Me, strConnectionId, strRemoteHost, blnHFcall)
        Catch
            Exception("[StartRemoteConnection A] to " & strRemoteHost & ": " & Err.Description, False)
            blnLocal = True 'CMS connection failed so set up local Post Office
            StartLocalConnection()
            Exit Sub
        End Try

        If objTCPOutbound Is Nothing Then
            Exception("[StartRemoteConnection A] objTCPoutbound is Nothing, so starting local connection.", False)
            blnLocal = True
            StartLocalConnection()
            Exit Sub
        End If

        Try
            If objTCPOutbound.Open() Then
                RoutingLog("Successfully opened remote connection to a CMS", False)
            Else
                UserSessionLog("Unable to connect to a CMS so switching to local store.")
                RoutingLog("Unable to connect to a CMS so switching to local store.", False)
                blnLocal = True 'CMS connection failed so set up local Post Office
                StartLocalConnection()
            End If
        Catch
            Exception("[StartRemoteConnection B] " & Err.Description, False)
            blnLocal = True 'CMS connection failed so set up local Post Office
            StartLocalConnection()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' If the daemon no longer knows the connection, the timer stops without restarting and sending
    ''' ends. Otherwise at most one block goes out per tick. The count is checked again under
    ''' SyncRoot because the queue can be emptied between the two checks. A block whose send throws
    ''' is lost.
    ''' </summary>
    Private Sub OnSendTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim bytBlock() As Byte = Nothing

        Dim timerRefLocal = tmrSend
        If timerRefLocal Is Nothing Then Exit Sub

        Dim objConnection = objTCPInbound.tcpIpdaemon.Connections(strConnectionId)
        If objConnection Is Nothing Then
            Try
                timerRefLocal.Stop()
            Catch ex As ObjectDisposedException
                Return
            End Try
            Exit Sub
        End If

        If queBlocksToSend.Count > 0 AndAlso blnReadyToSend Then
            Try

                SyncLock queBlocksToSend.SyncRoot
                    If queBlocksToSend.Count > 0 Then bytBlock = CType(queBlocksToSend.Dequeue, Byte())
                End SyncLock
                If bytBlock IsNot Nothing Then
                    strIPaction = "OnSendTimer Send"
                    objTCPInbound.tcpIpdaemon.Send(strConnectionId, bytBlock)
                    strIPaction = ""
                    dttLastIO = Now
                End If
            Catch
            End Try
        End If

        If tmrSend Is timerRefLocal Then
            Try
                timerRefLocal.Start()
            Catch ex As ObjectDisposedException
                Return
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the callsign and any RMS callsign separated by a space. When asked before the first
    ''' block is parsed it returns "" and sets blnCMSWaitingForCallsign, so ProcessReceivedData
    ''' sends the callsign once it is known.
    ''' </summary>
    Public Function GetCallsignForCMS() As String
        If strCallsign <> "" Then
            If strRMSCallsign <> "" Then
                GetCallsignForCMS = strCallsign & " " & strRMSCallsign
            Else
                GetCallsignForCMS = strCallsign
            End If
        Else
            blnCMSWaitingForCallsign = True
            GetCallsignForCMS = ""
        End If
    End Function

End Class
