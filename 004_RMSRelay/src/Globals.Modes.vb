Option Strict Off
Option Explicit On

Partial Public Module Globals

    Private queSupplementalMPS As Queue = Queue.Synchronized(New Queue)   ' {recipient, RMS, force} waiting for AddSupplementalMPS

#Region "Operating mode"
    ''' <summary>
    ''' True when this station is a node of the radio network: radio-network HF forwarding, which
    ''' the Normal operating mode cannot use.
    ''' </summary>
    Public Function RadioNetworkNode() As Boolean
        Return enmHFForwardMode = HFForwardMode.RadioNetwork And enmOperatingMode <> OperatingMode.Normal
    End Function

    ''' <summary>
    ''' True while a radio network node works by radio only, without Internet upload.
    ''' </summary>
    Public Function RadioNetwork() As Boolean
        Return RadioNetworkNode() AndAlso Not UploadThroughInternet()
    End Function

    ''' <summary>
    ''' True for a hybrid node: radio-network forwarding in a mode that also uses the Internet
    ''' (hold for Internet, or radio only when there is no Internet).
    ''' </summary>
    Public Function HybridOperatingMode() As Boolean
        Return enmHFForwardMode = HFForwardMode.RadioNetwork And
            (enmOperatingMode = OperatingMode.HoldForInternet Or enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet)
    End Function

    Public Function HfForwardingEnabled() As Boolean
        Return enmHFForwardMode <> HFForwardMode.None
    End Function

    ''' <summary>
    ''' True when CMS-bound messages may go by HF through another RMS: forwarding to a CMS is
    ''' enabled, HF forwarding is on, and the mode is not a post office or local store, which never
    ''' reach the CMS.
    ''' </summary>
    Public Function ForwardToCMS() As Boolean
        Return blnEnableForwardToCMS And HfForwardingEnabled() And
            enmOperatingMode <> OperatingMode.PostOffice And enmOperatingMode <> OperatingMode.LocalStore
    End Function

    ''' <summary>
    ''' True when HF sessions to a CMS may start by themselves: automatic forwarding is allowed and
    ''' automatic forwarding or the automatic mail check is chosen.
    ''' </summary>
    Public Function AutoForwardToCMS() As Boolean
        Return ForwardToCMS() And blnAllowAutoForward And (blnAutoForwardToCMS Or blnEnableAutoMailCheck)
    End Function

    ''' <summary>
    ''' True when a message for the CMS can be taken: post office and local store never reach it,
    ''' radio-only-if-no-Internet needs the Internet or HF forwarding to a CMS, and the other modes
    ''' upload it or hold it until the Internet is back.
    ''' </summary>
    Public Function CanSendToCMS() As Boolean
        Select Case enmOperatingMode
            Case OperatingMode.PostOffice, OperatingMode.LocalStore
                Return False
            Case OperatingMode.RadioOnlyIfNoInternet
                Return UploadThroughInternet() OrElse ForwardToCMS()
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' True when the propagation matrix and routing tables are needed: radio-network or CMS
    ''' forwarding by HF.
    ''' </summary>
    Public Function NeedRoutingInformation() As Boolean
        Return RadioNetworkNode() Or ForwardToCMS()
    End Function

    ''' <summary>
    ''' True when mail for this user is held here for pickup: local-user holding is on and the
    ''' callsign is on the local users list.
    ''' </summary>
    Public Function HoldUserLocally(ByVal strCallsign As String) As Boolean
        Try
            If Not blnHoldLocalUserMail OrElse objLocalDatabase Is Nothing OrElse String.IsNullOrEmpty(strCallsign) Then Return False
            Return objLocalDatabase.LocalUserContains(strCallsign.Trim.ToUpper)
        Catch ex As Exception
            Exception("[HoldUserLocally] " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the message store has room for a message of this size; otherwise strRejectDetail
    ''' says why. A store whose free space cannot be read is not refused.
    ''' </summary>
    Public Function CanAcceptRelayStorage(ByVal intMessageSize As Integer, ByRef strRejectDetail As String) As Boolean
        strRejectDetail = ""
        If intMessageSize < 0 Then
            strRejectDetail = "Invalid message size " & intMessageSize.ToString
            Return False
        End If
        Try
            Dim strFolder As String = Path.GetFullPath(strExecutionDirectory & "Messages\")
            Dim objDrive As New DriveInfo(Path.GetPathRoot(strFolder))
            If objDrive.AvailableFreeSpace <= CLng(intMessageSize) Then
                strRejectDetail = "Not enough storage space on " & strSiteCallsign & " for a message of " & intMessageSize.ToString & " bytes"
                Return False
            End If
        Catch ex As Exception
            Exception("[CanAcceptRelayStorage] " & ex.Message, False)
        End Try
        Return True
    End Function
#End Region

#Region "CMS mail checks"
    ''' <summary>
    ''' True when it is time to check a CMS for incoming mail by HF: forced, or the incoming mail
    ''' interval has passed since the last check and the retry interval since the last try. Not
    ''' while the Internet upload works (the telnet poll does it then).
    ''' </summary>
    Public Function NeedPactorCmsMailCheck() As Boolean
        If UploadThroughInternet() Then Return False
        If blnForceIncomingMailCheck Then Return True
        If intIncomingMailMinutes <= 0 Then Return False
        Return (Date.UtcNow - dttLastMailCheckTime).TotalMinutes >= intIncomingMailMinutes AndAlso
            (Date.UtcNow - dttLastMailTryTime).TotalMinutes >= intMinCMSPollingMinutes
    End Function

    ''' <summary>
    ''' True when a telnet poll of the CMS is due: no poll is running, the Internet is up, and the
    ''' poll is forced or the automatic poll interval (adaptive when "Telnet poll minutes" is -1,
    ''' off when 0) has passed since the last check.
    ''' </summary>
    Public Function NeedTelnetCmsMailCheck() As Boolean
        If dlgTelnetCmsForwarding IsNot Nothing OrElse Not FastInternetCheck(False) Then Return False
        If blnForceIncomingMailCheck Then Return True
        If Not (blnEnableIncomingMailCheck And blnEnableAutoMailCheck) Or intTelnetPollMinutes = 0 Then Return False
        Dim intPollMinutes As Integer = intTelnetPollMinutes
        If intTelnetPollMinutes = -1 Then intPollMinutes = intCurTelnetPollMinutes
        Return (Date.UtcNow - dttLastMailCheckTime).TotalMinutes >= intPollMinutes
    End Function

    ''' <summary>
    ''' After messages went to the CMS a reply is likely: the adaptive telnet poll interval is cut
    ''' to at most intMinutes.
    ''' </summary>
    Public Sub ReduceCmsPollingTime(ByVal intMinutes As Integer)
        If intTelnetPollMinutes = -1 AndAlso intCurTelnetPollMinutes > intMinutes Then intCurTelnetPollMinutes = intMinutes
    End Sub
#End Region

#Region "Routing"
    ''' <summary>
    ''' The best hop from this site to an RMS that reaches a CMS (objRouting.BestRMStoCMS), limited
    ''' to the selected RMS when that option is on and leaving out excluded, unreachable and too
    ''' close RMS. With blnAvoidBusy, busy RMS and frequencies are avoided first, and the best busy
    ''' one is returned when no other is available. An empty m_strDest means none.
    ''' </summary>
    Public Function BestRMStoCMS(ByVal blnAvoidBusy As Boolean) As RouteHop
        Dim objHop As New RouteHop(strSiteCallsign)
        Try
            If objRouting Is Nothing Then Return objHop
            Dim lstSelected As List(Of String) = Nothing
            If blnForwardToSelectedRMS Then lstSelected = lstRMStoCMS
            SyncLock objPropagationLock
                If blnAvoidBusy Then
                    objHop = objRouting.BestRMStoCMS(strSiteCallsign, -1, lstSelected, Nothing, CmsExcludeList(True), BusyFrequencyList())
                End If
                If objHop.m_strDest = "" Then
                    objHop = objRouting.BestRMStoCMS(strSiteCallsign, -1, lstSelected, Nothing, CmsExcludeList(False), Nothing)
                End If
            End SyncLock
        Catch ex As Exception
            Exception("[BestRMStoCMS] " & ex.Message, False)
        End Try
        Return objHop
    End Function

    Private Function CmsExcludeList(ByVal blnIncludeBusy As Boolean) As List(Of BlockClass)
        Dim lstExclude As List(Of BlockClass) = UnreachableRMSList(blnIncludeBusy, blnIncludeBusy)
        For Each strRMS As String In lstTooCloseRMS
            AddExcludeItem(lstExclude, strRMS, BlockReason.Excluded)
        Next
        Return lstExclude
    End Function

    ''' <summary>
    ''' True when an RMS that reaches a CMS can be called now. blnLog writes the result to the
    ''' routing log.
    ''' </summary>
    Public Function CanReachCMSviaRMS(ByVal blnLog As Boolean) As Boolean
        Dim objHop As RouteHop = BestRMStoCMS(True)
        Dim blnResult As Boolean = objHop IsNot Nothing AndAlso objHop.m_strDest <> ""
        If blnLog Then
            If blnResult Then
                RoutingLog("A CMS can be reached through " & objHop.m_strDest, False)
            Else
                RoutingLog("No RMS is available to reach a CMS", False)
            End If
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' True when a hybrid (Internet) RMS can be reached by radio, starting within intMaxStartDelay
    ''' minutes, past the unreachable, busy and excluded RMS and frequencies.
    ''' </summary>
    Public Function CanReachHybridNow(ByVal intMaxStartDelay As Integer) As Boolean
        Try
            If objRouting Is Nothing Then Return False
            SyncLock objPropagationLock
                Dim lstRoute As List(Of RMSnode) = objRouting.ComputeRoute(strSiteCallsign, strHybridRMS, False, 200, -1, Nothing, UnreachableRMSList(True, True), BusyFrequencyList(), Nothing, intMaxStartDelay)
                Return lstRoute IsNot Nothing AndAlso lstRoute.Count >= 2
            End SyncLock
        Catch ex As Exception
            Exception("[CanReachHybridNow] " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the propagation tables hold any radio path to a hybrid RMS that starts within
    ''' intMaxStartDelay minutes, whatever is busy or unreachable at the moment.
    ''' </summary>
    Public Function CanReachHybridEver(ByVal intMaxStartDelay As Integer) As Boolean
        Try
            If objRouting Is Nothing Then Return False
            SyncLock objPropagationLock
                Dim lstRoute As List(Of RMSnode) = objRouting.ComputeRoute(strSiteCallsign, strHybridRMS, False, 200, -1, Nothing, Nothing, Nothing, Nothing, intMaxStartDelay)
                Return lstRoute IsNot Nothing AndAlso lstRoute.Count >= 2
            End SyncLock
        Catch ex As Exception
            Exception("[CanReachHybridEver] " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The RMS radio-only messages may be forwarded to: with "Radio-only Forward to selected RMS"
    ''' every known RMS not on the blocked list, otherwise Nothing (any RMS).
    ''' </summary>
    Public Function GetAllowedRadioOnlyRMS() As List(Of String)
        If Not blnRoForwardToSelectedRMS OrElse objRouting Is Nothing Then Return Nothing
        Dim lstAllowed As New List(Of String)
        For Each strRMS As String In objRouting.GetRMSList(strServiceCodes)
            If Not lstExcludedRMS.Contains(strRMS) Then lstAllowed.Add(strRMS)
        Next
        Return lstAllowed
    End Function

    ''' <summary>
    ''' True when the connected RMS is on the best route for a message to strDestination
    ''' (objRouting.UseConnectedRMS); strDecisionDetails says why.
    ''' </summary>
    Public Function ConnectedRouteTest(ByVal strConnectedRMS As String, ByVal strSource As String, ByVal strDestination As String,
                                       ByVal blnOnlyAutoForward As Boolean, ByRef strDecisionDetails As String, ByVal intMessageSize As Integer,
                                       ByVal intHourOfDay As Integer, ByVal lstPreviousPath As List(Of BlockClass), ByVal lstExcludeFirst As List(Of BlockClass)) As Boolean
        Dim blnUse As Boolean = False
        strDecisionDetails = ""
        Try
            If objRouting Is Nothing Then
                strDecisionDetails = "Use=False Reason=No routing information"
                Return False
            End If
            SyncLock objPropagationLock
                blnUse = objRouting.UseConnectedRMS(strConnectedRMS, strSource, strDestination, blnOnlyAutoForward, strDecisionDetails, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst)
            End SyncLock
            RoutingLog("Connected route decision for " & strDestination & " through " & strConnectedRMS & ": " & strDecisionDetails, False)
        Catch ex As Exception
            Exception("[ConnectedRouteTest] " & ex.Message, False)
        End Try
        Return blnUse
    End Function

    ''' <summary>
    ''' Queues a recipient's RMS for objRouting.AddSupplementalMPS, which rewrites a file; a
    ''' background thread (thrAddSupplementalMPS) works the queue off.
    ''' </summary>
    Public Sub QueueAddSupplementalMPS(ByVal strRecipient As String, ByVal strRMS As String, ByVal blnForceAdd As Boolean)
        Try
            queSupplementalMPS.Enqueue(New Object() {strRecipient, strRMS, blnForceAdd})
            SyncLock queSupplementalMPS.SyncRoot
                If thrAddSupplementalMPS Is Nothing OrElse Not thrAddSupplementalMPS.IsAlive Then
                    thrAddSupplementalMPS = New System.Threading.Thread(AddressOf AddSupplementalMPSThread)
                    thrAddSupplementalMPS.IsBackground = True
                    thrAddSupplementalMPS.Name = "AddSupplementalMPS"
                    thrAddSupplementalMPS.Start()
                End If
            End SyncLock
        Catch ex As Exception
            Exception("[QueueAddSupplementalMPS] " & ex.Message, False)
        End Try
    End Sub

    Private Sub AddSupplementalMPSThread()
        Try
            Do While queSupplementalMPS.Count > 0 And Not blnProgramClosing
                Dim objItem() As Object = CType(queSupplementalMPS.Dequeue(), Object())
                If objRouting Is Nothing Then Continue Do
                SyncLock objPropagationLock
                    objRouting.AddSupplementalMPS(CStr(objItem(0)), CStr(objItem(1)), CBool(objItem(2)))
                End SyncLock
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is System.Threading.ThreadAbortException Then Exception("[AddSupplementalMPSThread] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Co-located RMS"
    ''' <summary>
    ''' The co-located RMS entry (ini "CoLocatedRMS") for a callsign, Nothing when there is none.
    ''' </summary>
    Public Function FindCoLocatedRMS(ByVal strCallsign As String) As clsCoLocatedRMS
        If dicCoLocatedRMS Is Nothing OrElse String.IsNullOrEmpty(strCallsign) Then Return Nothing
        For Each objEntry As KeyValuePair(Of String, clsCoLocatedRMS) In dicCoLocatedRMS
            If String.Equals(objEntry.Key, strCallsign.Trim, StringComparison.OrdinalIgnoreCase) Then Return objEntry.Value
        Next
        Return Nothing
    End Function

    Public Function IsCoLocatedRMS(ByVal strCallsign As String) As Boolean
        Return blnEnableCoLocatedRMS AndAlso FindCoLocatedRMS(strCallsign) IsNot Nothing
    End Function
