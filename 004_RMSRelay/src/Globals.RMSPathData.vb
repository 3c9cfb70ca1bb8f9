Option Compare Text
Option Strict On

Imports System.Globalization
Imports System.Threading
Imports WinlinkInterop
Imports nsoftware.IPWorks
Imports RoutingLib



Partial Public Module Globals

#Region " RMS Path Data "
    ''' <summary>
    ''' Keeps per-callsign records of outer stations that failed to connect or reported busy, in
    ''' shared module-level dictionaries, and turns them into hold-off times and exclusion lists for
    ''' route choice. RecordUnreachableRMS and AllowRMSRetry update these records and
    ''' RecordRechableRMS deletes them. RMSHoldTime and BusyTimeRemaining work out the seconds left
    ''' from failure counts, timestamps, configured timeouts and random jitter. UnreachableRMSList
    ''' and BusyFrequencyList merge those results with static and temporary blocks into BlockClass
    ''' lists, which AddExcludeItem keeps free of duplicates and CheckExcludeItem queries. Other
    ''' helpers parse relay paths and fixed-format timestamps, and turn Maidenhead locators or
    ''' coordinates into range and bearing. Because of Option Compare Text, every string comparison
    ''' made with = or &lt;&gt; ignores case.
    ''' </summary>
    Public strSiteCallsign As String                                                        ' i.e. N0CALL-2
    Public strGridSquare As String                                                          ' my grid square

    Public objConnectionTracking As ConnectionTracking                                      ' Busy advice received from RMS



    ' Busy avoidance configuration


#End Region

