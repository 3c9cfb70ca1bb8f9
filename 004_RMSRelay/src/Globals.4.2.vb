Option Compare Text

Imports RoutingLib
Imports WinlinkInterop.Enumerations

Partial Public Module Globals

    '------------------------------------------------
    '   Control message hold
    '------------------------------------------------

    Public Function ReleaseHeldMessage(strMessageId As String) As Boolean

        If strMessageId Is Nothing Then Return False
        If strMessageId = "" Then Return False

        Dim blnAnyRemoved As Boolean = False

        If dicHoldMessage.ContainsKey(strMessageId) Then
            dicHoldMessage.Remove(strMessageId)
            RoutingLog("Release held message: " & strMessageId, False)
            blnAnyRemoved = True
            ReportEvent("ReleaseMessageHold", strMessageId, "", "", "", "")
        End If

        ' The queue is rescanned only when a hold was actually removed.
        If blnAnyRemoved Then
            'Trigger a re-seedule of the message by routing
            ForceMessageQueueScan()
        End If

        Return blnAnyRemoved

    End Function

    Public Sub ForceMessageQueueScan()

        'Trigger a re-seedule of the message by routing
        blnNeedMessageQueueScan = True
        ' MinValue makes any interval measured from the last scan already expired.
        dttLastMessageQueueScan = DateTime.MinValue

    End Sub

    Public Sub ReleaseAllHeldMessagesForRMS(strRMS As String)

        Dim lstRelease As New List(Of String)
        ' Keys are collected first because removing entries from a Dictionary during For Each over
        ' it throws. Option Compare Text makes the strRMS match ignore case.
        For Each item In dicHoldMessage
            If item.Value.strRMS = strRMS Then
                lstRelease.Add(item.Key)
            End If
        Next

        If lstRelease.Count > 0 Then
            RoutingLog("Release all (" & lstRelease.Count & ") messages being held for " & strRMS, False)
            For Each strMessageID In lstRelease
                dicHoldMessage.Remove(strMessageID)
                RoutingLog("Release message held for " & strRMS & ": " & strMessageID, False)
            Next
        End If

        ' This rescans even when no message was held for the station.
        ForceMessageQueueScan()

    End Sub

    '------------------------------------------------
    '   Manage busy and unreachable RMS locks
    '------------------------------------------------

    '-------------------------------------------------------------
    '   Routing Tunable parameters
    '-------------------------------------------------------------

    Public Sub RecordBusyRMS(strCallsign As String, _
                             Optional strFrequency As String = "", _
                             Optional blnSetFirstTime As Boolean = False, _
                             Optional strCaller As String = "")

        If strCallsign Is Nothing Then Exit Sub
        If strCallsign = "" Then Exit Sub

        Dim strBusy As structBusyRMS

        If dicBusyRMS.ContainsKey(strCallsign) Then
            strBusy = dicBusyRMS(strCallsign)
            strBusy.intFailureCount += 1
            strBusy.blnEnableBusyRetry = False
            ' dttFirstFailure is kept across repeats unless blnSetFirstTime is passed. The
            ' ignore-busy limit in RMSHoldTime is measured from it.
            If blnSetFirstTime Then strBusy.dttFirstFailure = Date.UtcNow
            strBusy.dttLastFailure = Date.UtcNow
            If strFrequency <> "" Then
                strBusy.strFrequency = strFrequency
            End If
            dicBusyRMS(strCallsign) = strBusy
            If strCaller <> "*" Then
                RoutingLog("Mark station busy: " & strCallsign & " (" & strFrequency & ") Failures = " & strBusy.intFailureCount.ToString & " " & strCaller, True)
            End If
        Else
            strBusy = New structBusyRMS
            strBusy.strCalllsign = strCallsign
            strBusy.strFrequency = strFrequency
            strBusy.intFailureCount = 1
            strBusy.dttFirstFailure = Date.UtcNow
            strBusy.dttLastFailure = Date.UtcNow
            ' The ignore-busy check also needs the full period since this time, so a new busy
            ' record cannot be ignored sooner.
            strBusy.dttLastBusyIgnoreTime = Date.UtcNow
            strBusy.blnEnableBusyRetry = False
            strBusy.blnIgnoreBusy = False
            dicBusyRMS.Add(strCallsign, strBusy)
            If strCaller <> "*" Then
                RoutingLog("Mark station busy: " & strCallsign & " (" & strFrequency & ") Failures = 1 " & strCaller, True)
            End If
        End If


        ReportEvent("BusyRMS", "", strCallsign, "", "", "Freq=" & strFrequency)
        ForceRMStoCMSCheck()

    End Sub

    Public Sub RecordUnreachableRMS(strCallsign As String, Optional intRetrySeconds As Integer = 0, Optional strCaller As String = "")
        If strCallsign Is Nothing Then Exit Sub
        If strCallsign = "" Then Exit Sub

        Dim strMsg As String = ""

        Dim strUnreachable As structUnreachableRMS

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            strUnreachable = dicUnreachableRMS(strCallsign)
            strUnreachable.intFailureCount += 1
            strUnreachable.blnEnableRetry = False
            strUnreachable.dttLastFailure = Date.UtcNow
            ' The retry interval only ever grows across repeated failures.
            If intRetrySeconds > strUnreachable.intRetrySeconds Then strUnreachable.intRetrySeconds = intRetrySeconds
            dicUnreachableRMS(strCallsign) = strUnreachable
            If strCaller <> "*" Then
                ' Called after the record is stored, so the logged hold time reflects the new
                ' failure count. With strCaller "*" strMsg stays empty, and the event then carries
                ' an empty hold time.
                strMsg = FormatDouble(RMSHoldTime(strCallsign) / 60, 0, 1, False)
                RoutingLog("Mark station unreachable: " & strCallsign & " Failures=" & strUnreachable.intFailureCount.ToString & " Hold time=" & strMsg & " " & strCaller, True)
            End If
        Else
            strUnreachable = New structUnreachableRMS
            strUnreachable.strCallsign = strCallsign
            strUnreachable.intFailureCount = 1
            strUnreachable.intRetrySeconds = intRetrySeconds
            strUnreachable.dttFirstFailure = Date.UtcNow
            strUnreachable.dttLastFailure = Date.UtcNow
            strUnreachable.blnEnableRetry = False
            dicUnreachableRMS(strCallsign) = strUnreachable
            If strCaller <> "*" Then
                strMsg = FormatDouble(RMSHoldTime(strCallsign) / 60, 0, 1, False)
                RoutingLog("Mark station unreachable: " & strCallsign & " Failures=1, Hold time=" & strMsg & " " & strCaller, True)
            End If
        End If
        ReportEvent("UnreachableRMS", "", strCallsign, "", "", "Hold time=" & strMsg)

        '--- also remove the station as busy if it is marked as such so we don't double count this RMS failure
        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim strBusy As structBusyRMS = dicBusyRMS(strCallsign)
            ' A station being retried through a busy lock goes back to being held.
            If strBusy.blnEnableBusyRetry = True Then
                strBusy.blnEnableBusyRetry = False
                strBusy.blnIgnoreBusy = False
            End If
            ' Resetting this restarts the ignore-busy clock in RMSHoldTime, so the unreachable
            ' failure is not followed at once by ignoring busy.
            strBusy.dttLastBusyIgnoreTime = DateTime.UtcNow
            dicBusyRMS(strCallsign) = strBusy
        End If
        ForceRMStoCMSCheck()

    End Sub

    Public Sub RecordRechableRMS(strCallsign As String, blnReleaseMessages As Boolean, strReason As String)

        ' strCallsign must not be Nothing, because Dictionary.ContainsKey throws on a null key.
        ' Unlike the Record methods, this one has no early return.
        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            dicUnreachableRMS.Remove(strCallsign)
            RoutingLog("Station now reachable: " & strCallsign & " (" & strReason & ")", True)
            ReportEvent("ReachableRMS", "", strCallsign, "", "", "Reachable due to " & strReason)
        End If

        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim strBusy As structBusyRMS = dicBusyRMS(strCallsign)
            RoutingLog("Station no longer busy: " & strCallsign & " (" & strBusy.strFrequency & ") " & strReason, True)
            dicBusyRMS.Remove(strCallsign)
        End If

        ForceRMStoCMSCheck()

        ' Held messages are released before the queue scan so the scan can reschedule them.
        If blnReleaseMessages Then
            ReleaseAllHeldMessagesForRMS(strCallsign)
        End If

        ForceMessageQueueScan()

    End Sub

    Public Sub AllowRMSRetry(strCallsign As String, Optional strCaller As String = "")

        If strCallsign Is Nothing Then Exit Sub
        If strCallsign = "" Then Exit Sub

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            Dim objUnreachable As structUnreachableRMS = dicUnreachableRMS(strCallsign)
            objUnreachable.dttLastFailure = DateTime.UtcNow.AddSeconds(-2)
            If objUnreachable.blnEnableRetry = False Then
                objUnreachable.blnEnableRetry = True
                If strCaller <> "*" Then
                    RoutingLog("Allow unreachable RMS to be retried: " & strCallsign & " " & strCaller, True)
                End If
            End If
            dicUnreachableRMS(strCallsign) = objUnreachable
        End If

        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim objBusy As structBusyRMS = dicBusyRMS(strCallsign)
            If objBusy.blnEnableBusyRetry = False Then
                objBusy.blnEnableBusyRetry = True
                objBusy.dttLastBusyIgnoreTime = DateTime.UtcNow
                dicBusyRMS(strCallsign) = objBusy
                If strCaller <> "*" Then
                    RoutingLog("Allow busy RMS to be retried: " & strCallsign & " (" & objBusy.strFrequency & ") " & strCaller, True)
                End If
            End If
        End If

        'Trigger a re-seedule of the message by routing
        ForceMessageQueueScan()
        ForceRMStoCMSCheck()

    End Sub

    Public Function RMSBusyMinutes(strCallsign As String) As Integer
        Dim intMinutes As Integer = -1
        Dim Span As TimeSpan
        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim AInfo As structBusyRMS = dicBusyRMS(strCallsign)
            ' -1 means not busy or released for retry. Otherwise the minutes since the first
            ' failure, rounded.
            If AInfo.blnEnableBusyRetry Then
                intMinutes = -1
            Else
                Span = DateTime.UtcNow.Subtract(AInfo.dttFirstFailure)
                intMinutes = Convert.ToInt32(Span.TotalMinutes)
            End If
        End If
        Return intMinutes
    End Function

    Public Function RMSBusyFailures(strCallsign As String) As Integer

        Dim intFailureCount As Integer = 0

        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim objBusy As structBusyRMS = dicBusyRMS(strCallsign)
            If objBusy.blnEnableBusyRetry Then
                intFailureCount = 0
            Else
                intFailureCount = objBusy.intFailureCount
            End If

        Else
            intFailureCount = 0
        End If
        Return intFailureCount

    End Function

    ''' <summary>
    ''' This is not read-only. On the ignore-busy path it sets both retry flags on the busy record
    ''' and writes it back to dicBusyRMS. The result is the larger of the unreachable and busy
    ''' remaining times.
    ''' </summary>
    Public Function RMSHoldTime(strCallsign As String) As Double
        'Return amount of time in seconds that this RMS should be held out of routing (if busy or unreachable)
        'Return 0 if not held

        Dim dblBusyHoldSeconds As Double = 0
        Dim dblUnreachableHoldSeconds As Double = 0
        Dim intSeconds As Integer
        Dim Span As TimeSpan

        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            Dim urInfo As structUnreachableRMS = dicUnreachableRMS(strCallsign)
            If urInfo.blnEnableRetry = False Then
                Span = DateTime.UtcNow.Subtract(urInfo.dttLastFailure)
                ' Failures 1-3 use intUnreachableBaseTimeout plus intUnreachableIncTimeout per
                ' failure after the first, unless intRetrySeconds is nonzero. 4-7 use one hour and
                ' 8 or more use two hours. For example, base 600 and inc 300 with 2 failures gives
                ' 900 s, and 5 minutes after the last failure 600 s remain.
                Select Case urInfo.intFailureCount
                    Case Is >= 8
                        intSeconds = 2 * 3600
                    Case Is >= 4
                        intSeconds = 3600
                    Case Else
                        intSeconds = intUnreachableBaseTimeout + (urInfo.intFailureCount - 1) * intUnreachableIncTimeout
                        If urInfo.intRetrySeconds <> 0 Then
                            intSeconds = urInfo.intRetrySeconds
                        End If
                End Select
                dblUnreachableHoldSeconds = intSeconds - Span.TotalSeconds
                If dblUnreachableHoldSeconds < 0 Then dblUnreachableHoldSeconds = 0
            End If
        End If

        If dicBusyRMS.ContainsKey(strCallsign) Then
            Dim bInfo As structBusyRMS = dicBusyRMS(strCallsign)
            If bInfo.blnEnableBusyRetry Then
                '---- retry this station
            Else
                dblBusyHoldSeconds = BusyTimeRemaining(bInfo)
                If dblBusyHoldSeconds > 0 Then
                    '--- Still want to see if we should ignore lingering busy
                    If intIgnoreBusyMin > 0 Then
                        '----- We have defined a maximum busy time to handle stations that reply busy for an extended time (Lockout RMS)
                        Dim intBusyPeriodSec As Integer = intIgnoreBusyMin + (bInfo.intFailureCount - 1) * 5
                        ' Both values are whole minutes, rounded by Convert.ToInt32, and
                        ' intBusyPeriodSec is in minutes too. For example, intIgnoreBusyMin = 30
                        ' with 3 failures gives 30 + 2*5 = 40, so busy is ignored once 40 minutes
                        ' have passed since the first failure and also since
                        ' dttLastBusyIgnoreTime.
                        Dim intBusySeconds As Integer = Convert.ToInt32(DateTime.UtcNow.Subtract(bInfo.dttFirstFailure).TotalMinutes)
                        Dim intLastBusy As Integer = Convert.ToInt32(DateTime.UtcNow.Subtract(bInfo.dttLastBusyIgnoreTime).TotalMinutes)
                        If (intBusySeconds >= intBusyPeriodSec) And (intLastBusy >= intBusyPeriodSec) Then
                            '----- Enable retry because the last busy response is longer than the timeout even though we are not requesting retry yet.
                            '      First retry right after the timeout and then everytime an application requests the availability status (every 20-30 minutes)
                            bInfo.blnEnableBusyRetry = True
                            bInfo.blnIgnoreBusy = True
                            bInfo.dttLastBusyIgnoreTime = DateTime.UtcNow
                            dicBusyRMS(strCallsign) = bInfo
                            RoutingLog("Ignore busy for " & strCallsign & " because busy time of " & intBusySeconds.ToString & " >= ignore busy limit of " & intBusyPeriodSec.ToString, False)
                            dblBusyHoldSeconds = 0
                        End If
                    End If
                    If dblBusyHoldSeconds > dblUnreachableHoldSeconds Then dblUnreachableHoldSeconds = dblBusyHoldSeconds
                End If
            End If
        End If

        Return dblUnreachableHoldSeconds

    End Function

    Public Function RMSUnreachableCount(strCallsign As String) As Integer
        Dim intFailureCount As Integer = 0
        If dicUnreachableRMS.ContainsKey(strCallsign) Then
            Dim urInfo As structUnreachableRMS = dicUnreachableRMS(strCallsign)
            If urInfo.blnEnableRetry Then
                intFailureCount = 0
            Else
                intFailureCount = urInfo.intFailureCount
            End If
        Else
            intFailureCount = 0
        End If
        Return intFailureCount
    End Function

    Public Function UnreachableRMSList(Optional blnIncludeBusy As Boolean = True) As List(Of BlockClass)

        Dim retList As New List(Of BlockClass)

        For Each strItem In lstExcludedRMS
            ' AddExcludeItem keeps the first reason stored for an item. That is why the Block
            ' entries go in first: they keep that reason even when the station is also unreachable
            ' or busy.
            AddExcludeItem(retList, strItem, BlockReason.Block, 9999, 1)
        Next

        For Each item In dicTempBlockRMS
            ' Only unexpired temporary blocks count, and expired entries are not removed here.
            If item.Value > DateTime.UtcNow Then
                AddExcludeItem(retList, item.Key, BlockReason.Block, 9999, 1)
            End If
        Next

        For Each item In dicUnreachableRMS
            Dim strItem As String = item.Key
            Dim dblHoldSeconds As Double = RMSHoldTime(strItem)
            If dblHoldSeconds > 0 Then
                AddExcludeItem(retList, strItem, BlockReason.Unreachable, dblHoldSeconds, 1)
            End If
        Next

        If blnIncludeBusy Then
            For Each item In dicBusyRMS
                Dim strItem As String = item.Key
                ' BusyTimeRemaining is used here rather than RMSHoldTime because RMSHoldTime can
                ' write to dicBusyRMS, and changing a Dictionary while a For Each runs over it
                ' throws InvalidOperationException.
                Dim dblHoldSeconds As Double = BusyTimeRemaining(item.Value)
                If dblHoldSeconds > 0 Then
                    AddExcludeItem(retList, strItem, BlockReason.Busy, dblHoldSeconds, item.Value.intFailureCount)
                End If
            Next
        End If

        Return retList

    End Function

    Public Function BusyFrequencyList() As List(Of BlockClass)
        Dim retList As New List(Of BlockClass)
        For Each item In dicBusyRMS
            Dim dblHoldSeconds As Double = BusyTimeRemaining(item.Value)
            If dblHoldSeconds > 0 Then
                AddExcludeItem(retList, item.Value.strFrequency, BlockReason.Busy, dblHoldSeconds, 1)
            End If
        Next
        Return retList
    End Function

    Public Function BusyTimeRemaining(objBusy As structBusyRMS) As Double
        Dim dblSeconds As Double
        Dim dblRemaining As Double
        Dim dblSinceLast As Double

        If objBusy.blnEnableBusyRetry Then
            dblRemaining = 0
        Else
            ' Failures 1-4 wait intBusyBaseTimeout plus intBusyIncTimeout per failure after the
            ' first, plus up to 20 random seconds. Failures 5-8 wait 1200-2400 s and more than 8
            ' wait 3000-4200 s. For example, base 300 and inc 120 with 3 failures gives 540-560 s.
            ' Rnd makes each call differ, so two calls for one station can disagree.
            Select Case objBusy.intFailureCount
                Case Is > 8
                    dblSeconds = 3000 + 1200 * Rnd()
                Case Is > 4
                    dblSeconds = 1200 + 1200 * Rnd()
                Case Else
                    dblSeconds = intBusyBaseTimeout + (objBusy.intFailureCount - 1) * intBusyIncTimeout
                    dblSeconds += Rnd() * 20
            End Select
            dblSinceLast = DateTime.UtcNow.Subtract(objBusy.dttLastFailure).TotalSeconds
            dblRemaining = dblSeconds - dblSinceLast
            If dblRemaining < 0 Then dblRemaining = 0
        End If

        Return dblRemaining

    End Function

    Public Function IgnoreBusy(strCallsign As String) As Boolean

        If intIgnoreBusyMin = 0 Or Not dicBusyRMS.ContainsKey(strCallsign) Then
            Return False
        End If
        Dim objBusy As structBusyRMS = dicBusyRMS(strCallsign)

        ' True only when RMSHoldTime took the ignore-busy path. AllowRMSRetry sets only the retry
        ' flag, so a station released that way returns False.
        Return (objBusy.blnIgnoreBusy And objBusy.blnEnableBusyRetry)

    End Function

    '-------------------------------------------------------------------------------
    '   Standard functions to handling Exclude and Include strings
    '-------------------------------------------------------------------------------
    Public Function CheckExcludeItem(strItem As String, lstExclude As List(Of BlockClass)) As Double
        'Return amount of time to block this item from routing.
        'Return -1 if not found
        If lstExclude Is Nothing Then Return -1
        For Each objExclude In lstExclude
            If objExclude.m_strItem = strItem Then
                ' m_dblDelay holds minutes, because AddExcludeItem divides by 60, so this returns
                ' seconds. Only the first match is used.
                Return objExclude.m_dblDelay * 60
            End If
        Next
        Return -1
    End Function

    Public Sub AddExcludeItem(lstExclude As List(Of BlockClass), _
                        strItem As String, _
                        enmReason As BlockReason, _
                        Optional dblDelay As Double = 9999, _
                        Optional intFailureCount As Integer = 1)

        ' In VB a Nothing string equals "", so Nothing is skipped too. A delay of zero or less
        ' adds nothing.
        If strItem = "" Or dblDelay <= 0 Then Exit Sub

        ' dblDelay is in seconds. For example, the default 9999 becomes 166.65 minutes.
        Dim dblDelayMin As Double = (dblDelay / 60)

        For Each objExclude In lstExclude
            ' Option Compare Text makes this match ignore case. On a duplicate the larger delay
            ' and larger failure count are kept.
            If objExclude.m_strItem = strItem Then
                If objExclude.m_dblDelay < dblDelayMin Then objExclude.m_dblDelay = dblDelayMin
                If objExclude.m_intFailureCount < intFailureCount Then objExclude.m_intFailureCount = intFailureCount
                Exit Sub
            End If
        Next

        lstExclude.Add(New BlockClass(strItem, enmReason, dblDelayMin, intFailureCount))

    End Sub

    Public Function RMSPathToList(strPath As String) As List(Of BlockClass)

        Dim objExclude As BlockClass
        Dim blnExclude As Boolean
        Dim strCallsign As String
        Dim dttTime As DateTime
        Dim retList As New List(Of BlockClass)

        If strPath Is Nothing OrElse strPath.Trim.Length < 4 Then
            Return retList
        End If

        ' Items are separated by single spaces, each in the form CALL@yyyy-MM-dd-HH:mm:ss, where
        ' '.' may stand for ':'. Empty or malformed items do not split into exactly two parts and
        ' are skipped.
        Dim strItems() As String = strPath.Split(Chr(32))
        For intPtr = 0 To strItems.Count - 1
            Dim strParts() As String = strItems(intPtr).Split("@")
            If strParts.Count = 2 Then
                strCallsign = strParts(0)
                ' An unparseable time falls back to the current UTC time instead of dropping the
                ' item.
                If Not DateTime.TryParseExact(strParts(1).Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss", _
                            New System.Globalization.CultureInfo("en-US"), _
                            Globalization.DateTimeStyles.None, dttTime) Then dttTime = DateTime.UtcNow
                blnExclude = False
                For Each objExclude In retList
                    If objExclude.m_enmReason = BlockReason.Path And objExclude.m_strItem = strCallsign Then
                        blnExclude = True
                        Exit For
                    End If
                Next
                If Not blnExclude Then
                    ' The count starts at 0 and every occurrence adds 1, so m_intFailureCount
                    ' equals the number of times the callsign appears. m_dttTime ends as the time
                    ' of the last occurrence. The delay 9999 is stored as given, not divided by
                    ' 60.
                    objExclude = New BlockClass(strCallsign, BlockReason.Path, 9999, 0)
                    retList.Add(objExclude)
                End If
                objExclude.m_intFailureCount += 1
                objExclude.m_dttTime = dttTime
            End If
        Next

        Return retList

    End Function

    Public Function FormatStandardDate(dttTime As DateTime) As String
        ' In a custom format ':' is the culture's time separator, so some cultures emit '.'.
        ' Replacing it keeps the output in the colon form that ParseStandardDate and RMSPathToList
        ' read.
        Dim strDate As String = dttTime.ToString("yyyy-MM-dd-HH:mm:ss")
        strDate = strDate.Replace("."c, ":"c)
        Return strDate
    End Function

    Public Function ParseStandardDate(strDate As String) As DateTime
        Dim dttDate As DateTime
        ' A Nothing strDate throws here. The parsed value is not converted to or from UTC.
        If Not DateTime.TryParseExact(strDate.Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss", _
                      New System.Globalization.CultureInfo("en-US"), _
                      Globalization.DateTimeStyles.None, dttDate) Then dttDate = DateTime.UtcNow
        Return dttDate
    End Function

    '---------------------------------------------
    '   Distance and Bearing Conversions
    '--------------------------------------------
    Public Function RangeAndBearing(strFromGridSquare As String, strToGridSquare As String) As RangeBearing

        Dim objResult As RangeBearing

        Try

            'Convert each grid square into Latitude, Longitude
            Dim FromLatLongCustSquare As String = ""
            Dim FromLatLongCustSquare2 As String = ""
            Dim strToLatLongCustSquare As String = ""
            Dim strToLatLongCustSquare2 As String = ""

            ' Returned as is when either grid square cannot be converted. An exception returns all
            ' zeros instead.
            objResult.intRange = 1000
            objResult.intBearing = 0

            If Not GridSquareToDecimalDegrees(strFromGridSquare, FromLatLongCustSquare, FromLatLongCustSquare2) Then Return objResult
            If Not GridSquareToDecimalDegrees(strToGridSquare, strToLatLongCustSquare, strToLatLongCustSquare2) Then Return objResult

            'Convert From and To lat long as double
            Dim blnFromWest As Boolean = strToLatLongCustSquare2.EndsWith("W")
            Dim dblLongFrom = Val(Left(strToLatLongCustSquare2, strToLatLongCustSquare2.Length - 1))
            If blnFromWest Then dblLongFrom = -dblLongFrom

            Dim blnToWest As Boolean = FromLatLongCustSquare2.EndsWith("W")
            Dim dblLongTo = Val(Left(FromLatLongCustSquare2, FromLatLongCustSquare2.Length - 1))
            If blnToWest Then dblLongTo = -dblLongTo


            Dim blnFromSouth As Boolean = strToLatLongCustSquare.EndsWith("S")
            Dim dblLatFrom = Val(Left(strToLatLongCustSquare, strToLatLongCustSquare.Length - 1))
            If blnFromSouth Then dblLatFrom = -dblLatFrom

            Dim blnToSouth As Boolean = FromLatLongCustSquare.EndsWith("S")
            Dim dblLatTo = Val(Left(FromLatLongCustSquare, FromLatLongCustSquare.Length - 1))
            If blnToSouth Then dblLatTo = -dblLatTo

            '-----------------------------------------------------------------------
            ' difference in longitude
            Dim dlong As Double = dblLongFrom - dblLongTo

            ' Keeps the longitude difference within -180..180 so paths across the date line take
            ' the short way.
            If dlong < -180 Then
                dlong += 360
            ElseIf dlong > 180 Then
                dlong -= 360
            End If

            '-----------------------------------------------------------------------
            ' these variables in radians
            Dim radPerDeg As Double = (Math.PI / 180)   ' degrees to radians

            Dim cosinelat1 = Math.Cos(dblLatTo * radPerDeg)   ' cos from latitude 1

            Dim sinelat1 = Math.Sin(dblLatTo * radPerDeg)   ' sine from latitude 1

            Dim cosinelat2 = Math.Cos(dblLatFrom * radPerDeg)   ' cos from latitude 2

            Dim sinelat2 = Math.Sin(dblLatFrom * radPerDeg)   ' sine from latitude 2

            Dim cosinedlong = Math.Cos(dlong * radPerDeg)   ' cos of longitude difference

            '-----------------------------------------------------------------------
            ' Sub solution (KM)
            Dim d As Double

            d = (sinelat2 * sinelat1) + (cosinelat2 * cosinelat1 * cosinedlong)
            Const radiusEarth As Double = 3437.7467707849396
            Const degreesPerRadian As Double = 57.295779513082323
            Const minutesPerDegree As Int32 = 60

            ' d is the cosine of the central angle. The else branch handles angles of 90 degrees
            ' or more, where the plain arctangent form would fold back.
            If d > 0 Then
                d = radiusEarth * Math.Atan(Math.Sqrt(1 - d ^ 2) / d)
            Else
                d = minutesPerDegree * (90 + degreesPerRadian * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - d ^ 2) / -d)))
            End If

            d = 1.8515 * d

            '-----------------------------------------------------------------------
            ' Calculate Bearings

            Const rad2deg = 180 / Math.PI

            Dim psi1, bearing As Double

            psi1 = Math.Cos(dblLatTo * radPerDeg) * Math.Tan(dblLatFrom * radPerDeg) - Math.Sin(dblLatTo * radPerDeg) * Math.Cos(dlong * radPerDeg)

            bearing = rad2deg * Math.Atan2(Math.Sin(dlong * radPerDeg), psi1)

            ' Atan2 gives -180..180, and this maps it to 0..360.
            If bearing < 0 Then bearing = 360 + bearing

            '-------------------------------------------------------------------------
            '   Return values
            objResult.dblRange = d
            objResult.dblBearing = bearing
            objResult.intRange = d
            objResult.intBearing = bearing

        Catch
            objResult.dblRange = 0
            objResult.dblBearing = 0
            objResult.intRange = 0
            objResult.intBearing = 0
        End Try

        Return objResult

    End Function

    Public Function RangeAndBearing(objFrom As LatitudeLongitude, _
                                    objTo As LatitudeLongitude) As RangeBearing

        Dim objResult As RangeBearing
        Try

            objResult.intRange = 1000
            objResult.intBearing = 0

            Dim dblFromLat As Double = objFrom.dblLatitude
            Dim dblFromLong As Double = objFrom.dblLongitude
            Dim dblToLat As Double = objTo.dblLatitude
            Dim dblDeltalong As Double = objTo.dblLongitude - dblFromLong

            If dblDeltalong < -180 Then
                dblDeltalong += 360
            ElseIf dblDeltalong > 180 Then
                dblDeltalong -= 360
            End If

            '-----------------------------------------------------------------------
            ' these variables in radians
            Dim dblRadPerDegree As Double = (Math.PI / 180)   ' degrees to radians

            Dim dblCosinelat1 As Double = Math.Cos(dblFromLat * dblRadPerDegree)   ' cos from latitude 1

            Dim dblSinelat1 As Double = Math.Sin(dblFromLat * dblRadPerDegree)   ' sine from latitude 1

            Dim dblCosinelat2 As Double = Math.Cos(dblToLat * dblRadPerDegree)   ' cos from latitude 2

            Dim dblSinelat2 As Double = Math.Sin(dblToLat * dblRadPerDegree)   ' sine from latitude 2

            Dim dblCosinedlong As Double = Math.Cos(dblDeltalong * dblRadPerDegree)   ' cos of longitude difference

            '-----------------------------------------------------------------------
            ' Sub solution (KM)
            Dim dblD As Double

            dblD = (dblSinelat2 * dblSinelat1) + (dblCosinelat2 * dblCosinelat1 * dblCosinedlong)

            Const dblRadiusEarth As Double = 3437.7467707849396
            Const dblDegreesPerRadian As Double = 57.295779513082323
            Const intMinutesPerDegree As Int32 = 60

            If dblD > 0 Then
                dblD = dblRadiusEarth * Math.Atan(Math.Sqrt(1 - dblD ^ 2) / dblD)
            Else
                dblD = intMinutesPerDegree * (90 + dblDegreesPerRadian * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - dblD ^ 2) / -dblD)))
            End If

            dblD = 1.8515 * dblD

            '-----------------------------------------------------------------------
            ' Calculate Bearings

            Dim dblRad2Deg As Double = 180 / Math.PI

            Dim dblPsi1 As Double
            Dim dblBearing As Double

            dblPsi1 = dblCosinelat1 * Math.Tan(dblToLat * dblRadPerDegree) - dblSinelat1 * dblCosinedlong
            dblBearing = dblRad2Deg * Math.Atan2(Math.Sin(dblDeltalong * dblRadPerDegree), dblPsi1)

            If dblBearing < 0 Then dblBearing = 360 + dblBearing

            '-----------------------------------------------------------------------
            '   Return values

            objResult.dblRange = dblD
            objResult.dblBearing = dblBearing
            ' CInt rounds half to even, so 12.5 becomes 12.
            objResult.intRange = CInt(dblD)
            objResult.intBearing = CInt(dblBearing)

        Catch
            objResult.dblRange = 0
            objResult.dblBearing = 0
            objResult.intRange = 0
            objResult.intBearing = 0
        End Try

        Return objResult

    End Function

    Public Function GridSquareToDecimalDegrees(strGridSquare As String, ByRef strLatitude As String, ByRef strLongitude As String, Optional ByRef blnFixedLen As Boolean = False) As Boolean

        Dim strResult As String = ValidateGridSquare(strGridSquare)
        If strResult <> "" Then
            Exception("[GridSquareToDecimalDegrees] " & strResult & ". Gridsquare = " & strGridSquare, False)
            Return False
        End If

        Try

            ' Outputs are set to these defaults before parsing. On the validation failure above
            ' they are left untouched.
            strLatitude = "00.00N"
            strLongitude = "000.00W"

            Dim uGrid As String = strGridSquare.Trim.ToUpper

            'CALCULATE LAT & LONG FROM GRIDSQUARE
            If uGrid.Length < 4 Then
                Exception("[GridSquareToDecimalDegrees] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return False
            End If
            If Char.IsLetter(uGrid(0)) = False Or Char.IsLetter(uGrid(1)) = False Or Char.IsDigit(uGrid(2)) = False Or Char.IsDigit(uGrid(3)) = False Then
                Exception("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return False
            End If
            If uGrid.Length > 4 Then
                If uGrid.Length < 6 Then
                    Exception("[GridSquareToDecimalDegrees] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
                If Char.IsLetter(uGrid(4)) = False Or Char.IsLetter(uGrid(5)) = False Then
                    Exception("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
            End If

            'DETERMINE LAT & LONG. 
            ' only letters between A and X are allowed.
            Dim strAlpha = "ABCDEFGHIJKLMNOPQRSTUVWX"

            'Latitude from the second letter and the second digit of the square
            Dim dblDegreeLatitude As Double = -100 + (10 * (1 + strAlpha.IndexOf(uGrid.Substring(1, 1))) + CInt(uGrid.Substring(3, 1)))
            'Longitude from the first letter and the first digit of the square
            Dim dblDegreeLongitude As Double
            ' Both branches compute the same value. For example, "FN20": latitude -100 + 10*14 + 0
            ' = 40 and longitude -200 + 20*6 + 2*2 = -76, then the centre adjustment gives 40.50N
            ' 75.00W.
            If strAlpha.IndexOf(uGrid.Substring(0, 1)) < 9 Then   'is the letter  smaller than J sub-square? If so use negative
                dblDegreeLongitude = -200 + (20 * (1 + strAlpha.IndexOf(uGrid.Substring(0, 1))) + (2 * CInt(uGrid.Substring(2, 1))))
            Else    'use a positive number
                dblDegreeLongitude = (20 * (1 + strAlpha.IndexOf(uGrid.Substring(0, 1))) - 200 + (2 * CInt(uGrid.Substring(2, 1))))
            End If

            ' Four characters, and anything longer than six, take the centre of the square. Only
            ' exactly six characters use the subsquare letters. A length of 5 was already
            ' rejected.
            If uGrid.Length <> 6 Then
                dblDegreeLatitude += 0.5  ' add .5 degree for the center of the square
                dblDegreeLongitude = dblDegreeLongitude + 1 ' add one degree.  ( + (2 * .5) )  
            Else    'deal with the OverRide subsquares
                'set it to the center of the subsquare and not the center of the square.
                dblDegreeLatitude = dblDegreeLatitude + ((2.5 * (1 + strAlpha.IndexOf(uGrid.Substring(5, 1))) - 1.25) / 60)
                ' The subsquare letters add minutes, converted to degrees, to the centre of a 2.5'
                ' by 5' cell. For example, "FN20XA" gives 40 + 1.25/60 = 40.02 and -76 + 117.5/60
                ' = -74.04.
                dblDegreeLongitude = dblDegreeLongitude + ((-2.5 + (5 * (1 + strAlpha.IndexOf(uGrid.Substring(4, 1))))) / 60)
            End If

            'Append N or S to the latitude value based upon the whole number being positive or negative
            If dblDegreeLatitude < 0 Then
                strLatitude = ConvertDoubleToString(-dblDegreeLatitude, "#0.00") & "S"
            Else
                strLatitude = ConvertDoubleToString(dblDegreeLatitude, "#0.00") & "N"
            End If

            'Append E or W to the longitude value based upon the whole number being positive or negative
            If dblDegreeLongitude < 0 Then
                strLongitude = ConvertDoubleToString(-dblDegreeLongitude, "##0.00") & "W"
            Else
                strLongitude = ConvertDoubleToString(dblDegreeLongitude, "##0.00") & "E"
            End If

            ' For example, "5.50S" becomes " 5.50S", so 6 and 7 characters hold the widest values.
            If blnFixedLen = True Then
                strLatitude = strLatitude.PadLeft(6)
                strLongitude = strLongitude.PadLeft(7)
            End If

            Return True

        Catch ex As Exception
            Exception("[GridSquareToDecimalDegrees] (" & strGridSquare & ") " & ex.Message, False)
            strLatitude = "00.00N"
            strLongitude = "000.00W"
            Return False
        End Try

    End Function

    Public Function ConvertDoubleToString(d As Double, f As String) As String
        ' Format follows the current culture. The separator is forced to '.' because
        ' RangeAndBearing reads these strings back with Val, which only accepts '.'.
        Return Format(d, f).Replace(strDecimalSeparator, ".")
    End Function
End Module