#End Region

#Region "Connection counters"
    Public Sub IncrementHFconnections()
        System.Threading.Interlocked.Increment(intHFconnections)
    End Sub

    ''' <summary>
    ''' The main timer resets the count to 0 when no user is listed, so it never goes below 0.
    ''' </summary>
    Public Sub DecrementHFconnections()
        If System.Threading.Interlocked.Decrement(intHFconnections) < 0 Then System.Threading.Interlocked.Exchange(intHFconnections, 0)
    End Sub
#End Region

#Region "RMS history"
    ''' <summary>
    ''' Publishes this site's call history with one station as an MQTT "RMSHistory" relay report, its
    ''' ChannelStats as JSON in Json (queued through LogRelayEvent, sent to winlink/programs/relay).
    ''' </summary>
    Public Sub ReportRmsHistory(ByVal strCallsign As String)
        Try
            If Not blnLogViaMQTT OrElse objRouting Is Nothing OrElse objLocalDatabase Is Nothing Then Exit Sub
            For Each objChannel As ChannelStats In objRouting.GetCallHistory(strSiteCallsign)
                If String.Equals(objChannel.strOtherCallsign, strCallsign, StringComparison.OrdinalIgnoreCase) Then
                    Dim objReport As New WinlinkMQTT.RelayReport
                    objReport.Action = "RMSHistory"
                    objReport.Json = WinlinkInterop.JsonSerializer(Of ChannelStats).Serialize(objChannel)
                    objLocalDatabase.LogRelayEvent("relay", WinlinkInterop.JsonSerializer(Of WinlinkMQTT.RelayReport).Serialize(objReport))
                    Exit For
                End If
            Next
        Catch ex As Exception
            Exception("[ReportRmsHistory] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores another station's "RMSHistory" report in the routing call history. Our own reports
    ''' come back from the broker and are skipped; without "All Call History Reports" only reports
    ''' from known RMS of our service codes, or about calls to us, are kept.
    ''' </summary>
    Public Sub UpdateRmsHistory(ByVal objReport As WinlinkMQTT.RelayReport)
        Try
            If objReport Is Nothing OrElse objRouting Is Nothing OrElse String.IsNullOrEmpty(objReport.Json) Then Exit Sub
            Dim objChannel As ChannelStats = WinlinkInterop.JsonSerializer(Of ChannelStats).DeSerialize(objReport.Json)
            If objChannel Is Nothing OrElse String.Equals(objChannel.strReportingCallsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            If Not blnStoreAllCallHistoryReports AndAlso Not String.Equals(objChannel.strOtherCallsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase) Then
                SyncLock objPropagationLock
                    If Not objRouting.GetRMSList(strServiceCodes).Contains(objChannel.strReportingCallsign) Then Exit Sub
                End SyncLock
            End If
            objRouting.StoreChannelStats(objChannel)
        Catch ex As Exception
            Exception("[UpdateRmsHistory] " & ex.Message, False)
        End Try
    End Sub
#End Region

End Module