#Region " Private Subs "


    ''' <summary>
    ''' Each call counts one more failure for the callsign and stamps the failure time in UTC, and
    ''' RMSHoldTime derives the hold from that record. A strCaller of "*" suppresses the routing log
    ''' lines, but the event is still reported, with an empty hold time.
    ''' </summary>
    Public Sub RecordUnreachableRMS(strCallsign As String, Optional intRetrySeconds As Integer = 0, Optional strCaller As String = "", Optional strSource As String = "", Optional strContext As String = "", Optional blnAddRetryJitter As Boolean = False)
        'Record that an outer RMS is not reachable.
        'We keep track of the number of failures and calculate when the next attempt should be allowed.

        If strCallsign Is Nothing Then Exit Sub
        If strCallsign = "" Then Exit Sub

        Dim strHoldTime As String = ""
        Dim objRecord As structUnreachableRMS
        Dim strEvent As String
        Dim blnTargetIsLocal As Boolean

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            objRecord = dicUnreachableRMS(strCallsign)
            objRecord.intFailureCount += 1
            ' Clearing the retry flag cancels any earlier AllowRMSRetry, so RMSHoldTime counts
            ' this hold again.
            objRecord.blnEnableRetry = False
            objRecord.dttLastFailure = Date.UtcNow
            ' Jitter is replaced on each failure, not added to. A call without blnAddRetryJitter
            ' resets it to zero.
            objRecord.intRetryJitterSeconds = If(blnAddRetryJitter, GenerateRetryJitterSeconds(), 0)
            ' The retry override only ever grows: a stored 300 stays when a later call passes 120
            ' or the default 0.
            If intRetrySeconds > objRecord.intRetrySeconds Then objRecord.intRetrySeconds = intRetrySeconds
            dicUnreachableRMS(strCallsign) = objRecord

            If strCaller <> "*" Then
                ' RMSHoldTime reads the record stored just above, so the logged hold already
                ' includes this failure; dividing by 60 logs it in minutes.
                strHoldTime = FormatDouble(RMSHoldTime(strCallsign) / 60, 0, 1, False)
                RoutingLog("Mark station unreachable: " & strCallsign & " Failures=" &
                           objRecord.intFailureCount.ToString & " Hold time=" & strHoldTime & " Retry jitter=" &
                           objRecord.intRetryJitterSeconds.ToString & " seconds " & strCaller, True)
            Else
                ' don't get caught in a logging loop
            End If
        Else
            ' this is a new unreachable RMS
            objRecord = New structUnreachableRMS()
            objRecord.strCallsign = strCallsign
            objRecord.intFailureCount = 1
            ' For a new record the caller's value is taken as given. A value of 0 leaves
            ' RMSHoldTime on the configured unreachable timeouts.
            objRecord.intRetrySeconds = intRetrySeconds
            objRecord.intRetryJitterSeconds = If(blnAddRetryJitter, GenerateRetryJitterSeconds(), 0)
            ' The first-failure time is set only here; later failures change only dttLastFailure.
            objRecord.dttFirstFailure = Date.UtcNow
            objRecord.dttLastFailure = Date.UtcNow
            objRecord.blnEnableRetry = False
            dicUnreachableRMS(strCallsign) = objRecord

            If strCaller <> "*" Then
                strHoldTime = FormatDouble(RMSHoldTime(strCallsign) / 60, 0, 1, False)
                RoutingLog("Mark station unreachable: " & strCallsign & " Failures=1, Hold time=" & strHoldTime & " Retry jitter=" & objRecord.intRetryJitterSeconds.ToString & " seconds " & strCaller, True)
            Else
                ' don't get caught in logging loop
            End If
        End If

        ' When strCaller was "*", strHoldTime is still empty here, because the hold is only
        ' computed for logging.
        strEvent = "Hold time=" & strHoldTime & ", Failures=" & objRecord.intFailureCount.ToString & ", RetryJitterSeconds=" & objRecord.intRetryJitterSeconds.ToString
        If strSource <> "" Then strEvent &= ", Source=" & strSource
        If strContext <> "" Then strEvent &= ", Context=" & strContext
        strEvent &= ", CoLocated=" & IsCoLocatedRMS(strCallsign).ToString
        strEvent &= ", LocalBase=" & strBaseCallsign
        ' The target counts as local when it matches either the base or the site callsign,
        ' ignoring case.
        blnTargetIsLocal = String.Equals(strCallsign, strBaseCallsign, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(strCallsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase)
        strEvent &= ", TargetIsLocal=" & blnTargetIsLocal.ToString
        If strCaller <> "" AndAlso strCaller <> "*" Then strEvent &= ", Reason=" & strCaller
        ReportEvent("UnreachableRMS", "", strCallsign, "", "", strEvent, "", "", "", "")

        ' Because we have now marked this one to be ignored, we will also automatically
        ' ignore it for busy avoidance
        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim objBusy As structBusyRMS
            objBusy = dicBusyRMS(strCallsign)
            ' Only a busy record already released for retry has its flags cleared, which puts it
            ' back under BusyTimeRemaining's hold. The ignore time is restamped in every case,
            ' which restarts the intRMSIgnoreMinutes clock in RMSHoldTime.
            If objBusy.blnEnableBusyRetry Then
                objBusy.blnEnableBusyRetry = False
                objBusy.blnIgnoreBusy = False
            End If
            objBusy.dttLastBusyIgnoreTime = Date.UtcNow
            dicBusyRMS(strCallsign) = objBusy
        End If

        ' because of the above, we don't need to ForceSort connectionqueue
        ForceRMStoCMSCheck()

    End Sub

    ''' <summary>
    ''' Takes 4 random bytes as an unsigned 32-bit value and redraws while the value lies in the
    ''' partial block above the last whole multiple of 601. This makes every result from 0 to 600
    ''' equally likely.
    ''' </summary>
    Public Function GenerateRetryJitterSeconds() As Integer
        ' returns a random number of seconds between 0 and 600, or 0 if the random number generator fails

        Dim intMod As Long = 601                                                 ' also strip out negatives
        ' 4294967296 Mod 601 is 128, so the limit is 4294967168; a draw of 4294967200 is discarded
        ' and drawn again.
        Dim intLimit As Long = 4294967296L - 4294967296L Mod intMod
        Dim intValue As Long

        Try
            Using rng As New Security.Cryptography.RNGCryptoServiceProvider()
                Dim randomNumber As Byte() = New Byte(3) {}

                Do
                    rng.GetBytes(randomNumber)
                    ' ToUInt32 always gives a non-negative value, and a Long holds its whole
                    ' range.
                    intValue = BitConverter.ToUInt32(randomNumber, 0)
                Loop While intValue >= intLimit
            End Using
        Catch ex As Security.Cryptography.CryptographicException
            RoutingLog("Unable to generate retry jitter: " & ex.Message, False)
            ' A generator failure gives zero jitter instead of stopping the caller, so the hold
            ' falls back to its unjittered length.
            Return 0
        End Try

        Return CInt(intValue Mod intMod)

    End Function


    ''' <summary>
    ''' Deletes both the unreachable and the busy record, so a later failure starts counting again
    ''' from one. Only the unreachable removal is reported as an event. ForceMessageQueueScan runs
    ''' whether or not held messages are released.
    ''' </summary>
    Public Sub RecordRechableRMS(strCallsign As String, blnReleaseMessages As Boolean, strReason As String)
        ' Records the reachability of a given RMS, and reports for Mail Room if we believe
        ' we have a choice of RMS.

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            dicUnreachableRMS.Remove(strCallsign)
            RoutingLog("Station now reachable: " & strCallsign & " (" & strReason & ")", True)
            ReportEvent("ReachableRMS", "", strCallsign, "", "", "Reachable due to " & strReason, "", "", "", "")  ' RMS-Relay->Events->Custom event
        End If

        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim objBusy As structBusyRMS
            objBusy = dicBusyRMS(strCallsign)
            RoutingLog("Station no longer busy: " & strCallsign & " (" & objBusy.strFrequency & ") " & strReason, True)
            dicBusyRMS.Remove(strCallsign)
        End If

        ForceRMStoCMSCheck()

        If blnReleaseMessages Then ReleaseAllHeldMessagesForRMS(strCallsign)
        ForceMessageQueueScan()

    End Sub
    ''' <summary>
    ''' Unlike RecordRechableRMS, this keeps both records and their failure counts and only flags
    ''' them for retry. A failure after the retry continues the count, e.g. from two to three, which
    ''' raises the unreachable hold to 3600 seconds.
    ''' </summary>
    Public Sub AllowRMSRetry(strCallsign As String, Optional strCaller As String = "")
        ' Allows RMS to be retried now.

        If strCallsign Is Nothing Then Exit Sub
        If strCallsign = "" Then Exit Sub
        Dim objUnreachable As structUnreachableRMS
        Dim objBusy As structBusyRMS

        ' Timeout marked as unreachable
        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            objUnreachable = dicUnreachableRMS(strCallsign)

            ' The last-failure time is moved two seconds into the past on every call, even when
            ' retry was already enabled.
            objUnreachable.dttLastFailure = Date.UtcNow.AddSeconds(-2)
            ' While this flag is set, RMSHoldTime skips the unreachable hold and
            ' RMSUnreachableCount reports 0. The next RecordUnreachableRMS clears it.
            If objUnreachable.blnEnableRetry = False Then
                objUnreachable.blnEnableRetry = True
                If strCaller <> "*" Then RoutingLog("Allow unreachable RMS to be retried: " & strCallsign & " " & strCaller, True)
            End If
            dicUnreachableRMS(strCallsign) = objUnreachable
        End If

        ' Timeout marked as busy
        If dicBusyRMS.ContainsKey(strCallsign) Then
            objBusy = dicBusyRMS(strCallsign)
            ' A busy record is only rewritten and logged when it was not already released.
            ' blnIgnoreBusy is left as it was.
            If objBusy.blnEnableBusyRetry = False Then
                objBusy.blnEnableBusyRetry = True

                ' Stamping the ignore time restarts the wait before RMSHoldTime will release this
                ' station again by itself.
                objBusy.dttLastBusyIgnoreTime = Date.UtcNow

                dicBusyRMS(strCallsign) = objBusy
                If strCaller <> "*" Then RoutingLog("Allow busy RMS to be retried: " & strCallsign & " (" & objBusy.strFrequency & ") " & strCaller, True)
            End If
        End If

        ForceMessageQueueScan()
        ForceRMStoCMSCheck()

    End Sub
    ''' <summary>
    ''' A released record counts as not busy and returns -1, like a missing one. Otherwise the
    ''' minutes since the first busy report are rounded by CInt, so 14.7 minutes gives 15.
    ''' </summary>
    Public Function RMSBusyMinutes(strCallsign As String) As Integer
        ' Return the number of minutes since first busy on this RMS, or -1 if not busy

        Dim objBusy As structBusyRMS
        Dim tsBusy As TimeSpan
        Dim intBusyMinutes As Integer = -1

        If dicBusyRMS.ContainsKey(strCallsign) Then
            objBusy = dicBusyRMS(strCallsign)
            If objBusy.blnEnableBusyRetry = True Then
                'not busy any more, but waiting to be cleared from the list - ignore it
                intBusyMinutes = -1
            Else
                tsBusy = Date.UtcNow.Subtract(objBusy.dttFirstFailure)
                intBusyMinutes = CInt(tsBusy.TotalMinutes)
            End If
        End If

        Return intBusyMinutes

    End Function

    ''' <summary>
    ''' A missing record and one released for retry both return 0.
    ''' </summary>
    Public Function RMSBusyFailures(strCallsign As String) As Integer
        ' Return the number of times we have failed on this RMS due to busy
        Dim objBusy As structBusyRMS
        Dim intBusyFailures As Integer = 0

        If dicBusyRMS.ContainsKey(strCallsign) Then
            objBusy = dicBusyRMS(strCallsign)
            If objBusy.blnEnableBusyRetry = True Then
                'not busy any more, but waiting to be cleared
                intBusyFailures = 0
            Else
                intBusyFailures = objBusy.intFailureCount
            End If
        Else
            'clearly we don't keep failure counts any more. This is sort of right...
            intBusyFailures = 0
        End If

        Return intBusyFailures

    End Function

    ''' <summary>
    ''' Works out the unreachable hold from the failure count and the busy hold from
    ''' BusyTimeRemaining, and returns the larger. The call can change state, because a busy station
    ''' held for too long is released here.
    ''' </summary>
    Public Function RMSHoldTime(strCallsign As String) As Double
        ' Return the number of seconds until the given unreachable outer RMS should be tried again.
        Dim dblHoldSeconds As Double = 0                              ' remaining seconds to hold for

