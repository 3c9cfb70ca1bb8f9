Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Threading
Imports System.Web
Imports WinlinkInterop
Imports RoutingLib
Imports RMSDatabaseLib

Partial Public Module Globals

    ''' <summary>
    ''' Holds the relay's shared settings and runtime lists as module-level state that the rest of
    ''' the program reads and changes directly. Network and scheduling parameters are read from an
    ''' INI file into the route calculator and timing fields, and frequency-range text is checked
    ''' line by line under the same lock that guards routing. A background thread opens the status
    ''' broker connection, and a 60-second wait follows each failed attempt. Held messages, send
    ''' failures, busy stations and temporary blocks are kept in keyed dictionaries and updated with
    ''' a read, change and store-back step. Each change is logged or reported as an event and may
    ''' call ForceMessageQueueScan or ForceRMStoCMSCheck.
    ''' </summary>
    Public strBaseCallsign As String                        ' Base callsign, without SSID

    ''' <summary>
    ''' Folder prefix joined directly to file names such as TemporaryBlock.txt, so it must end with
    ''' a path separator.
    ''' </summary>
    Public strDataDirectory As String
    Public objINIFile As INIFile
    Public objRouting As RoutingLib.RouteCalculation

    ''' <summary>
    ''' Broker client shared by ConnectMQTTserverWork and MQTTconnected; it is set back to Nothing
    ''' after a failed connect, so the next attempt builds a new one.
    ''' </summary>
    Public objMQTT As MQTT
    Public IotServer As String
    Public IotAccount As String
    Public IotPassword As String
    Public IotPort As Integer
    ''' <summary>
    ''' Topic list handed to MQTT.Connect on every connect attempt.
    ''' </summary>
    Public IotTopic() As String

    Public dttLastMQTTconnectFail As Date                   ' The last time a connect to mqtt server failed


    ''' <summary>
    ''' Applies only the routing parameters that are present in the file, so absent keys leave the
    ''' route calculator's current values unchanged; if the file cannot be loaded, nothing is
    ''' changed.
    ''' </summary>
    Private Sub LoadNetworkParameters()

        Dim strItem As String

        ' Read in the network parameters
        Dim strNetworkIntParameters As String() = {"RF POWER", "REQUIRED SNR", "MAX DELAY HOURS", "MIN PATH QUALITY",
                                                   "MIN PATH RELIABILITY", "MAX MPS"}
        Dim strNetworkDoubleParameters As String() = {"MULTIPATH TOLERANCE", "MULTIPATH DELAY", "HOP DELAY"}
        Dim strNetworkBoolParameters As String() = {"AUTOMATIC PATH ADJUSTMENT"}

        ' Without a route calculator there is nothing to configure, and the scheduling fields also
        ' keep their values.
        If objRouting Is Nothing Then Return

        objNetParametersFile = New INIFile("Data\NetworkParameters.ini", False, False)
        If objNetParametersFile.Load(False) Then

            RoutingLog("Loading network parameters from NetworkParameters.ini", True)

            SyncLock objPropagationLock

                ' Each parameter has its own Try, so one bad value is logged and the remaining
                ' parameters are still applied.
                For Each strItem In strNetworkIntParameters
                    Try
                        If objNetParametersFile.ParameterExists("Routing", strItem) Then
                            ' A False return means the route calculator did not accept the name;
                            ' this is logged rather than treated as an error.
                            If Not objRouting.SetIntParameter(strItem, objNetParametersFile.GetInteger("Routing", strItem, 0)) Then
                                RoutingLog("Unrecognized parameter: " & strItem, False)
                            End If
                        End If
                    Catch
                        Exception("[LoadNetworkParameters] Set integer parameter " & strItem & ": " & Err.Description, False)
                    End Try
                Next strItem
                For Each strItem In strNetworkDoubleParameters
                    Try
                        If objNetParametersFile.ParameterExists("Routing", strItem) Then
                            If Not objRouting.SetDoubleParameter(strItem, objNetParametersFile.GetDouble("Routing", strItem, 0.0)) Then
                                RoutingLog("Unrecognized parameter: " & strItem, True)
                            End If
                        End If
                    Catch
                        Exception("[LoadNetworkParameters] Set double parameter " & strItem & ": " & Err.Description, False)
                    End Try
                Next strItem
                For Each strItem In strNetworkBoolParameters
                    Try
                        If objNetParametersFile.ParameterExists("Routing", strItem) Then
                            If Not objRouting.SetBoolParameter(strItem, objNetParametersFile.GetBoolean("Routing", strItem, True)) Then
                                RoutingLog("Unrecognized parameter: " & strItem, True)
                            End If
                        End If
                    Catch
                        Exception("[LoadNetworkParameters] Set boolean parameter " & strItem & ": " & Err.Description, False)
                    End Try
                Next strItem
            End SyncLock

            ' Now any message system tuning parameters
            Try
                ' Each current field value is passed as the default, so a missing Scheduling key
                ' keeps what was there before, whether that came from code or from an earlier
                ' load.
                intBestChanChannelSettleTime = objNetParametersFile.GetInteger("Scheduling", "Channel Settle Time", intBestChanChannelSettleTime)
                intBestChanFreeSeconds = objNetParametersFile.GetInteger("Scheduling", "Channel Free Time", intBestChanFreeSeconds)
                intBusyBaseTimeout = objNetParametersFile.GetInteger("Scheduling", "Busy Base Time", intBusyBaseTimeout)        ' minutes
                intBusyIncTimeout = objNetParametersFile.GetInteger("Scheduling", "Busy Increment Time", intBusyIncTimeout)     ' minutes
                intUnreachableBaseTimeout = objNetParametersFile.GetInteger("Scheduling", "Unreachable Base Time",
                                                                            intUnreachableBaseTimeout)      ' minutes
                intUnreachableIncTimeout = objNetParametersFile.GetInteger("Scheduling", "Unreachable Increment Time",
                                                                           intUnreachableIncTimeout)        ' minutes
                intDelayAfterSendOrReceive = objNetParametersFile.GetInteger("Scheduling", "Delay After Send Receive",
                                                                             intDelayAfterSendOrReceive)    ' seconds
                intManualStopTime = objNetParametersFile.GetInteger("Scheduling", "Delay After Manual Stop", intManualStopTime)     ' seconds
            Catch
                Exception("[LoadNetworkParameters] Scheduling and sending parameters: " & Err.Description, False)
            End Try
        End If

    End Sub

    ' Route calculator frequency restrictions
    Public Function SetFrequencyRestriction(strExcludedFrequencies As String, intType As Integer) As String
        ' intType: 	1 - allowed frequencies
        '           	2 - excluded frequencies
        '           	3 - allowed P3/P4 frequencies

        Dim sr As New StringReader(strExcludedFrequencies)
        ' Stays "" unless a line fails; callers can test for an empty result to mean success.
        Dim strErrorMsg As String = ""

        If objRouting Is Nothing Then Return "Routing not set up"

        SyncLock objPropagationLock
            While True

                Dim dblLowFrequency As Double
                Dim dblHighFrequency As Double

                Dim strLine As String = sr.ReadLine
                If strLine Is Nothing Then Exit While
                strLine = strLine.Trim
                ' Blank lines pass validation but still reach the logging Select below with the
                ' previous line's values.
                If strLine = "" Then
                Else
                    ' Should be ranges
                    Dim strValues As String() = strLine.Split(New Char() {"-"c})
                    ' Exactly one dash is required. "7000-7300" gives two parts, while "7000"
                    ' gives one part and "7000-7100-7200" gives three, and both of these are
                    ' rejected.
                    If strValues.Count <> 2 Then
                        Select Case intType
                            Case 1
                                strErrorMsg = "Invalid allowed frequency range: " & strLine
                            Case 2
                                strErrorMsg = "Invalid exclude frequency range: " & strLine
                            Case 3
                                strErrorMsg = "Invalid P3/P4 frequency range: " & strLine
                        End Select
                        Exit While
                    End If
                    dblLowFrequency = ConvertStringToDouble(strValues(0).Trim, "")
                    dblHighFrequency = ConvertStringToDouble(strValues(1).Trim, "")
                    ' Equal ends are rejected as well. "7300-7000" and "7000-7000" both fail here.
                    If dblLowFrequency >= dblHighFrequency Then
                        Select Case intType
                            Case 1
                                strErrorMsg = "Invalid allowed frequency. Low frequency must be less than high freq: " & strLine
                            Case 2
                                strErrorMsg = "Invalid exclude frequency. Low frequency must be less than high freq: " & strLine
                            Case 3
                                strErrorMsg = "Invalid P3/P4 frequency. Low frequency must be less than high freq: " & strLine
                        End Select
                        Exit While
                    End If
                    ' Both ends must lie within 1000 to 72000 inclusive. "500-7000" fails on the
                    ' low end, and "7000-80000" fails on the high end in the next check.
                    If dblLowFrequency < 1000 Or dblLowFrequency > 72000 Then
                        Select Case intType
                            Case 1
                                strErrorMsg = "Invalid allowed frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                            Case 2
                                strErrorMsg = "Invalid exclude frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                            Case 3
                                strErrorMsg = "Invalid P3/P4 frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                        End Select
                        Exit While
                    End If
                    If dblHighFrequency < 1000 Or dblHighFrequency > 72000 Then
                        Select Case intType
                            Case 1
                                strErrorMsg = "Invalid allowed frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                            Case 2
                                strErrorMsg = "Invalid exclude frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                            Case 3
                                strErrorMsg = "Invalid P3/P4 frequency. Frequencies must be in the range 1000 to 72000: " & strLine
                        End Select
                        Exit While
                    End If
                End If
                Select Case intType
                    Case 1
                        ' Replacing commas keeps the log in dot-decimal form when the current
                        ' culture uses a decimal comma, so 7035.5 logs as "7035.5" rather than
                        ' "7035,5".
                        RoutingLog("Allowed frequencies: " & dblLowFrequency.ToString.Replace(",", ".") & "-" & dblHighFrequency.ToString.Replace(",", "."), True)
                    Case 2
                        RoutingLog("Exclude frequencies: " & dblLowFrequency.ToString.Replace(",", ".") & "-" & dblHighFrequency.ToString.Replace(",", "."), True)
                    Case 3
                        RoutingLog("Pactor 3/4 frequencies: " & dblLowFrequency.ToString.Replace(",", ".") & "-" & dblHighFrequency.ToString.Replace(",", "."), True)
                End Select
            End While
        End SyncLock
        Return strErrorMsg

    End Function

    ''' <summary>
    ''' Starts a connect attempt without waiting for its result. After a failure is recorded, calls
    ''' are ignored for 60 seconds. For example, after a failure at 12:00:00, any call before
    ''' 12:01:00 returns at once. Before the first failure the field holds Date's default value, so
    ''' the first call always proceeds.
    ''' </summary>
    Public Sub ConnectMQTTserver()

        ' If it has been more than 60 seconds since last time tryed to connect
        If (DateTime.UtcNow - dttLastMQTTconnectFail).TotalSeconds < 60 Then Exit Sub

        ' Fire up the connection thread so we can still send a message
        Dim t As New Thread(AddressOf ConnectMQTTserverWork)
        ' A background thread does not keep the process alive at exit if the broker is slow to
        ' answer.
        t.IsBackground = True
        t.Start()
        ' Gives the worker a short head start before the caller goes on; the connection may still
        ' be incomplete when this returns.
        System.Threading.Thread.Sleep(500)

    End Sub

    ''' <summary>
    ''' Runs on the thread started by ConnectMQTTserver. It reuses an existing client after closing
    ''' it, or builds a new one with the password read from the INI file. On a failed connect it
    ''' drops the client and records the time that starts the 60-second wait.
    ''' </summary>
    Private Sub ConnectMQTTserverWork()

        ' Names the step reached, so an exception message shows whether construction or connection
        ' failed.
        Dim strStep As String = "Starting"

        Try

            If Not objMQTT Is Nothing Then
                ' If already connected, then close so we can re-open
                Try
                    ' Errors from closing are ignored so that the reconnect on the same object
                    ' still runs.
                    objMQTT.Close()
                Catch
                End Try
            Else
                strStep = "Construct new MQTT"
                ' The [MQTT] settings are read from the INI file only when a new client is built,
                ' so a changed setting takes effect after a failed connect has cleared objMQTT.
                IotServer = objINIFile.GetString("MQTT", "Server", "127.0.0.1")
                IotPort = objINIFile.GetInteger("MQTT", "Port", 1883)
                IotAccount = objINIFile.GetString("MQTT", "Account", "")
                IotTopic = {objINIFile.GetString("MQTT", "Topic", "winlink/programs/#")}
                IotPassword = objINIFile.GetString("MQTT", "Password", "MQTT_PASSWORD_PLACEHOLDER")
                objMQTT = New MQTT(IotServer, IotPort, IotAccount, IotPassword)
            End If

            strStep = "Try to connect"
            If objMQTT.Connect(IotTopic) Then
                RoutingLog("Successfully connected to MQTT server.", False)
            Else
                ' If connection to server or subscription fails, try again later
                RoutingLog("Unable to connected to MQTT server.", False)
                ' Clearing the client makes the next attempt construct a fresh one rather than
                ' reuse this one.
                objMQTT = Nothing
                dttLastMQTTconnectFail = DateTime.UtcNow
            End If

        Catch
            ' An exception is only logged here; it does not record a failure time, so the next
            ' ConnectMQTTserver call is not held back.
            Exception("Globals.ConnectMQTTserverWork (" & strStep & ") exception: " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' True only when a client exists and reports itself connected; any exception while asking
    ''' counts as not connected.
    ''' </summary>
    Public Function MQTTconnected() As Boolean

        Try
            If Not objMQTT Is Nothing Then
                If objMQTT.IsConnected Then
                    Return True
                End If
            End If
        Catch
        End Try
        Return False

    End Function

    ' RMS that should not be used for peer-to-peer (normally excluded because of the network log warning)
    Public Function SetExcludedRMS(strExcludedRMS As String) As String

        ' Every call replaces the whole list, so the input must name every excluded station each
        ' time.
        Dim sr As New StringReader(strExcludedRMS)
        lstExcludedRMS = New List(Of String)

        While True

            Dim strLine As String = sr.ReadLine
            If strLine Is Nothing Then Exit While
            strLine = strLine.Trim
            ' Entries are trimmed and upper-cased and blank lines are skipped; duplicates are
            ' kept.
            If strLine <> "" Then lstExcludedRMS.Add(strLine.ToUpper)
        End While

        ' Always returns "", because no line is ever rejected.
        Return ""

    End Function

    ' Add temporary blocks
    Public Sub SetTemporaryBlock(strRMS As String, dttExpiration As Date)

        If dicTempBlockRMS.ContainsKey(strRMS) Then
            If dttExpiration <= DateTime.UtcNow Then
                dicTempBlockRMS.Remove(strRMS)
            Else
                dicTempBlockRMS(strRMS) = dttExpiration
            End If
        Else
            ' List.Contains uses ordinal comparison, not Option Compare Text, so strRMS must match
            ' the upper-cased list entries exactly to be filtered out.
            If (dttExpiration > DateTime.UtcNow) And Not lstExcludedRMS.Contains(strRMS) Then dicTempBlockRMS.Add(strRMS, dttExpiration)
        End If

        FlushTemporaryBlocks()
        ForceRMStoCMSCheck()

    End Sub

    ' Read in temporary blocks
    Public Sub ReadTemporaryBlocks()

        Dim blnSyntaxErrors As Boolean = False

        ' The dictionary is cleared before the read, so a missing or unreadable file leaves no
        ' blocks; that exception is swallowed below.
        dicTempBlockRMS.Clear()
        Try
            Dim strData As String = File.ReadAllText(strDataDirectory & "TemporaryBlock.txt")
            Dim sr As New StringReader(strData)

            ' The exclusion list is created here only if it does not exist yet, so a list already
            ' set by SetExcludedRMS is kept.
            If lstExcludedRMS Is Nothing Then lstExcludedRMS = New List(Of String)

            While True
                Dim dttExpiration As Date
                Dim strLine As String = sr.ReadLine
                If strLine Is Nothing Then Exit While
                strLine = strLine.Trim
                If strLine <> "" Then
                    ' Splitting on spaces and dropping empty entries lets several spaces separate
                    ' the station from its expiry; words after the second are ignored.
                    Dim strWords As String() = strLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If strWords.Length >= 2 Then
                        ' The expiry is read as yyyy-MM-dd-HH:mm:ss, and dots are turned into
                        ' colons first, so a time written as HH.mm.ss is also accepted.
                        If Not Date.TryParseExact(strWords(1).Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss",
                                                  New CultureInfo("en-US"),
                                                  System.Globalization.DateTimeStyles.None, dttExpiration) Then
                            blnSyntaxErrors = True
                        Else
                            ' The first line for a station wins. A later duplicate, or an expiry
                            ' that has already passed, is discarded and marks the file for
                            ' rewriting.
                            If (dttExpiration > DateTime.UtcNow) AndAlso Not dicTempBlockRMS.ContainsKey(strWords(0)) Then
                                dicTempBlockRMS.Add(strWords(0), dttExpiration)
                            Else
                                blnSyntaxErrors = True
                            End If
                        End If
                    Else
                        blnSyntaxErrors = True
                    End If
                End If
            End While
            If blnSyntaxErrors Then FlushTemporaryBlocks()

        Catch ex As Exception

        End Try

    End Sub

    ' Flush temporary blocks file (removing expired blocks)
    Public Sub FlushTemporaryBlocks()

        Dim objSB As New StringBuilder

        For Each kvp As KeyValuePair(Of String, Date) In dicTempBlockRMS
            If kvp.Value > DateTime.UtcNow Then objSB.AppendLine(kvp.Key & " " & FormatStandardDate(kvp.Value))
        Next kvp
        Try
            File.WriteAllText(strDataDirectory & "TemporaryBlock.txt", objSB.ToString)
        Catch ex As Exception
            ' A write failure is logged, and the dictionary still holds the blocks.
            Exception("[FlushTemporaryBlocks] " & ex.Message, False)
        End Try

    End Sub

    ' RMS (pactor) that should not be accessed directly - only through the cms
    Public Function SetSelectedRMStoCMS(strRMStoCMS As String) As String

        ' Replaces the whole list on each call; entries are trimmed and upper-cased, blank lines
        ' are skipped and duplicates are kept.
        Dim sr As New StringReader(strRMStoCMS)
        lstRMStoCMS = New List(Of String)

        While True

            Dim strLine As String = sr.ReadLine
            If strLine Is Nothing Then Exit While
            strLine = strLine.Trim
            If strLine <> "" Then lstRMStoCMS.Add(strLine.ToUpper)
        End While

        ' Always returns "", because every non-blank line is accepted.
        Return ""

    End Function

    ''' <summary>
    ''' Returns the route calculator's minimum path quality from the base callsign to strRMS, capped
    ''' at 100, as text. For example, 130 becomes "100" and 42 becomes "42", and "" is returned when
    ''' no quality object comes back. objRouting must already be set.
    ''' </summary>
    Public Function GetPropagationQuality(strRMS As String, intCenterFrequency As Integer) As String

        Dim strPathQuality As String = ""
        Dim objPathQuality As PathQualityClass
        Dim min As Integer

        ' Get the path quality
        objPathQuality = objRouting.GetPropagationQuality(strBaseCallsign, strRMS, intCenterFrequency, -1)
        If Not objPathQuality Is Nothing Then
            min = objPathQuality.m_intMinPathQuality
            If min > 100 Then min = 100
            strPathQuality = min.ToString
        End If
        Return strPathQuality

    End Function

    ' Hold a message for later retry
    Public Sub HoldMessage(strMessageId As String, strRMS As String, strFrequency As String, strReason As String,
                           Optional strConnectionAttemptID As String = "", Optional strRouteDecisionID As String = "")

        ' A message without an ID cannot be keyed, so it is silently ignored.
        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return

        Dim objHoldMessage As structHoldMessage
        Dim strExtra As String
        ' A repeat hold increases the count, moves the last-failure time and overwrites only the
        ' fields given as non-empty. The first-failure time and the retry flag stay as they were.
        If dicHoldMessage.ContainsKey(strMessageId) Then
            objHoldMessage = dicHoldMessage(strMessageId)
            objHoldMessage.intFailureCount += 1
            objHoldMessage.dttLastFailure = DateTime.UtcNow
            If strRMS <> "" Then objHoldMessage.strRMS = strRMS
            If strReason <> "" Then objHoldMessage.strReason = strReason
            If strConnectionAttemptID <> "" Then objHoldMessage.strConnectionAttemptID = strConnectionAttemptID
            If strRouteDecisionID <> "" Then objHoldMessage.strRouteDecisionID = strRouteDecisionID
            ' The changed record is stored back under the same key, so the dictionary keeps the
            ' update.
            dicHoldMessage(strMessageId) = objHoldMessage
            RoutingLog("Hold message for retry: " & strMessageId & " Failures=" & objHoldMessage.intFailureCount.ToString &
                                           ", RMS=" & strRMS & ", Freq= " & strFrequency & ", Reason=" & objHoldMessage.strReason, True)
            objMessageTrace.TraceEvent(strMessageId, "HoldMessage", "Hold message for retry. Failures=" & objHoldMessage.intFailureCount.ToString &
                                           ", RMS=" & strRMS & ", Freq= " & strFrequency & ", Reason=" & objHoldMessage.strReason,
                                "", "", strRMS, "", "", 0, 0)
        Else
            objHoldMessage = New structHoldMessage
            objHoldMessage.strMessageId = strMessageId
            objHoldMessage.strRMS = strRMS
            objHoldMessage.strReason = strReason
            objHoldMessage.strConnectionAttemptID = strConnectionAttemptID
            objHoldMessage.strRouteDecisionID = strRouteDecisionID
            objHoldMessage.intFailureCount = 1
            ' First and last failure times start equal for a new hold; only later holds separate
            ' them.
            objHoldMessage.dttFirstFailure = DateTime.UtcNow
            objHoldMessage.dttLastFailure = DateTime.UtcNow
            ' Retry starts disabled, so GetMessageHoldingTime and GetMessageHoldingReason report
            ' this hold until blnEnableRetry is set.
            objHoldMessage.blnEnableRetry = False
            dicHoldMessage.Add(strMessageId, objHoldMessage)
            RoutingLog("Hold message for retry: " & strMessageId & " Failures=1, RMS=" & strRMS & ", Reason=" & strReason, True)
            objMessageTrace.TraceEvent(strMessageId, "HoldMessage", "Hold message for retry. Failures=1, RMS=" & strRMS & ", Reason=" & strReason,
                                "", "", strRMS, "", "", 0, 0)
        End If

        ' Report the event
        strExtra = "Reason=" & objHoldMessage.strReason & " Count=" & objHoldMessage.intFailureCount.ToString &
                                          " FirstUTC=" & objHoldMessage.dttFirstFailure.ToString("yyyyMMddHHmmss",
                                                                                                 CultureInfo.InvariantCulture) &
                                          " LastUTC=" & objHoldMessage.dttLastFailure.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        ' The frequency is passed to the event but is never stored on the hold record.
        Call ReportEvent("HoldMessage", strMessageId, objHoldMessage.strRMS, "", "", strExtra, strFrequency, "", objHoldMessage.strConnectionAttemptID, objHoldMessage.strRouteDecisionID)

    End Sub

    ' Add a message failure
    Public Sub MessageSendFailure(strMessageId As String, strRMS As String, strReason As String,
                                  Optional strConnectionAttemptID As String = "", Optional strRouteDecisionID As String = "")

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return

        Dim objHoldMessage As structHoldMessage
        If dicMessageFailure.ContainsKey(strMessageId) Then
            objHoldMessage = dicMessageFailure(strMessageId)
            objHoldMessage.intFailureCount += 1
            objHoldMessage.dttLastFailure = DateTime.UtcNow
            If strRMS <> "" Then objHoldMessage.strRMS = strRMS
            If strReason <> "" Then objHoldMessage.strReason = strReason
            If strConnectionAttemptID <> "" Then objHoldMessage.strConnectionAttemptID = strConnectionAttemptID
            If strRouteDecisionID <> "" Then objHoldMessage.strRouteDecisionID = strRouteDecisionID
            dicMessageFailure(strMessageId) = objHoldMessage
        Else
            objHoldMessage = New structHoldMessage
            objHoldMessage.strMessageId = strMessageId
            objHoldMessage.strRMS = strRMS
            objHoldMessage.strReason = strReason
            objHoldMessage.strConnectionAttemptID = strConnectionAttemptID
            objHoldMessage.strRouteDecisionID = strRouteDecisionID
            objHoldMessage.intFailureCount = 1
            objHoldMessage.dttFirstFailure = DateTime.UtcNow
            objHoldMessage.dttLastFailure = DateTime.UtcNow
            objHoldMessage.blnEnableRetry = False
            dicMessageFailure.Add(strMessageId, objHoldMessage)
        End If
        Call ReportEvent("SendFailure", strMessageId, objHoldMessage.strRMS, "", "", "Reason=" & objHoldMessage.strReason,
                         "", "", objHoldMessage.strConnectionAttemptID, objHoldMessage.strRouteDecisionID)

    End Sub

    ' Return details of the message failure
    Public Function MessageFailureInfo(strMessageId As String) As structHoldMessage

        Dim objHoldMessage As structHoldMessage
        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return Nothing
        objHoldMessage = New structHoldMessage
        If dicMessageFailure.ContainsKey(strMessageId) Then
            objHoldMessage = dicMessageFailure(strMessageId)
        End If
        Return objHoldMessage

    End Function

    ' Message send finished - remove any record of failed send
    Public Sub MessageSendFinished(strMessageId As String)

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return
        ' Only the failure record is cleared; any hold for the same message stays in
        ' dicHoldMessage.
        If dicMessageFailure.ContainsKey(strMessageId) Then dicMessageFailure.Remove(strMessageId)

    End Sub

    ''' <summary>
    ''' Returns -1 when the ID is empty, the message is not held, retry has been enabled or no RMS
    ''' is stored. Otherwise it returns RMSHoldTime for the stored RMS.
    ''' </summary>
    Public Function GetMessageHoldingTime(strMessageId As String) As Double

        Dim dblHoldTime As Double

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return -1
        dblHoldTime = -1
        If dicHoldMessage.ContainsKey(strMessageId) Then
            With dicHoldMessage(strMessageId)
                If .blnEnableRetry Or .strRMS = "" Then
                    dblHoldTime = -1
                Else
                    dblHoldTime = RMSHoldTime(.strRMS)
                End If
            End With
        End If
        Return dblHoldTime

    End Function

    ' Return reason message cannot be currently sent
    Public Function GetMessageHoldingReason(strMessageId As String) As String

        Dim strReason As String = ""

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return ""
        If dicHoldMessage.ContainsKey(strMessageId) Then
            With dicHoldMessage(strMessageId)
                ' Once retry is enabled the reason is no longer reported, even though the record
                ' stays.
                If Not .blnEnableRetry Then strReason = .strReason
            End With
        End If
        Return strReason

    End Function

    ' Return number of times message retry has failed
    Public Function GetMessageTryCount(strMessageId As String) As Integer

        Dim intCount As Integer = 0

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return 0
        ' A message that is not held reports 0, the same as one never tried.
        If dicHoldMessage.ContainsKey(strMessageId) Then intCount = dicHoldMessage(strMessageId).intFailureCount
        Return intCount

    End Function

    ' Return RMS that message is currently being held for
    Public Function GetHeldMessageRMS(strMessageId As String) As String

        Dim strRMS As String = ""

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return ""
        If dicHoldMessage.ContainsKey(strMessageId) Then strRMS = dicHoldMessage(strMessageId).strRMS
        Return strRMS

    End Function

    ' Message is to be reprocessed
    Public Function ReleaseHeldMessage(strMessageId As String, Optional strConnectionAttemptID As String = "",
                                       Optional strRouteDecisionID As String = "") As Boolean

        Dim success As Boolean = False

        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId = "" Then Return False
        If dicHoldMessage.ContainsKey(strMessageId) Then
            ' The record is copied out before removal, so its RMS, reason and count are still
            ' available for the event below.
            Dim objHoldMessage As structHoldMessage = dicHoldMessage(strMessageId)
            With objHoldMessage
                If strConnectionAttemptID = "" Then strConnectionAttemptID = .strConnectionAttemptID
                If strRouteDecisionID = "" Then strRouteDecisionID = .strRouteDecisionID
            End With
            dicHoldMessage.Remove(strMessageId)
            RoutingLog("Release held message: " & strMessageId, False)
            success = True
            With objHoldMessage
                Call ReportEvent("ReleaseMessageHold", strMessageId, .strRMS, "", "",
                                 "Reason=" & .strReason & " Count=" & .intFailureCount.ToString, "", "",
                                 strConnectionAttemptID, strRouteDecisionID)
            End With
        End If

        If success Then ForceMessageQueueScan()
        ' False means no hold existed for this ID, and no scan was requested.
        Return success

    End Function

    ''' <summary>
    ''' Sets the scan flag and resets the last-scan time to the earliest possible date, so the time
    ''' since the last scan is as large as it can be.
    ''' </summary>
    Public Sub ForceMessageQueueScan()
        blnNeedMessageQueueScan = True
        dttLastMessageQueueScan = DateTime.MinValue
    End Sub

    ' Release any messages being held for a particular RMS
    Public Sub ReleaseAllHeldMessagesForRMS(strRMS As String)

        Dim lstMessages As New List(Of String)

        ' Make a temporary list since we will be changing this list
        For Each kvp As KeyValuePair(Of String, structHoldMessage) In dicHoldMessage
            ' Under Option Compare Text this equality ignores case, so "ab1cd" releases holds
            ' stored as "AB1CD".
            If kvp.Value.strRMS = strRMS Then lstMessages.Add(kvp.Key)
        Next kvp

        ' Keys are removed only after the loop, because removing entries while enumerating the
        ' dictionary itself would throw an InvalidOperationException.
        If lstMessages.Count > 0 Then
            RoutingLog("Release all (" & lstMessages.Count & ") messages being held for " & strRMS, False)
            For Each item As String In lstMessages
                dicHoldMessage.Remove(item)
                RoutingLog("Release message held for " & strRMS & ": " & item, False)
            Next item
        End If
        ForceMessageQueueScan()

    End Sub

    ' Mark RMS as unable to be accessed by peer-to-peer
    Public Sub RecordBusyRMS(strCallsign As String, Optional strFrequency As String = "", Optional blnSetFirstTime As Boolean = False,
                             Optional strCaller As String = "")

        Dim objBusyRMS As structBusyRMS

        If strCallsign Is Nothing OrElse strCallsign = "" Then Return

        If dicBusyRMS.ContainsKey(strCallsign) Then
            objBusyRMS = dicBusyRMS(strCallsign)
            objBusyRMS.intFailureCount += 1
            objBusyRMS.blnEnableBusyRetry = False
            If blnSetFirstTime Then objBusyRMS.dttFirstFailure = DateTime.UtcNow
            objBusyRMS.dttLastFailure = DateTime.UtcNow
            ' An empty frequency keeps the one stored earlier, although the log line just after
            ' shows the empty value passed in.
            If strFrequency <> "" Then objBusyRMS.strFrequency = strFrequency
            dicBusyRMS(strCallsign) = objBusyRMS
            If strCaller <> "*" Then RoutingLog("Mark station busy: " & strCallsign & " (" & strFrequency &
                                           ") Failures = " & objBusyRMS.intFailureCount.ToString & " " & strCaller, True)
        Else
            objBusyRMS = New structBusyRMS
            objBusyRMS.strCalllsign = strCallsign
            objBusyRMS.strFrequency = strFrequency
            objBusyRMS.intFailureCount = 1
            objBusyRMS.dttFirstFailure = DateTime.UtcNow
            objBusyRMS.dttLastFailure = DateTime.UtcNow
            ' The busy-ignore time and blnIgnoreBusy are set only when the record is created;
            ' later busy reports leave them unchanged.
            objBusyRMS.dttLastBusyIgnoreTime = DateTime.UtcNow
            objBusyRMS.blnEnableBusyRetry = False
            objBusyRMS.blnIgnoreBusy = False
            dicBusyRMS.Add(strCallsign, objBusyRMS)
            If strCaller <> "*" Then RoutingLog("Mark station busy: " & strCallsign & " (" & strFrequency & ") Failures = 1 " & strCaller, True)
        End If

        ReportEvent("BusyRMS", "", strCallsign, "", "", "Freq=" & strFrequency, "", "", "", "")

        ForceRMStoCMSCheck()
    End Sub

End Module
