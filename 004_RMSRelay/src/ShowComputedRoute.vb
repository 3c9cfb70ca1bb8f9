' Shows, in a form, the forwarding route currently computed for one message, hop by hop, followed
' by an estimated UTC arrival time. The constructor stores the message ID. The Load handler works
' out the destination, falling back to CMS when none is encoded in the ID, and stops early if the
' routing object does not know that destination. Otherwise it calls ComputeMessageRoute, which
' collects the message's constraints and then calls the shared routing object while holding
' objPropagationLock. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports RoutingLib

Public Class ShowComputedRoute
    ''' <summary>
    ''' Assigned once in the constructor and read by the Load handler and by ComputeMessageRoute.
    ''' </summary>
    Dim strMessageID As String

    Public Sub New(strMessageIDarg As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strMessageID = strMessageIDarg

    End Sub
    Private Sub ShowComputedRoute_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strRMSDestination As String
        Dim lstComputedRoute As List(Of RMSnode)

        ' The wait cursor is reset on both exit paths, at the early Exit Sub and at the end.
        Me.Cursor = Cursors.WaitCursor
        strRMSDestination = GetMidRMS(strMessageID)
        If strRMSDestination = "" Then
            strRMSDestination = "CMS"
        End If
        Me.Text = "Computed Route for " & strMessageID & " to " & strRMSDestination
        txtComputedRoute.Text = "----  Computed Route for " & strMessageID & " to " & strRMSDestination & "  ----" & vbCrLf & vbCrLf

        If objRouting.VerifyRMSCallsign(strRMSDestination) = False Then
            txtComputedRoute.AppendText("The destination MPS, " & strRMSDestination & ", is not known by this RMS.  So no route is possibe." & vbCrLf)
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        'Compute the current route
        lstComputedRoute = ComputeMessageRoute(strMessageID)
        ' The route includes both this station and the destination, so at least two nodes are
        ' needed to form even one hop.
        If lstComputedRoute Is Nothing OrElse lstComputedRoute.Count < 2 Then
            txtComputedRoute.AppendText("There is no available route to the destination, " & strRMSDestination & vbCrLf & vbCrLf)
        Else
            Dim intNum As Integer = lstComputedRoute.Count
            Dim rmsSource, rmsDestination As RMSnode
            Dim strDelay As String
            Dim intMinutes, intHours, intDays As Integer
            Dim strLastDestination As String = strRMSDestination
            Dim dblETA As Double = 0
            ' Each pass pairs consecutive nodes, and the hop's frequency, quality, mode and delay
            ' are all read from the receiving node of the pair.
            For i As Integer = 0 To intNum - 2
                rmsSource = lstComputedRoute.Item(i)
                rmsDestination = lstComputedRoute.Item(i + 1)
                ' This is overwritten on every hop, so after the loop it holds the last node's
                ' delay, which becomes the ETA offset in minutes.
                dblETA = rmsDestination.m_dblDelay
                ' Adding 0.2 before Convert.ToInt32 rounds to the nearest whole minute. For
                ' example, 1530.4 becomes 1531, which gives 31 minutes, 25 total hours, 1 hour and
                ' 1 day, shown as "1:01:31".
                Dim intTotalMinutes As Integer = Convert.ToInt32(rmsDestination.m_dblDelay + 0.2)
                intMinutes = intTotalMinutes Mod 60
                Dim intTotalHours As Integer = intTotalMinutes \ 60
                intHours = intTotalHours Mod 24
                intDays = intTotalHours \ 24
                ' The days field is only shown when the delay reaches 24 hours; shorter delays use
                ' HH:MM.
                If intDays > 0 Then
                    strDelay = intDays.ToString & ":" & intHours.ToString("D2") & ":" & intMinutes.ToString("D2")
                Else
                    strDelay = intHours.ToString("D2") & ":" & intMinutes.ToString("D2")
                End If
                Dim strPactor As String = PactorLevelToText(rmsDestination.m_intPactorMode)
                txtComputedRoute.AppendText(rmsSource.m_strCallsign & " --> " & rmsDestination.m_strCallsign & "  (Freq. = " & rmsDestination.m_dblFreq.ToString("F3") & " MHz, Quality = " & rmsDestination.m_intPathQuality.ToString & ", Reliability = " & rmsDestination.m_intPathReliability.ToString & ", " & strPactor & ", Total transit time = " & strDelay & ")" & vbCrLf)
                strLastDestination = rmsDestination.m_strCallsign
            Next i
            Dim dtmETA As Date = Date.UtcNow.AddMinutes(dblETA)
            Dim strETA As String = dtmETA.ToString("yyyy-MM-dd HH:mm")
            txtComputedRoute.AppendText(vbCrLf & "Estimated time of arrival at " & strLastDestination & " = " & strETA & " (UTC)" & vbCrLf & vbCrLf)
        End If

        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Returns Nothing when the message is not in the local database. It can also return whatever
    ''' ComputeRoute gives back, and the caller treats Nothing and lists with fewer than two nodes
    ''' the same way.
    ''' </summary>
    Private Function ComputeMessageRoute(strMessageId As String) As List(Of RMSnode)
        'Purpose: Compute the forwarding route for the specified message.
        'Returns the list of RMSnodes in the computed route, including the source node (this RMS) and the destination node.

        Dim strRMSDestination As String = GetMidRMS(strMessageId)
        Dim localMessage As LocalMessage = objLocalDatabase.GetLocalMessage(strMessageId)
        If localMessage Is Nothing Then
            Return Nothing
        End If

        Dim strBaseMid As String = GetBaseMid(strMessageId)
        Dim strForwarding As String = GetMidForwarding(strMessageId)
        Dim bHFOnly As Boolean = (strForwarding = strHFOnlyFlag)
        Dim RMSRouteList As List(Of RMSnode) = Nothing

        Dim intHoldingTimeMin As Integer = GetMessageHoldingTime(strMessageId)
        Dim lstForbiddenSimplexLinks As List(Of BlockClass) = RMSPathToList(localMessage.RMSPath)
        Dim AutoForward As Boolean = localMessage.AutoForward
        Dim lstUnreachableCalls As List(Of BlockClass) = UnreachableRMSList(True)
        Dim lstBusyFrequencies As List(Of BlockClass) = BusyFrequencyList()

        'Get an updated RMS list & compute the best route
        SyncLock objPropagationLock
            ' Both an empty destination and CMS are routed to "CMS" and restricted to lstRMStoCMS.
            ' Any other destination is restricted to GetAllowedRadioOnlyRMS instead.
            If strRMSDestination <> "" And strRMSDestination <> "CMS" Then
                'Some stations cannot reach a CMS and therefore cannot forward to the CMS.
                RMSRouteList = objRouting.ComputeRoute(strSiteCallsign, strRMSDestination, AutoForward, localMessage.CompressedSize, -1,
                                                       lstForbiddenSimplexLinks, lstUnreachableCalls, lstBusyFrequencies, GetAllowedRadioOnlyRMS(), -1)
            Else
                RMSRouteList = objRouting.ComputeRoute(strSiteCallsign, "CMS", AutoForward, localMessage.CompressedSize, -1,
                                                       lstForbiddenSimplexLinks, lstUnreachableCalls, lstBusyFrequencies, lstRMStoCMS, -1)
            End If
        End SyncLock

        Return RMSRouteList
    End Function
End Class