#Region " Unreachable Hold Time "
        'this is generally set because the RMS was found to be unreachable
        'add the dictionary entry to reflect the time to hold
        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            Dim objRecord As structUnreachableRMS
            Dim tsHold As TimeSpan
            Dim dblTimeIntoHold As Double
            Dim intNewHold As Integer
            Dim intUnreachableCount As Integer

            objRecord = dicUnreachableRMS(strCallsign)

            'check whether this is enabled for retry
            'if not, calculate the hold time, otherwise we skip it and check for busy hold
            If objRecord.blnEnableRetry = False Then

                tsHold = Date.UtcNow.Subtract(objRecord.dttLastFailure)

                'set the delay for repeated failure

                intUnreachableCount = objRecord.intFailureCount
                If intUnreachableCount >= 8 Then
                    intNewHold = 7200                                             ' 2 hours (> the timeout period in RMS)
                ElseIf intUnreachableCount >= 3 Then
                    intNewHold = 3600                                             'seconds
                Else
                    ' With a base of 300 and an increment of 300, a second failure gives 300 + 1 *
                    ' 300 = 600 seconds. A non-zero intRetrySeconds replaces this, but only for
                    ' the first two failures.
                    intNewHold = intUnreachableBaseTimeout + (objRecord.intFailureCount - 1) * intUnreachableIncTimeout
                    If objRecord.intRetrySeconds <> 0 Then intNewHold = objRecord.intRetrySeconds
                End If
                ' Jitter is added in every band, so a third failure with 120 seconds of jitter
                ' holds for 3720 seconds.
                intNewHold += objRecord.intRetryJitterSeconds
                dblTimeIntoHold = tsHold.TotalSeconds
                ' The hold counts from the last failure: with a 720-second hold and a failure 200
                ' seconds ago, 520 seconds remain. Once the hold is over, the result stays at 0.
                dblHoldSeconds = intNewHold - dblTimeIntoHold
                If dblHoldSeconds < 0 Then dblHoldSeconds = 0
            End If
        End If

#End Region

#Region " Busy Hold Time "
        'see if we need to hold off because of a repeated busy report
        'add the dictionary entry to reflect the time to hold
        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim objBusy As structBusyRMS
            objBusy = dicBusyRMS(strCallsign)
            Dim dblBusyRemaining As Double

            ' see if is in the busy hold period (ignore if enabled for retry)
            If objBusy.blnEnableBusyRetry = False Then
                ' BusyTimeRemaining draws a new random part on each call, so this value can differ
                ' between calls for the same record.
                dblBusyRemaining = BusyTimeRemaining(objBusy)
                If dblBusyRemaining > 0 Then
                    ' we want to see if this has gone on long enough that we should just
                    ' force a failure here to avoid tying things up indefinitely

                    If intIgnoreBusyMin > 0 Then
                        ' busy avoidance is enabled

                        '2. check for time criteria
                        'has this busy RMS been failing for longer than the ignore time?
                        'e.g. if we are picky for 15 minutes, then retry each RMS after 15 minutes 
                        Dim intRMSIgnoreMinutes = intIgnoreBusyMin + 5 * (objBusy.intFailureCount - 1)
                        ' The limit grows by 5 minutes for each extra busy report. With
                        ' intIgnoreBusyMin of 15 and three reports it is 15 + 5 * 2 = 25, and
                        ' release needs 25 minutes since the first report and 25 since the last
                        ' release stamp.
                        Dim intDurationBusy As Integer = CInt(Date.UtcNow.Subtract(objBusy.dttFirstFailure).TotalMinutes)
                        Dim intTryAgainMinutes = CInt(Date.UtcNow.Subtract(objBusy.dttLastBusyIgnoreTime).TotalMinutes)
                        If intDurationBusy >= intRMSIgnoreMinutes And
                        intTryAgainMinutes >= intRMSIgnoreMinutes Then
                            ' might have been busy for too long, so allow a retry
                            objBusy.blnEnableBusyRetry = True
                            ' Setting both flags together is what makes IgnoreBusy return True.
                            ' The write-back makes BusyTimeRemaining return 0 for this station
                            ' from now on.
                            objBusy.blnIgnoreBusy = True
                            objBusy.dttLastBusyIgnoreTime = Date.UtcNow
                            dicBusyRMS(strCallsign) = objBusy
                            RoutingLog("Ignore busy for " & strCallsign &
                                       " because busy time of " & intDurationBusy.ToString &
                                       " >= ignore busy limit of " & intRMSIgnoreMinutes.ToString, False)
                            dblBusyRemaining = 0
                        End If
                    End If

                    ' The busy hold is used only when it is longer than the unreachable hold
                    ' worked out above.
                    If dblBusyRemaining > dblHoldSeconds Then dblHoldSeconds = dblBusyRemaining
                End If
            End If
        End If
