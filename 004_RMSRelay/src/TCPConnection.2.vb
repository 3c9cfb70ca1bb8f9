Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Timers

Public Class TCPConnection

    ' Class to handle an end-to-end TCP connection from the user to the MS.
    ' This class will decide whether to pass the traffic for the connection either to the CMS or to a local database.
    ' Note:  The TCPInbound class will handle inbound TCP data, and will ship it to this class by calling the DataInFromUser sub,
    '        which will store the data in the buffer queue "queDataInput" (this is done primarily because IPWorks will not
    '        quit blasting out data.  If TCP data went through this class directly to the CMS (which will likely
    '        have to be a class that also inherits from IPWorks object), then an infinite loop was occurring.  The theory
    '        is that processing within certain IPWorks events throws the entire stack into limbo.  Just depositing ths data
    '        into a Queue object and exiting seems to be a proper way to handle this.

    Public strConnectionId As String ' Connection ID assigned by TCP listener class (TCPInbound)
    Private strRemoteHost As String ' Text IP address of the user

    Public strCallsign As String = ""
    Public strRMSCallsign As String = ""

    ' True if the user will be sending data to a local database; no CMS connection will be used.  Note:
    ' the user may opt to send data to a local database either because they specified the -L option in the
    ' login screen, or because the system was configured to send all traffic locally
    Private blnLocal As Boolean = False
    Private blnLocalUserHold As Boolean = False

    ''' <summary>
    ''' This is not reset at login; only the -R path on a radio-network node sets it.
    ''' </summary>
    Private blnRelayForwarding As Boolean = False ' True if this is an RMS Relay-to-RMS Relay forwarding connection

    ' True if the user has specified the -X option, indicating that they want to access the system
    ' over the radio as opposed to over the internet.
    Private blnHFcall As Boolean = False

    ' Becomes True after the Transfer Data proc has transferred the callsign data to the CMS
    Private blnReadyToSend As Boolean

    Private blnCallsign As Boolean = False ' Becomes True after user has been asked for, and entered, their callsign afte connecting to RMS

    Private blnRadioNetworkRequest As Boolean = False ' True if this is a request to send mail to this site via FBB protocol across the radio network
    Private blnRadioOnlyRequest As Boolean = False ' True if this is just a network-to-network forwarding connection; no CMS connection at all


    Public dttStart As DateTime
    Public dttLastIO As DateTime

    Private blnClientConnection As Boolean = True ' False if RMS-RMS connection (versus radio or telnet)
    Private blnDisconnecting As Boolean = False
    Private queBlocksToSend As Queue
    Private blnCMSWaitingForCallsign As Boolean = False

    Private objTCPInbound As TCPInbound
    Private objTCPOutbound As TCPOutbound
    Private objLocalConnection As LocalConnection

    ''' <summary>
    ''' Synchronized because DataInFromUser enqueues from the inbound TCP event while OnInputTimer
    ''' dequeues on a timer thread. 32000 is the starting capacity and 2 the growth factor.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2)) ' Synchronized input buffer
    Private intInputBusy As Integer = 0


    Private tmrDisconnect As Timer
    Private tmrSend As Timer
    Private tmrPoll As Timer

    ' ===================
    ' Initialize method
    ' ===================
    Public Sub New(ByVal objParent As TCPInbound, ByVal strNewConnectionId As String, ByVal strNewRemoteHost As String)

        objTCPInbound = objParent 'Record the parent object, so we can send data out to the user.
        strConnectionId = strNewConnectionId
        strRemoteHost = strNewRemoteHost

        ' IF the option is set to upload dedicated point-to-point "tunneled" mail through the Internet, then
        If UploadThroughInternet() Then blnLocal = False Else blnLocal = True

        dttStart = Now
        dttLastIO = Now
        intTotalConnectionCount += 1

        ' The queue must exist before the Send below, which only enqueues the prompt. The prompt
        ' does not go out until ReadyToSend is called.
        queBlocksToSend = Queue.Synchronized(New Queue)

        Send("Callsign :", True, True) ' ask user for their callsign.  Subsequent input will be handled in the realtimedata proc

        ' ==========
        ' Setup timers.  tmrSend controls when (and if) output waiting in the Queue is copied to the
        ' socket for transmission.  tmrPoll drains the input queue.  Handling these controls OUTSIDE of the
        ' IPWorks event procs dramatically improves stability.  These two timers are also used simply as 
        ' polling routines.
        ' ==========
        tmrSend = New Timer
        AddHandler tmrSend.Elapsed, New ElapsedEventHandler(AddressOf OnSendTimer)
        ' With AutoReset off, the handler restarts the timer when it is done, so ticks never
        ' overlap. Each tick starts at least 100 ms after the previous one finished.
        tmrSend.AutoReset = False
        tmrSend.Interval = 100
        tmrSend.Enabled = True

        tmrPoll = New Timer
        AddHandler tmrPoll.Elapsed, New ElapsedEventHandler(AddressOf OnInputTimer)
        ' Same one-shot pattern as tmrSend: OnInputTimer restarts it after draining.
        tmrPoll.AutoReset = False
        tmrPoll.Interval = 100
        tmrPoll.Enabled = True


    End Sub

    ' ======
    ' Close
    ' ======
    Public Sub Close(ByVal strCloseCaller As String)
        ' The timers are stopped and the output queue cleared before the downstream connections
        ' are closed, so no queued block is sent once they begin closing.
        If Not tmrDisconnect Is Nothing Then tmrDisconnect.Dispose()
        If Not tmrSend Is Nothing Then tmrSend.Dispose()
        If Not tmrPoll Is Nothing Then tmrPoll.Dispose()
        If Not queBlocksToSend Is Nothing Then queBlocksToSend.Clear()

        If Not objLocalConnection Is Nothing Then
            objLocalConnection.Close(strCloseCaller)
        End If
        If Not objTCPOutbound Is Nothing Then objTCPOutbound.Close()


        objLocalConnection = Nothing
        objTCPOutbound = Nothing

    End Sub


    ' ==============
    ' DataInFromUser   Data received from the end user
    ' ==============
    Public Sub DataInFromUser(ByVal bytData() As Byte)

        ' This only enqueues the array; all parsing and routing happen later on the tmrPoll
        ' thread.
        queDataInput.Enqueue(bytData)

    End Sub

    Private Sub OnInputTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)

        tmrPoll.Stop() ' Stop the timer so the event doesn't get CPU cycled

        ' The drain runs only when the counter is zero. Arrays are processed one at a time in
        ' arrival order until the queue is empty.
        If intInputBusy = 0 Then
            intInputBusy += 1
            Do While queDataInput.Count > 0
                ProcessReceivedData(queDataInput.Dequeue())
            Loop
            intInputBusy -= 1
        End If
        tmrPoll.Start()
    End Sub

    Private Sub ProcessReceivedData(bytData() As Byte)

        ' =====================================================================
        ' Process data just received from the user, either storing it locally
        ' or passing it to the CMS.  See inner comments for details.
        ' =====================================================================

        If blnDisconnecting Then Exit Sub ' Stop processing commands if we're in the middle of disconnecting

        Dim strSavedIPaction As String = strIPaction
        strIPaction = "DataInFromUser.  Length = " & bytData.Length
        IoTrace("In from user", bytData)

        Dim strCallsignDisplay As String

        ' ==========================================================================================
        ' The very first thing that happens on the very first line of input is that we
        ' will try to parse out the callsign from the login line.  Once parsed, we will
        ' set the property blnCallsign = True, so that the following code does not run
        ' for subsequent input to this connection.
        ' ==========================================================================================
        Dim blnCheckForCallsign As Boolean = False
        If Not blnCallsign Then

            blnCheckForCallsign = True

            ' =======================================================================================================================
            ' Set some variables and knobs any time the user responds to a "Callsign :" prompt with a callsign
            ' Then we'll check for the various "special" callsigns and establish the processing knobs
            ' accordingly (e.g. tell the system if this is a radio network request, user-specified radio )
            ' =======================================================================================================================
            strIPaction = "DataInFromUser -- Start check for callsign"

            ' This is set before any parsing, so only the first input block is ever treated as the
            ' login line, even if this pass exits early.
            blnCallsign = True

            strCallsign = GetString(bytData, 0, -1).ToUpper.Trim ' Get the callsign/

            strIPaction = "DataInFromUser -- Check for callsign: " & strCallsign

            blnRadioNetworkRequest = False
            blnRadioOnlyRequest = False
            blnClientConnection = True ' Start of with the assumption we are talking to a user at the keyboard
            ' This overrides the value set in New, so from login on, routing depends only on the
            ' suffix checks and the settings tests below.
            blnLocal = False ' Start off assuming we are not dealing with local store
            blnLocalUserHold = False
            blnHFcall = False
            objUsageStats.CountConnection() ' Count this connection for usage statistics

            ' Now handle having a remote system specified in the logon line with a syntax like:
            ' callsign rmscallsign
            Dim strCallParts() As String = strCallsign.Split(" ")
            strCallsign = strCallParts(0)
            If strCallParts.Count() > 1 Then
                strRMSCallsign = strCallParts(1)
            End If

            ' A callsign of three characters or fewer skips the suffix handling, counting and
            ' display update. blnLocal then stays False from the reset above, and
            ' strCallsignDisplay stays Nothing in the log lines.
            If strCallsign.Length > 3 Then

                ' Edit out  the special characters that indicate this is an RMS Relay forwarding injection
                If strCallsign.StartsWith(".") Then strCallsign = strCallsign.Substring(1) ' remove leading period (FBB block advance indicator)

                ' Save off a display version of the cal before we strip the special suffixes
                strCallsignDisplay = strCallsign

                ' There may be a "-X" in the callsign, which would indicate a sysop desire to send
                ' to this system via radio from this computer instead of the Internet.  This can occur during system
                ' testing mode from the server system console.
                Dim intSpecialFeatureFlagSeparatorLoc As Integer
                ' IndexOf finds "-X" anywhere, and everything from there on is dropped, so
                ' "W1AW-X-L" becomes "W1AW" and the -L is lost. The raw bytes get "-X" removed
                ' too, so the downstream login line does not carry the flag.
                intSpecialFeatureFlagSeparatorLoc = strCallsign.IndexOf("-X")
                If intSpecialFeatureFlagSeparatorLoc <> -1 Then 'Check flag and remove the -X from the callsign
                    blnHFcall = True
                    strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc) ' strip off the -X
                    strCallsignDisplay = strCallsignDisplay.Replace("-X", "")
                    bytData = GetBytes(GetString(bytData, 0, -1).Replace("-X", ""))
                End If

                ' Some native Airmail callsigns do not specify the suffix with a dash in the logon string.  Airmail
                ' appends "R", "T" or "L" to the 7-character callsign to differentiate between different IDs for the
                ' same client.  Since we'd prefer to have the explicit dash in the callsign, here we check for the
                ' Airmail syntax in an 8-character callsign and insert the dash before the suffix.
                If strCallsign.Length = 8 And Not strCallsign.Contains("-") Then
                    Dim lastChar As String
                    lastChar = strCallsign.Chars(7)
                    If lastChar = "R" Or lastChar = "T" Or lastChar = "L" Then
                        strCallsign = strCallsign.Substring(0, 7) & "-" & lastChar
                    End If
                End If

                ' Remove the special suffixes from the callsign.
                ' (it is up to the client to make sure it only specifies one type of suffix in the login string.)
                intSpecialFeatureFlagSeparatorLoc = strCallsign.IndexOf("-R")
                If intSpecialFeatureFlagSeparatorLoc <> -1 Then 'Check flag and remove the -R from the callsign
                    strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc) ' strip off the flag
                    ' First, if this is a local store -R syntax specified by the end-user, then treat it like a -L syntax
                    If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
                        ' If it's a local store or post office installation, then we want to catch a "-R" suffix and
                        ' reset it to look like a "-L" suffix so that we don't think we're in "user wants to send via radio"
                        ' mode when processing throgh the system (like if the post office or local store system sends
                        ' an injection request to another local store system FBB-style via satellite.)  In those cases,
                        ' only a -T syntax should activate the "send this message via the radio network" code.
                        ' Therefore, silently turn a "-R" login syntax into a "-L" syntax for local store and clients,
                        ' and leave post office and gateway station radio network request logic intatc for the server
                        ' system on the other end.
                        strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc)
                        blnHFcall = False
                        blnRadioNetworkRequest = False
                        blnRadioOnlyRequest = False
                        blnClientConnection = False
                        blnLocal = True
                        blnLocalUserHold = True ' Hold new mail at the local store for the user locally (don't even try to route)
                    Else
                        ' Outside the post office and local store modes, -R on a node that is not
                        ' on the radio network leaves blnLocal False. The session then goes to the
                        ' CMS with blnHFcall True.
                        blnHFcall = True ' user wants to send via the radio.
                        blnClientConnection = False
                        If RadioNetworkNode() Then ' If this is an RMS Relay server connected to the radio network, then
                            blnRadioNetworkRequest = True
                            blnLocal = True
                            blnLocalUserHold = False ' then process subsequent JMF connection request as network mail
                            blnRelayForwarding = True
                        End If
                    End If
                End If
                intSpecialFeatureFlagSeparatorLoc = strCallsign.IndexOf("-L")
                If intSpecialFeatureFlagSeparatorLoc <> -1 Then
                    ' Processing for "-L" syntax at the end of the callsign.  This means
                    ' that a user has chosen to hold their mail remotely, even though this may
                    ' be a CMS or CMS-looking system
                    strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc) ' strip off the flag
                    blnHFcall = False
                    blnRadioNetworkRequest = False
                    blnRadioOnlyRequest = False
                    blnClientConnection = False
                    blnLocal = True
                    blnLocalUserHold = True ' Hold all mail at the local store for the user locally
                End If
                intSpecialFeatureFlagSeparatorLoc = strCallsign.IndexOf("-T")
                If intSpecialFeatureFlagSeparatorLoc <> -1 Then
                    If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
                        ' If it's a local store or post office installation, then we want to catch a "-T" suffix and
                        ' reset it to look like a local store request so that we don't think we're in "user wants to send via radio"
                        ' mode when processing throgh the system (like if the post office or local store system sends
                        ' an injection request to another local store system FBB-style via satellite.)
                        strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc) ' strip off the flag
                        blnHFcall = False
                        blnRadioNetworkRequest = False
                        blnRadioOnlyRequest = False
                        blnClientConnection = False
                        blnLocal = True
                        blnLocalUserHold = False ' Do not hold all mail at the local store for the user locally
                    Else
                        ' Traditional -T syntax specified by client.
                        strCallsign = strCallsign.Substring(0, intSpecialFeatureFlagSeparatorLoc) ' strip off the flag
                        blnHFcall = True
                        If RadioNetworkNode() Then
                            ' If this is an RMS Relay server connected to the radio network, then
                            ' treat this as a directive to send via the radio network so it will be
                            ' received asynchronously (like an email) and accepted by the local store.
                            blnRadioNetworkRequest = True
                            blnRadioOnlyRequest = True
                            blnClientConnection = True
                            blnLocal = True
                            blnLocalUserHold = False ' Do not hold all mail at the local store for the user locally

                        End If

                    End If

                End If

                ' If this is an RMS Relay or Winlink Server that's connected to the radio network
                ' but is not connected to the CMS, then treat this as an ordinary forward request
                ' (this processing is used for testing or some other configurations where
                ' only one internet-connected RMS Relay is connected directly to the CMS but the 
                ' other radio-only nodes are not).
                If RadioNetworkNode() And Not CanSendToCMS() Then
                    blnRadioNetworkRequest = True
                    blnRadioOnlyRequest = True
                    blnClientConnection = True
                    blnLocal = True
                    blnLocalUserHold = False
                End If

                ' If we are not connected to the Internet, then store in the local database
                If UploadThroughInternet() = False Then blnLocal = True

                ' AUTO-LOCAL-LOGIN - IF this option is set, then a client who connects automatically gets a 
                ' local store account.  This uses the existing local store database format, so there is no
                ' additional database complexity you must support.
                '
                ' Auto-add caller as local store user unless this is a radio network or HF connection.
                If blnAutoAddLocalUsers And Not blnRadioNetworkRequest And Not blnRadioOnlyRequest _
                    And Not blnHFcall And blnClientConnection Then

                    ' Using this option is  HUGE PERFORMANCE KILLER!!!!  It checks for every single
                    ' client connection to find out if the new user exists in the databasee.
                    If objLocalDatabase.LocalUserUpdate(strCallsign, True) Then ' add the user

                        If blnHoldLocalUserMail Then ' Holds all caller's mail at the local store
                            blnLocal = True
                            blnLocalUserHold = True
                        End If
                    End If
                End If




                ' Count this connection for load statistics
                If blnRadioNetworkRequest Then
                    intRadioForwardingConnectionCount += 1
                Else
                    intCMSConnectionCount += 1
                End If

                ' Write event to update connection table in display form.  Only write to display callsigns
                ' without the appended "-T" or "-R" etc.  If the string is too short, then we got a probably
                ' spurious connection close.
                If strCallsign.Length > 3 Then
                    queUpdateConnectionsDisplay.Enqueue(strConnectionId.ToString & "|" & strCallsign)
                End If

            End If

            Dim strSession As String = "Packet or telnet" ' default connection type
            If blnHFcall Then strSession = "HF" ' change if HF connection  


            ' Log the incoming connection to the standard routing.log
            RoutingLog("---  Received connection from " & strCallsignDisplay & "  ---", False)

            ' Write event log entry
            Dim strEvent As String
            If blnClientConnection Then
                strEvent = strSession & " client connection from " & strCallsignDisplay _
                     & ", RadioNetworkRequest = " & blnRadioNetworkRequest.ToString _
                     & ", RadioOnlyRequest = " & blnRadioOnlyRequest.ToString _
                     & ", Local = " & blnLocal.ToString _
                     & ", RadioNetworkNode = " & RadioNetworkNode.ToString _
                     & ", ID = " & strConnectionId.ToString
                RoutingLog(strEvent, False)
                EventLog("", "HFconnection", strEvent, "", "", "", "", "", 0, 0)
            Else
                strEvent = strSession & " RMS connection from " & strCallsignDisplay _
                    & ", RadioNetworkRequest = " & blnRadioNetworkRequest.ToString _
                    & ", RadioOnlyRequest = " & blnRadioOnlyRequest.ToString _
                    & ", Local = " & blnLocal.ToString _
                    & ", RadioNetworkNode = " & RadioNetworkNode.ToString _
                    & ", ID = " & strConnectionId.ToString
                RoutingLog(strEvent, False)
                EventLog("", "NonHFconnection", strEvent, "", "", "", "", "", 0, 0)
            End If

            ' If the setting is to send nonHF mail traffic locally to the attached local database, then
            ' set the flag to do that to subsequent connections.
            If blnLocal = True Then
                ' Special processing for radio network connections
                objUsageStats.CountConnectionRadio()  ' Log the connection for statistics

                ' Start an object which define a local database connection, and routes
                ' all traffic coming into here to the database, not the CMS.
                StartLocalConnection()
                ' StartLocalConnection swallows its own exception and leaves objLocalConnection as
                ' Nothing. The callsign line is then dropped. Every later line also stops at the
                ' Nothing check below, because blnCallsign is already True.
                If objLocalConnection Is Nothing Then
                    Exception("[TCPConnection.DataInFromUser] Unable to start local connection", False)
                    Exit Sub
                End If
            Else
                objUsageStats.CountConnectionCMS()  ' Log the connection for statistics
                RoutingLog("Starting connection to CMS for " & strCallsignDisplay, False)
                ' Start an object which architects a remote connection to a CMS, and passes all traffric out
                ' to the CMS directly, and also passes all traffic from the CMS to the user.
                StartRemoteConnection()

            End If

        End If

        ' Now output the received data.  Ths area differs based on whether
        ' this is a dedicated local store or a remote CMS connection
        If blnLocal Then
            'If while we were starting the local connection we got closed, then just bail
            If objLocalConnection Is Nothing Then Exit Sub
            strIPaction = "DataInFromUser -- call ChannelInput.  Length = " & bytData.Length
            objLocalConnection.ChannelInput(bytData)
        Else

            ' The WinLink CMS doesn't want to see the responses to the first login
            ' queries.  It only wants to see the callsign and RMS callsign separated
            ' by a space.
            strIPaction = "DataInFromUser -- call Send.  Length = " & bytData.Length
            If objTCPOutbound IsNot Nothing Then
                ' The first line is never forwarded raw to the CMS. It is sent, rebuilt as
                ' "callsign" or "callsign rmscallsign", only if GetCallsignForCMS was already
                ' called while strCallsign was still empty. Otherwise nothing is sent here, and
                ' GetCallsignForCMS returns the callsign once it is set.
                If blnCheckForCallsign Then
                    blnCheckForCallsign = False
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

        strIPaction = strSavedIPaction

        dttLastIO = Now

    End Sub


    Public Sub ReadyToSend()

        blnReadyToSend = True

    End Sub

    ' =======================
    ' Send String to the user
    ' =======================
    Public Sub Send(ByVal strOutput As String, Optional ByVal blnLog As Boolean = False, Optional ByVal blnCR As Boolean = True)

        ' Send output to the user on their TCP socket.
        ' Uses a Queue object to feed small chunks of data one at a time to the TCP output stack because IPWorks
        ' will choke when given more than about 2K of data at once, so you need to write TCP communications
        ' using flow control for large data streams.  That's why there's a "tmrSend" object involved.

        Try

            If blnCR Then
                ' Lines end with a bare CR, not CR LF.
                SendDataToUser(GetBytes(strOutput & vbCr))
            Else
                SendDataToUser(GetBytes(strOutput))
            End If

            dttLastIO = Now

        Catch
            Exception("[TCPConnection.Send (String)] " & Err.Description, False)

        End Try

    End Sub


    ' ==========================================
    ' Send Byte array of data to the user
    ' ==========================================
    Public Sub SendDataToUser(ByVal bytOutput() As Byte)

        ' Send output to the user on their TCP socket. Differs from the Send proc above only in that it
        ' handles byte arrays coming from a different method.
        ' Uses a Queue object to feed small chunks of data one at a time to the TCP output stack because IPWorks
        ' will choke when given more than about 2K of data at once, so you need to write TCP communications
        ' using flow control for large data streams.  That's why there's a "tmrSend" object involved.

        If blnDisconnecting Then Exit Sub

        Try
            IoTrace("Send to user", bytOutput)

            ' We could have a large data array coming in, so tweeze it into 2K chunks for sending
            Dim intLimit As Integer = 2000
            Dim intMaxPos As Integer = bytOutput.Length
            ' An empty array is queued as an empty block, not skipped.
            If intMaxPos <= intLimit Then
                queBlocksToSend.Enqueue(bytOutput)
            Else
                Dim i As Integer
                ' Example with 4500 bytes: blocks start at 0 and 2000; at i = 4000 the test 6000 >
                ' 4499 exits and the 500-byte tail goes out below. With exactly 4000 bytes the
                ' loop exits at i = 2000, and the tail is a full 2000-byte block.
                For i = 0 To intMaxPos Step intLimit
                    Dim bytBlock(intLimit - 1) As Byte
                    ' On the last step of the range this test is always true, so the loop always
                    ' leaves by Exit For and i holds the start of the unsent tail.
                    If i + intLimit > UBound(bytOutput) Then Exit For
                    Array.Copy(bytOutput, i, bytBlock, 0, intLimit)
                    queBlocksToSend.Enqueue(bytBlock)
                Next i
                Dim intRemnantLength As Integer = bytOutput.Length - i
                If intRemnantLength > 0 Then
                    Dim bytBlock(intRemnantLength - 1) As Byte
                    Array.Copy(bytOutput, i, bytBlock, 0, intRemnantLength)
                    queBlocksToSend.Enqueue(bytBlock)
                End If
            End If

        Catch
            Exception("[SendDataToUser] " & Err.Description, False)
        End Try

    End Sub

    ' ==========================================
    ' DisconnectFromUser
    '
    ' Stop processing input and close the
    ' user's TCP socket after the given delay
    ' ===========================================
    Public Sub DisconnectFromUser(Optional ByVal intDisconnectInterval As Integer = 5000)
        ' This stops further input processing and output queuing at once. Blocks already queued
        ' keep going out on tmrSend until the delayed socket close, so the default 5000 ms gives
        ' them time to drain.
        blnDisconnecting = True
        tmrDisconnect = New Timer()
        AddHandler tmrDisconnect.Elapsed, New ElapsedEventHandler(AddressOf OnDisconnectTimer)
        tmrDisconnect.Interval = intDisconnectInterval
        tmrDisconnect.AutoReset = False
        tmrDisconnect.Start()
    End Sub

    ' ====================
    ' Disconnect processing
    ' ====================
    Private Sub OnDisconnectTimer(ByVal s As Object, ByVal e As ElapsedEventArgs)

        If Not objTCPInbound Is Nothing Then
            ' The disconnect is skipped when the connection has already gone away, and any
            ' exception from it is ignored.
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

        tmrDisconnect.Dispose()

    End Sub

    ' ==================================
    ' Start a local connection to provide
    ' a local database connection
    ' ==================================
    Private Sub StartLocalConnection()
        Try
            ' On failure objLocalConnection stays Nothing; callers test for that rather than
            ' relying on an exception.
            objLocalConnection = New LocalConnection(Me, strConnectionId, strRemoteHost, blnRadioNetworkRequest, blnRadioOnlyRequest, blnHFcall, blnLocalUserHold, blnRelayForwarding)
            RoutingLog("Successfully started a local connection", False)
        Catch
            Exception("StartLocalConnection A: " & Err.Description, False)
        End Try
    End Sub

    ' =========================================================
    ' Start a remote connection using TCP for outbound traffic
    ' =========================================================
    Private Sub StartRemoteConnection()

        ' ===============================
        ' Start an outbound CMS connction
        ' ===============================
        Try
            objTCPOutbound = New TCPOutbound(Me, strConnectionId, strRemoteHost, blnHFcall)
        Catch
            Exception("[StartRemoteConnection A] to " & strRemoteHost & ": " & Err.Description, False)
            ' Each CMS failure path falls back to a local connection: constructor failure, a
            ' Nothing result, Open returning False, or Open throwing. After a failed Open,
            ' objTCPOutbound stays set and is closed later by Close.
            blnLocal = True
            StartLocalConnection()
            Exit Sub
        End Try

        If objTCPOutbound Is Nothing Then
            Exception("[StartRemoteConnection A] objTCPoutbound is Nothing, so starting local connection.", False)
            blnLocal = True
            StartLocalConnection()
            Exit Sub
        End If

        ' =========================
        ' Open the outbound socket
        ' =========================
        Try
            If objTCPOutbound.Open Then
                RoutingLog("Successfully opened remote connection to a CMS", False)
            Else
                ' Could not connect to a CMS - do a local store and forward, and let the 
                ' BoB figure out what to do with the messages.
                UserSessionLog("Unable to connect to a CMS so switching to local store.")
                RoutingLog("Unable to connect to a CMS so switching to local store.", False)
                blnLocal = True
                StartLocalConnection()
            End If
        Catch
            Exception("[StartRemoteConnection B] " & Err.Description, False)
            blnLocal = True
            StartLocalConnection()
        End Try


    End Sub

    ' ================================================================================
    ' Polling processor for sending data to the user.  Keeps the
    ' flow of data to the user by sending one queued block per tick, so that
    ' IPWorks doesn't choke on too much output at once.
    ' ================================================================================
    Private Sub OnSendTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)


        Dim bytData() As Byte


        ' If the connection has gone away, then don't continue.
        If objTCPInbound.tcpIpdaemon.Connections(strConnectionId) Is Nothing Then
            tmrSend.Stop()
            Exit Sub
        End If

        ' Nothing is sent before ReadyToSend has been called. Until then, blocks, including the
        ' login prompt, accumulate in the queue.
        If queBlocksToSend.Count > 0 And blnReadyToSend Then

            Try

                'Get the next chunk of data to send
                bytData = queBlocksToSend.Peek()
                strIPaction = "OnSendTimer Send"

                'This is the call that will send the block to the user
                objTCPInbound.tcpIpdaemon.Send(strConnectionId, bytData)
                strIPaction = ""

                ' IF that goes OK (which it should), then dequeue the block.
                queBlocksToSend.Dequeue()
                dttLastIO = Now
            Catch

            End Try

        End If

        ' The only restart of the one-shot timer; any path that exits before this line ends the
        ' send loop.
        tmrSend.Start()

    End Sub

    Function GetCallsignForCMS() As String

        ' The WinLink CMS doesn't want to see the responses to the first login
        ' queries.  It only wants to see the callsign and RMS callsign separated
        ' by a space.
        If strCallsign <> "" Then
            If strRMSCallsign <> "" Then
                Return strCallsign & " " & strRMSCallsign
            Else
                Return strCallsign
            End If
        Else
            ' This returns an empty string and sets a flag, so the first-line handling sends the
            ' callsign to the CMS once the user has entered it.
            blnCMSWaitingForCallsign = True
            Return ""
        End If

    End Function
End Class