#End Region

        Return dblHoldSeconds

    End Function

    ''' <summary>
    ''' Like RMSBusyFailures, a record released by AllowRMSRetry reports 0, although its stored
    ''' count is kept for the next failure.
    ''' </summary>
    Public Function RMSUnreachableCount(strCallsign As String) As Integer
        ' Return the number of times we have marked this RMS as being unreachable
        Dim objUnreachable As structUnreachableRMS
        Dim intFailures As Integer = 0

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            objUnreachable = dicUnreachableRMS(strCallsign)
            If objUnreachable.blnEnableRetry = True Then
                'not unreachable any more, but waiting to be cleared
                intFailures = 0
            Else
                intFailures = objUnreachable.intFailureCount
            End If
        Else
            'clearly we don't keep failure counts any more. This is sort of right...
            intFailures = 0
        End If

        Return intFailures

    End Function

    ''' <summary>
    ''' Merges five sources into one list, in this order: static exclusions, unexpired temporary
    ''' blocks, unreachable holds, busy holds and tracked busy stations. AddExcludeItem keeps one
    ''' entry per item, so the first source sets the reason and the longest delay wins. A callsign
    ''' that is both excluded and unreachable for 3600 seconds keeps Excluded with 166.65 minutes.
    ''' </summary>
    Public Function UnreachableRMSList(Optional blnIncludeBusy As Boolean = True, Optional blnIncludeReported As Boolean = True, Optional strConnectedRMS As String = "") As List(Of BlockClass)
        ' returns list of excluded, blocked, unreachable and (optionally) busy RMS callsigns

        'OK, so it's a bit of a hack, but for the purposes of displaying the current list of
        'busy and unreachable RMS, we build a list of block class objects

        Dim lstFinal As List(Of BlockClass) = New List(Of BlockClass)

#Region " Build List of Unreachable Outer RMS "

        For Each strItem In lstExcludedRMS
            AddExcludeItem(lstFinal, strItem, BlockReason.Excluded, 9999)
        Next

        For Each kvp In dicTempBlockRMS
            ' Only blocks whose expiry is still ahead of the current UTC time are listed.
            If kvp.Value > Date.UtcNow Then
                AddExcludeItem(lstFinal, kvp.Key, BlockReason.Excluded, 9999)
            End If
        Next

        ' there should be no longer a need to clean up stale entries in this list because
        ' we automatically clean up & re-check a given RMS when it reports as busy again

        For Each kvp In dicUnreachableRMS
            'first check that timeout has expired
            Dim strCallsign As String = kvp.Key
            ' This figure also includes the busy hold when that is longer, but the entry still
            ' gets Unreachable as its reason. RMSHoldTime may write to dicBusyRMS, but it does not
            ' write to dicUnreachableRMS, the dictionary being looped over.
            Dim dblHoldTime As Double = RMSHoldTime(strCallsign)

            'if not, put entry in the list
            If dblHoldTime > 0 Then
                AddExcludeItem(lstFinal, strCallsign, BlockReason.Unreachable, dblHoldTime)
            End If
        Next
#End Region

#Region " Build List of Busy Outer RMS "
        ' When blnIncludeBusy is False, the list holds only exclusions, temporary blocks and
        ' unreachable holds.
        If blnIncludeBusy Then
            For Each kvp In dicBusyRMS
                'first check that busy hold timeout has expired
                Dim strCallsign As String = kvp.Key
                Dim objBusy = kvp.Value
                ' This is BusyTimeRemaining directly, without the intIgnoreBusyMin release that
                ' RMSHoldTime applies.
                Dim dblRemainingBusyHold As Double = BusyTimeRemaining(objBusy)
                If dblRemainingBusyHold > 0 Then
                    ' The busy report count is passed on, so the entry carries how many reports
                    ' the station has made.
                    AddExcludeItem(lstFinal, strCallsign, BlockReason.Busy, dblRemainingBusyHold, objBusy.intFailureCount)
                End If
            Next

            ' add the local list of RMS that have been reporting busy, as this is mostly
            ' used for busy avoidance decisions (i.e. we won't be taking communications
            ' challenges from these stations)

            If blnIncludeReported And objConnectionTracking IsNot Nothing Then

                ' Get list of busy RMS objects to display - no failure count, but 3 minutes each.
                ' Routing will have to query this list to see if it should be avoiding a given RMS.

                Dim lstBusy As List(Of String)

                lstBusy = objConnectionTracking.GetBusyRMS()

                For Each strCallsign In lstBusy
                    '' Don't add the RMS we are currently connected to
                    If String.Equals(strCallsign, strConnectedRMS, StringComparison.OrdinalIgnoreCase) = False Then
                        ' Tracked busy stations get a fixed 180 seconds, which AddExcludeItem
                        ' stores as 3 minutes.
                        AddExcludeItem(lstFinal, strCallsign, BlockReason.Busy, 3 * 60)
                    End If
                Next
            End If
        End If

#End Region
        Return lstFinal
    End Function

    ''' <summary>
    ''' Items are frequency strings, not callsigns, so two stations on the same frequency merge into
    ''' one entry with the longer delay.
    ''' </summary>
    Public Function BusyFrequencyList() As List(Of BlockClass)
        ' a version of the above which only returns busy frequencies (no RMS information)
        Dim lstFinal As List(Of BlockClass) = New List(Of BlockClass)
        Dim lstFrequencies As List(Of Integer)
#Region " List Busy Frequencies "

        ' add frequencies that have been specifically told by the RMS as busy
        For Each kvp In dicBusyRMS
            Dim objBusy = kvp.Value
            Dim dblRemainingBusyHold As Double = BusyTimeRemaining(objBusy)
            If dblRemainingBusyHold > 0 Then
                ' No failure count is passed, so each entry starts at the default of 1.
                AddExcludeItem(lstFinal, objBusy.strFrequency, BlockReason.Busy, dblRemainingBusyHold)
            End If
        Next

        ' add frequencies reported busy by connection tracking, 3 minutes each
        lstFrequencies = objConnectionTracking.GetBusyFrequencies()
        For Each intFrequency In lstFrequencies
            ' The tracked integer is divided by 1000 before FormatDouble turns it into the item
            ' string. It merges with an entry from above only when the two strings are equal.
            Dim strFrequency As String = FormatDouble(intFrequency / 1000, 0, 1, True)
            AddExcludeItem(lstFinal, strFrequency, BlockReason.Busy, 3 * 60)
        Next

#End Region

        Return lstFinal
    End Function

    ''' <summary>
    ''' The hold is measured from the last busy report. A released record returns 0 at once.
    ''' </summary>
    Public Function BusyTimeRemaining(objBusy As structBusyRMS) As Double
        ' objBusy.dttLastFailure is time that we set when we received the last busy from the RMS
        ' The hold period grows with the number of busy reports received from an RMS.

        Dim dblBusyHoldSecs As Double
        Dim intFailureCount As Integer

        If objBusy.blnEnableBusyRetry Then Return 0.0

        'calculate the latest busy hold period
        'as the busy count increments, wait longer and longer before trying again

        intFailureCount = objBusy.intFailureCount

        ' Counts from 5 to 8 draw 20 to 40 minutes, and counts above 8 draw 50 to 70 minutes. Rnd
        ' returns a value of at least 0 and below 1.
        If intFailureCount > 8 Then
            ' more than 8 failures - relax the timer
            dblBusyHoldSecs = 50 * 60 + (20 * 60 * Rnd())                     '50 - 70 minutes
        ElseIf intFailureCount > 4 Then
            ' more than 4 failures - slow down the retry rate
            dblBusyHoldSecs = 20 * 60 + (20 * 60 * Rnd())                     ' 20 - 40 minutes
        Else
            'first 4 failures
            dblBusyHoldSecs = intBusyBaseTimeout + (intFailureCount - 1) * intBusyIncTimeout
            ' With a base of 60 and an increment of 60, a third report holds for 60 + 2 * 60 = 180
            ' seconds plus up to 20 random seconds, so 180 to just under 200 seconds.
            dblBusyHoldSecs = dblBusyHoldSecs + (Rnd() * 20)
        End If

        Dim dblTimeSinceFail As Double = Date.UtcNow.Subtract(objBusy.dttLastFailure).TotalSeconds
        Dim dblBusyRemaining As Double = dblBusyHoldSecs - dblTimeSinceFail
        If dblBusyRemaining < 0 Then dblBusyRemaining = 0

        Return dblBusyRemaining

    End Function

    ''' <summary>
    ''' Always False when busy avoidance is off. RMSHoldTime sets blnIgnoreBusy together with the
    ''' retry flag when it releases a station, while AllowRMSRetry sets only the retry flag.
    ''' </summary>
    Public Function IgnoreBusy(strCallsign As String) As Boolean
        ' returns true if busy has been disabled for this RMS
        If intIgnoreBusyMin = 0 Or Not dicBusyRMS.ContainsKey(strCallsign) Then Return False
        Dim objBusy = dicBusyRMS(strCallsign)

        Return (objBusy.blnIgnoreBusy And objBusy.blnEnableBusyRetry)

    End Function

    ''' <summary>
    ''' Delays are stored in minutes, so they are converted back to seconds: an entry of 3 minutes
    ''' returns 180. The match ignores case, and AddExcludeItem keeps items unique, so the first
    ''' match is the only one.
    ''' </summary>
    Public Function CheckExcludeItem(strItem As String, lstExclude As List(Of BlockClass)) As Double
        ' returns remaining seconds to wait before retrying an item
        ' returns -1 if there is no block on this item

        If lstExclude Is Nothing Then Return -1

        For Each objExclude In lstExclude
            If objExclude.m_strItem = strItem Then
                Return objExclude.m_dblDelay * 60
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Takes the delay in seconds and stores it in minutes. A repeated item keeps its first reason
    ''' and takes the larger delay and failure count: 9999 seconds followed by 180 seconds leaves
    ''' 166.65 minutes.
    ''' </summary>
    Public Sub AddExcludeItem(lstExclude As List(Of BlockClass), strItem As String, enmReason As BlockReason, Optional dblDelay As Double = 9999, Optional intFailureCount As Integer = 1)
        ' does not add an excluded item if delay is set to zero
        If strItem = "" Or dblDelay <= 0 Then Exit Sub
        Dim dblMin As Double = dblDelay / 60
        For Each objExclude In lstExclude
            If objExclude.m_strItem = strItem Then
                If objExclude.m_dblDelay < dblMin Then objExclude.m_dblDelay = dblMin
                If objExclude.m_intFailureCount < intFailureCount Then objExclude.m_intFailureCount = intFailureCount
                Exit Sub
            End If
        Next

        lstExclude.Add(New BlockClass(strItem, enmReason, dblMin, intFailureCount))
    End Sub


    ''' <summary>
    ''' Each space-separated token of the form callsign@timestamp adds one hit to that callsign's
    ''' PreviousPath entry, which keeps the timestamp of its last token. For "A@t1 B@t2 A@t3" the list
    ''' holds A with a count of 2 and time t3, and B with a count of 1 and time t2.
    ''' </summary>
    Public Function RMSPathToList(strPath As String) As List(Of BlockClass)
        ' This routine takes the path received by a call from with <path>A@DATE A@DATE ... </path>
        ' into a list of BlockClass classes
        ' I can't use the RoutingLib one because of differences in DATE parsing
        ' we just use target RMS as the item, with RMS as the reason

        Dim lstReturn As List(Of BlockClass) = New List(Of BlockClass)
        Dim strCallsign As String
        Dim dtTime As Date
        Dim objBlockClass As BlockClass
        Dim blnFound As Boolean

        If strPath Is Nothing Then Return lstReturn
        ' Input shorter than four characters after trimming gives an empty list.
        If strPath.Trim.Length < 4 Then Return lstReturn

        'split apart the SP tokens
        Dim strTokens = strPath.Split(New Char() {" "c})

        For intToken = 0 To strTokens.Count - 1
            'callsign is to the left of the "@", date to the right
            Dim strBits = strTokens(intToken).Split("@"c)

            ' Tokens without exactly one "@" are skipped, including the empty tokens produced by
            ' repeated spaces.
            If strBits.Count = 2 Then
                ' The timestamp below has its periods turned into colons before an exact parse
                ' with en-US settings. A timestamp that fails to parse is replaced with the
                ' current UTC time.
                strCallsign = strBits(0)

                'date is of the form 2023-03-19-00:09:51
                If Not Date.TryParseExact(strBits(1).Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss", New CultureInfo("en-US"), DateTimeStyles.None, dtTime) Then
                    ' Use the current time
                    dtTime = Date.UtcNow
                End If

                'add callsign to the list if it is not already in the list and increment
                'the SP hit count even if already in the list, as a callsign may appear twice
                'with different SP@xxx values
                blnFound = False
                ' When a match is found, Exit For leaves objBlockClass pointing at that entry, so
                ' the increment below updates the existing item.
                For Each objBlockClass In lstReturn
                    If objBlockClass.m_enmReason = BlockReason.PreviousPath And objBlockClass.m_strItem = strCallsign Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If blnFound = False Then
                    ' New entries start at count 0 and reach 1 on the increment below. The 9999
                    ' goes straight to BlockClass, without AddExcludeItem's seconds-to-minutes
                    ' conversion.
                    objBlockClass = New BlockClass(strCallsign, BlockReason.PreviousPath, 9999, 0)
                    lstReturn.Add(objBlockClass)
                End If
                objBlockClass.m_intFailureCount += 1
                objBlockClass.m_dttTime = dtTime
            End If
        Next

        Return lstReturn

    End Function

#End Region
#Region " Function to validate the service parameters "

    '' Returns string of format yyyy-MM-dd-HH:mm:ss
    Public Function FormatStandardDate(dttTime As Date) As String
        FormatStandardDate = dttTime.ToString("yyyy-MM-dd-HH:mm:ss")
        ' In a custom format, ":" becomes the culture's time separator, so a culture that uses "."
        ' gives dots; this Replace turns them back into colons.
        FormatStandardDate = FormatStandardDate.Replace("."c, ":"c)
    End Function

    '' Parse date in format yyyy-MM-dd-HH:mm:ss, instead of using date time as it appears to have problems with time zones and regional settings
    Public Function ParseStandardDate(strDate As String) As Date

        ' With en-US, the ":" in the pattern matches a literal colon, and dots are turned into
        ' colons first, so output of FormatStandardDate from any culture parses. A failed parse
        ' returns the current UTC time instead of raising an error.
        If Not Date.TryParseExact(strDate.Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss", New CultureInfo("en-US"), DateTimeStyles.None, ParseStandardDate) Then
            ' Use the current time
            ParseStandardDate = Date.UtcNow
        End If
    End Function

    ''' <summary>
    ''' Both locators become N/S/E/W strings, are turned back into signed degrees, and go through
    ''' the same spherical calculation as the latitude/longitude overload.
    ''' </summary>
    Public Function RangeAndBearing(strFromGridSquare As String, strToGridSquare As String) As RangeBearing
        ' Returns range (in nautical miles) and bearing (in degrees from north) from point 1 to point 2 
        ' expressed as grid squares
        ' Range 1000 and bearing 0 returned if grid squares are not valid, zeros if the calculation fails

        Try
            Dim strFromLatitude As String = ""
            Dim strFromLongitude As String = ""
            Dim strToLatitude As String = ""
            Dim strToLongitude As String = ""

            ' These preset values are what the function returns when either locator fails
            ' validation.
            RangeAndBearing.intRange = 1000
            RangeAndBearing.intBearing = 0

            If GridSquareToDecimalDegrees(strFromGridSquare, strFromLatitude, strFromLongitude) = False Then
                Exit Function
            End If
            If GridSquareToDecimalDegrees(strToGridSquare, strToLatitude, strToLongitude) = False Then
                Exit Function
            End If

            ' The hemisphere letter is cut off, and Val parses the rest with a period as the
            ' decimal mark, which ConvertDoubleToString always writes. S and W make the value
            ' negative, so "51.50N" becomes 51.5 and "1.00W" becomes -1.
            Dim dblToLatitude As Double = Val(strToLatitude.Substring(0, strToLatitude.Length - 1))
            If strToLatitude.EndsWith("S") Then dblToLatitude = -dblToLatitude
            Dim dblToLongitude As Double = Val(strToLongitude.Substring(0, strToLongitude.Length - 1))
            If strToLongitude.EndsWith("W") Then dblToLongitude = -dblToLongitude
            Dim dblFromLatitude As Double = Val(strFromLatitude.Substring(0, strFromLatitude.Length - 1))
            If strFromLatitude.EndsWith("S") Then dblFromLatitude = -dblFromLatitude
            Dim dblFromLongitude As Double = Val(strFromLongitude.Substring(0, strFromLongitude.Length - 1))
            If strFromLongitude.EndsWith("W") Then dblFromLongitude = -dblFromLongitude

            Dim dblLongDiff As Double = dblToLongitude - dblFromLongitude

            ' The longitude difference is folded into -180 to 180 so the shorter way round is
            ' used: from 170 to -170, the raw -340 becomes 20.
            If dblLongDiff < -180 Then
                dblLongDiff = dblLongDiff + 360
            ElseIf dblLongDiff > 180 Then
                dblLongDiff = dblLongDiff - 360
            End If

            Dim dblAngleConvert As Double
            Dim dblRange As Double
            Dim dblTempCalc As Double
            Dim dblBearing As Double

            dblAngleConvert = 0.0174532925199433                        ' pi/180
            ' This is the cosine of the central angle between the two points, from the spherical
            ' law of cosines.
            dblRange = Math.Sin(dblFromLatitude * dblAngleConvert) * Math.Sin(dblToLatitude * dblAngleConvert) + Math.Cos(dblFromLatitude * dblAngleConvert) * Math.Cos(dblToLatitude * dblAngleConvert) * Math.Cos(dblLongDiff * dblAngleConvert)
            If dblRange > 0 Then
                ' For a positive cosine c, Atan of sqrt(1 - c^2) / c is its arccosine; the angle
                ' in degrees times 60 gives arc minutes.
                dblRange = ((180 * 60) / Math.PI) * Math.Atan(Math.Sqrt(1 - Math.Pow(dblRange, 2)) / dblRange)                          ' in nautical miles
            Else
                ' For c of zero or less, the angle is at least 90 degrees, so it is built as 90
                ' plus 90 minus the Atan form applied to -c.
                dblRange = 60 * (90 + ((180 / Math.PI) * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - Math.Pow(dblRange, 2)) / (-dblRange)))))
            End If
            dblRange = 1.8515 * dblRange

            dblTempCalc = Math.Cos(dblFromLatitude * dblAngleConvert) * Math.Tan(dblToLatitude * dblAngleConvert) - Math.Sin(dblFromLatitude * dblAngleConvert) * Math.Cos(dblLongDiff * dblAngleConvert)
            ' Atan2 of sin(dLon) and cos(lat1)tan(lat2) - sin(lat1)cos(dLon) gives the initial
            ' bearing between -180 and 180 degrees; negative results are moved into 0 to 360
            ' below.
            dblBearing = (180 / Math.PI) * Math.Atan2(Math.Sin(dblLongDiff * dblAngleConvert), dblTempCalc)
            If dblBearing < 0 Then dblBearing = 360 + dblBearing                    ' make bearing positive

            RangeAndBearing.dblRange = dblRange
            RangeAndBearing.dblBearing = dblBearing
            ' The integer copies are rounded by CInt, so a bearing of 359.6 is stored as 360.
            RangeAndBearing.intRange = CInt(dblRange)
            RangeAndBearing.intBearing = CInt(dblBearing)
        Catch
            ' Any exception leaves all four values at zero, unlike the range of 1000 returned for
            ' an invalid locator.
            RangeAndBearing.dblRange = 0.0
            RangeAndBearing.dblBearing = 0.0
            RangeAndBearing.intRange = 0
            RangeAndBearing.intBearing = 0
        End Try
    End Function
    ''' <summary>
    ''' Same calculation as the locator overload, but it takes signed degrees directly, so there is
    ''' no validation step and no early return.
    ''' </summary>
    Public Function RangeAndBearing(objFrom As Enumerations.LatitudeLongitude, objTo As Enumerations.LatitudeLongitude) As RangeBearing
        ' Returns range (in nautical miles) and bearing (in degrees from north) from point 1 to point 2 
        ' expressed as latitude/longitude
        ' Range and bearing returned as zeros if the calculation fails

        Try
            RangeAndBearing.intRange = 1000
            RangeAndBearing.intBearing = 0

            Dim dblFromLatitude As Double = objFrom.dblLatitude
            Dim dblFromLongitude As Double = objFrom.dblLongitude
            Dim dblToLatitude As Double = objTo.dblLatitude
            Dim dblToLongitude As Double = objTo.dblLongitude
            Dim dblLongDiff As Double = dblToLongitude - dblFromLongitude

            If dblLongDiff < -180 Then
                dblLongDiff = dblLongDiff + 360
            ElseIf dblLongDiff > 180 Then
                dblLongDiff = dblLongDiff - 360
            End If

            Dim dblAngleConvert As Double
            Dim dblRange As Double
            Dim dblTempCalc As Double
            Dim dblBearing As Double

            dblAngleConvert = 0.0174532925199433                        ' pi/180
            dblRange = Math.Sin(dblFromLatitude * dblAngleConvert) * Math.Sin(dblToLatitude * dblAngleConvert) + Math.Cos(dblFromLatitude * dblAngleConvert) * Math.Cos(dblToLatitude * dblAngleConvert) * Math.Cos(dblLongDiff * dblAngleConvert)
            If dblRange > 0 Then
                dblRange = ((180 * 60) / Math.PI) * Math.Atan(Math.Sqrt(1 - Math.Pow(dblRange, 2)) / dblRange)                          ' in nautical miles
            Else
                dblRange = 60 * (90 + ((180 / Math.PI) * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - Math.Pow(dblRange, 2)) / (-dblRange)))))
            End If
            dblRange = 1.8515 * dblRange

            dblTempCalc = Math.Cos(dblFromLatitude * dblAngleConvert) * Math.Tan(dblToLatitude * dblAngleConvert) - Math.Sin(dblFromLatitude * dblAngleConvert) * Math.Cos(dblLongDiff * dblAngleConvert)
            dblBearing = (180 / Math.PI) * Math.Atan2(Math.Sin(dblLongDiff * dblAngleConvert), dblTempCalc)
            If dblBearing < 0 Then dblBearing = 360 + dblBearing                    ' make bearing positive

            RangeAndBearing.dblRange = dblRange
            RangeAndBearing.dblBearing = dblBearing
            RangeAndBearing.intRange = CInt(dblRange)
            RangeAndBearing.intBearing = CInt(dblBearing)
        Catch
            RangeAndBearing.dblRange = 0.0
            RangeAndBearing.dblBearing = 0.0
            RangeAndBearing.intRange = 0
            RangeAndBearing.intBearing = 0
        End Try
    End Function

    ''' <summary>
    ''' Validates a Maidenhead locator and writes its latitude and longitude as text with hemisphere
    ''' letters. A four-character locator gives the centre of its 2 by 1 degree square, and a
    ''' six-character one the centre of its 5 by 2.5 minute subsquare.
    ''' </summary>
    Public Function GridSquareToDecimalDegrees(ByVal strGridSquare As String, ByRef strLatitude As String,
                                               ByRef strLongitude As String, Optional ByRef blnFixedLen As Boolean = False) As Boolean
        ' Returns true is grid square is valid
        ' If blnFixedLen is true, then latitudes are padded to 6 characters
        ' and longitudes to 7 characters. Values end with N | S | E | W

        Dim strError As String
        ' A rejection here returns False before the output strings are set, so callers keep
        ' whatever values they passed in.
        strError = ValidateGridSquare(strGridSquare)
        If strError <> "" Then
            Exception("[GridSquareToDecimalDegrees] " & strError & ". Gridsquare = " & strGridSquare, False)
            Return False
        End If

        Try

            Dim strValid As String
            Dim dblEastWest As Double                       ' keeps track of longitude (Positive East side of prime meridian)
            Dim dblNorthSouth As Double                     ' keeps track of latitude (Positive North side of equator)
            Dim strWorking As String

            ' Defaults are set before the detailed checks, so every later False return leaves
            ' these values in place.
            strLatitude = "00.00N"
            strLongitude = "000.00W"

            strWorking = strGridSquare.Trim.ToUpper
            If strWorking.Length < 4 Then
                Exception("[GridSquareToDecimalDegrees] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return False
            End If

            'AA11 must be two letters and two digits
            If Char.IsLetter(strWorking(0)) = False Or
                        Char.IsLetter(strWorking(1)) = False Or
                        Char.IsDigit(strWorking(2)) = False Or
                        Char.IsDigit(strWorking(3)) = False Then
                Exception("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return False
            End If

            'need to make the extended match fail
            If strWorking.Length > 4 Then
                'AA11a is too short
                If strWorking.Length < 6 Then
                    Exception("[GridSquareToDecimalDegrees] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
                'AA11aa must be two letters
                If Char.IsLetter(strWorking(4)) = False Or
                            Char.IsLetter(strWorking(5)) = False Then
                    Exception("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
            End If
            ' Subsquare letters run up to X, so the alphabet has 24 letters; field letters are
            ' looked up by index in the same string.
            strValid = "ABCDEFGHIJKLMNOPQRSTUVWX"

            ' calculate signed values for N/S and E/W
            dblNorthSouth = CInt((-100) + 10 * (1 + strValid.IndexOf(strWorking.Substring(1, 1))) + CInt(strWorking.Substring(3, 1)))
            If strValid.IndexOf(strWorking.Substring(0, 1)) < 9 Then
                dblEastWest = CInt((-200) + 20 * (1 + strValid.IndexOf(strWorking.Substring(0, 1))) + 2 * CInt(strWorking.Substring(2, 1)))
            Else
                dblEastWest = CInt(20 * (1 + strValid.IndexOf(strWorking.Substring(0, 1))) - 200 + 2 * CInt(strWorking.Substring(2, 1)))
            End If
            ' Any length other than 6 that reaches here is treated as four characters, including
            ' longer locators that passed the letter checks.
            If strWorking.Length <> 6 Then
                'if four characters entered assume centre of locator
                dblNorthSouth = dblNorthSouth + 0.5
                ' Adding half a square, 0.5 degree north and 1 degree east, moves to its centre:
                ' IO91 becomes 51.5 and -1.
                dblEastWest = dblEastWest + 1
            Else
                ' Each subsquare is 2.5 minutes of latitude by 5 minutes of longitude, and these
                ' offsets point to its centre. For IO91wm, m adds (2.5 * 13 - 1.25) / 60 = 0.5208
                ' and w adds (-2.5 + 5 * 23) / 60 = 1.875, giving 51.5208 and -0.125.
                dblNorthSouth = dblNorthSouth + ((2.5 * (1 + strValid.IndexOf(strWorking.Substring(5, 1))) - 1.25) / 60)
                dblEastWest = dblEastWest + ((-2.5 + 5 * (1 + strValid.IndexOf(strWorking.Substring(4, 1)))) / 60)
            End If

            ' convert to text string and append N/S/E/W
            If dblNorthSouth < 0 Then
                ' The sign moves into the hemisphere letter and the value gets two decimals with a
                ' period, so -1 becomes "1.00W" and 51.5 becomes "51.50N".
                strLatitude = ConvertDoubleToString(-dblNorthSouth, "#0.00") & "S"
            Else
                strLatitude = ConvertDoubleToString(dblNorthSouth, "#0.00") & "N"
            End If
            If dblEastWest < 0 Then
                strLongitude = ConvertDoubleToString(-dblEastWest, "##0.00") & "W"
            Else
                strLongitude = ConvertDoubleToString(dblEastWest, "##0.00") & "E"
            End If

            'pad to correct length for spreadsheet display
            If blnFixedLen Then
                ' PadLeft adds leading spaces up to widths of 6 and 7; a string already that long
                ' is left as it is.
                strLatitude = strLatitude.PadLeft(6)
                strLongitude = strLongitude.PadLeft(7)
            End If

            Return True

        Catch ex As Exception
            Exception("[GridSquareToDecimalDegrees] (" & strGridSquare & ") " & ex.Message, False)
            ' An unexpected error resets the outputs to the same defaults as above before
            ' returning False.
            strLatitude = "00.00N"
            strLongitude = "000.00W"
            Return False
        End Try
    End Function

    Public Function ConvertDoubleToString(ByVal d As Double, ByVal f As String) As String
        ' Formats with the current culture, then swaps the regional decimal separator for a
        ' period. Under a comma locale "51,50" becomes "51.50", which Val in RangeAndBearing reads
        ' correctly.
        Return Format(d, f).Replace(strDecimalSeparator, ".")
    End Function

#End Region

End Module
