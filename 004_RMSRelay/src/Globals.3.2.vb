Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Threading
Imports RoutingLib
Imports RouteObject = RoutingLib.RoutingObject
Imports RMSDatabaseLib
Imports RMSDatabaseLib.MessagingDatabaseModel
Imports System.Net.Mail
Imports System.IO
Imports WinlinkInterop
Imports WinlinkMQTT
Imports WinlinkServiceClasses
Imports System.Threading.ThreadPool
Imports RMS_Relay.ClassExtensions
Imports RMS_Relay.HybridRoutingClients
Imports System.Security.Cryptography

Partial Public Module Globals

    Public Function SetUpRoutingInformation() As String
        Dim strErrorMsg As String
        Dim strSection As String = "Starting"

        Try
            'Set up access to the routing and propagation information
            'The routing object will be used while processing incoming mail.
            'It accesses the database and is more up to date than the files

            strSection = "Check objRouting"
            If objRouting Is Nothing Then
                Exception("[SetUpRoutingInformation] objRouting is null", False)
                Return "[SetUpRoutingInformation] objRouting is null"
            End If

            strSection = "Check master station"
            blnAutoUpdateMasterDatabase = objINIFile.GetBoolean("Properties", "Auto update network database", True)

            blnIsMasterRMS = objINIFile.GetBoolean("Properties", "Master RMS", False)
            ' A Master RMS setting is turned off when blnAllowMasterRMS is false.
            If blnAllowMasterRMS = False And blnIsMasterRMS = True Then SetMasterRMS(False)

            strSection = "Start loading propagation matrix"
            'SyncLock ensures only one thread can access these variables at a time
            'This prevents the program from stepping on itself

            SyncLock objPropagationLock
                Dim strSectionTemp As String = ""
                Try
                    Dim strTemp As String

                    strSectionTemp = "SetUseLocalDatabase"
                    strSection = "Set local Database"
                    objRouting.SetUseLocalDatabase(UseSQLdatabase)

                    strSectionTemp = "SetDataFolder"
                    objRouting.SetProgramFolder(strExecutionDirectory)
                    objRouting.SetDataFolder(strDataDirectory)
                    objRouting.SetLogsFolder(strLogsDirectory)

                    strSectionTemp = "SetStringParameter"

                    strSectionTemp = "GetRmsRelayOptions"
                    strTemp = GetRmsRelayOptions(False)

                    strSectionTemp = "LoadPropagationMatrix"
                    strSection = "Call LoadPropagationMatrix"

                    strErrorMsg = objRouting.LoadPropagationMatrix(strBaseCallsign, strServiceCodes, strTemp)
                    strSection = "Finished LoadPropagationMatrix"

                    strSectionTemp = "Finished"
                Catch ex As Exception
                    Exception("[SetUpRoutingInformation.S1] (" & strSectionTemp & ") " & Err.Description, False)
                End Try
            End SyncLock

            ' An empty message from LoadPropagationMatrix means success. Any other message returns
            ' at once, so blocked, co-located and network parameters are not applied.
            If strErrorMsg = "" Then
                blnHaveRoutingTable = True
                blnHaveMPS = True
                RoutingLog("Propagation matrix successfully loaded", True)
            Else
                blnHaveRoutingTable = False
                RoutingLog("Error loading propagation matrix: " & strErrorMsg, HybridOperatingMode)
                Return strErrorMsg
            End If

            Dim strRMSexclude As String

            'Exclusion list applies to both RO and CMS forwarding
            Try
                strSection = "Set blocked RMS"
                ' A missing or unreadable file throws. The empty Catch leaves lstExcludedRMS as it
                ' was and setup continues.
                strRMSexclude = File.ReadAllText(strDataDirectory & "BlockedRMS.txt")
                If Not strRMSexclude Is Nothing Then
                    ' When blnRoForwardToSelectedRMS is off, the file is read but an empty list is
                    ' applied, clearing all exclusions.
                    If blnRoForwardToSelectedRMS Then
                        strErrorMsg = SetExcludedRMS(strRMSexclude)
                    Else
                        strErrorMsg = SetExcludedRMS("")
                    End If
                    If strErrorMsg <> "" Then Return strErrorMsg
                End If
            Catch
            End Try

            strSection = "Load temporary blocked RMS"
            ReadTemporaryBlocks()

            strSection = "Load selected RMS to CMS"

            ' The list is reset before the flag test, so with blnForwardToSelectedRMS off it stays
            ' empty. A missing file is swallowed below and also leaves it empty.
            lstRMStoCMS = New List(Of String)

            If blnForwardToSelectedRMS Then
                'Load a list of RMS to forward stored mail to. If no file then don't forward at all.
                'If file exists but is empty then enable forwarding to any RMS.
                Dim strRMStoCMS As String
                Try
                    strRMStoCMS = File.ReadAllText(strDataDirectory & "SelectedRMStoCMS.dat")
                    If Not strRMStoCMS Is Nothing Then
                        SetSelectedRMStoCMS(strRMStoCMS)
                    End If
                Catch
                End Try
            End If

            Dim strParam As String
            Dim strPactor As String

            strSection = "Set Pactor levels"
            ' Sent as "min;max". For example, levels 1 and 4 give "1;4".
            strParam = intMinPactorLevel.ToString & ";" & intMaxPactorLevel.ToString
            objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "PactorLevels", strParam)

            '[2.4.20.1]
            strPactor = ""
            ' Letters are appended in a fixed order: both options give "PV", neither gives an
            ' empty string.
            If blnForwardViaPactor Then strPactor = strPactor & "P"
            If blnForwardViaVara Then strPactor = strPactor & "V"
            objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "ForwardingProtocols", strPactor)

            strSection = "Setup propagation overrides"
            strPropagationOverride = objINIFile.GetString("Properties", "Propagation Override", "")

            'Set up any co-located RMS
            strSection = "Setup co-located RMS"
            blnEnableCoLocatedRMS = objINIFile.GetBoolean("Properties", "Enable CoLocated RMS", False)
            dicCoLocatedRMS = New Dictionary(Of String, clsCoLocatedRMS)
            Dim strCoLocatedIni As String = objINIFile.GetString("Properties", "CoLocatedRMS", "")
            ' The list is entries separated by "^", each "callsign;address;port". A trailing "^"
            ' is dropped first so Split yields no empty last entry. For
            ' "CALL1;host1;8772^CALL2;host2;8773^" strCoLocatedRMS becomes "CALL1;CALL2".
            If strCoLocatedIni.EndsWith("^") Then
                strCoLocatedIni = strCoLocatedIni.Substring(0, strCoLocatedIni.Length - 1)
            End If
            strCoLocatedRMS = ""
            If strCoLocatedIni <> "" Then
                Dim args() As String = strCoLocatedIni.Split("^"c)
                If args.Count > 0 Then
                    For Each strArg As String In args
                        Dim parms() As String = strArg.Split(";"c)
                        strCoLocatedRMS = strCoLocatedRMS & parms(0) & ";"
                        Dim objCoLocated As New clsCoLocatedRMS
                        objCoLocated.strCallsign = parms(0)
                        ' An entry without a ';' throws here, with the same result: the outer
                        ' Catch logs it and the rest of setup is skipped.
                        objCoLocated.strIPAddress = parms(1)
                        Try
                            ' A missing or non-numeric port is ignored, and intPort keeps whatever
                            ' a new clsCoLocatedRMS starts with.
                            objCoLocated.intPort = Convert.ToInt32(parms(2))
                        Catch ex As Exception
                        End Try
                        ' Dictionary keys compare case-sensitively here whatever Option Compare
                        ' Text says. A repeated callsign throws, the outer Catch logs it, and the
                        ' remaining setup, including LoadNetworkParameters, is skipped.
                        dicCoLocatedRMS.Add(objCoLocated.strCallsign, objCoLocated)
                    Next
                    strCoLocatedRMS = strCoLocatedRMS.Substring(0, strCoLocatedRMS.Length - 1)
                End If
            End If

            SyncLock objPropagationLock
                strSection = "Set routing parameters"
                Try
                    ' An unrecognized name is only logged; the remaining parameters are still set.
                    If Not objRouting.SetIntParameter("MIN PACTOR MODE", intMinPactorLevel) Then RoutingLog("Unrecognized parameter: MIN PACTOR MODE", True)

                    If Not objRouting.SetIntParameter("MAX PACTOR MODE", intMaxPactorLevel) Then RoutingLog("Unrecognized parameter: MAX PACTOR MODE", True)

                    If Not objRouting.SetIntParameter("MAX CALL HISTORY BIAS", intMaxCallHistoryBias) Then RoutingLog("Unrecognized parameter: MAX CALL HISTORY BIAS", True)

                    If Not objRouting.SetIntParameter("PROPAGATION SLEEP", intPropagationSleep) Then RoutingLog("Unrecognized parameter: PROPAGATION SLEEP", True)

                    If Not objRouting.SetStringParameter("RADIO FORWARDING HOURS", strRadioForwardingHours) Then RoutingLog("Unrecognized parameter: RADIO FORWARDING HOURS", True)

                    strSection = "Set SFI"
                    If Not objRouting.SetIntParameter("SFI", intSFI) Then RoutingLog("Unrecognized parameter: SFI", True)

                    objRouting.SetDoubleParameter("VARA SPEED FACTOR", dblVaraSpeedFactor)

                    'Minimum acceptable path score. A target site with a path quality higher than this value is marked as reachable (below) when calculating the propagation matrix.
                    'This affects network connectivity.
                    strSection = "Set minimum path quality"
                    RoutingLog("Minimum path quality = " & intMinPathQuality.ToString & "; Minimum path reliability = " & intMinPathReliability.ToString, False)

                    objRouting.SetNetworkParameter(strSiteCallsign, strPassword, "MinReqPath", intMinPathQuality.ToString & ";" & intMinPathReliability.ToString)
                    ' The SQL copy is written only when UseSQLdatabase is on; objRouting receives
                    ' the value either way.
                    If UseSQLdatabase() Then objSQLdatabase.SetNetworkParameter(strSiteCallsign, "MinReqPath", intMinPathQuality.ToString & ";" & intMinPathReliability.ToString)

                    strSection = "Set propagation overrides"
                    If strPropagationOverride <> "" Then RoutingLog("Propagation override = " & strPropagationOverride, False)
                    objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "PropOverride", strPropagationOverride)
                    If UseSQLdatabase() Then objSQLdatabase.SetNetworkParameter(strBaseCallsign, "PropOverride", strPropagationOverride)

                    strSection = "Set forwarding hours"
                    RoutingLog("Radio forwarding hours = " & strRadioForwardingHours, False)
                    objRouting.SetNetworkParameter(strSiteCallsign, strPassword, "ForwardingHours", strRadioForwardingHours)
                    If UseSQLdatabase() Then objSQLdatabase.SetNetworkParameter(strSiteCallsign, "ForwardingHours", strRadioForwardingHours)

                    'Set co-located RMS
                    strSection = "Set co-located RMS"
                    ' When disabled, empty values are written to both stores, so an earlier
                    ' co-located list is cleared.
                    If blnEnableCoLocatedRMS = True Then
                        objRouting.SetStringParameter("COLOCATED RMS", strCoLocatedRMS)
                        objRouting.SetNetworkParameter(strSiteCallsign, strPassword, "CoLocatedRMS", strCoLocatedRMS)
                        If UseSQLdatabase() Then objSQLdatabase.SetNetworkParameter(strSiteCallsign, "CoLocatedRMS", strCoLocatedRMS)
                    Else
                        objRouting.SetStringParameter("COLOCATED RMS", "")
                        objRouting.SetNetworkParameter(strSiteCallsign, strPassword, "CoLocatedRMS", "")
                        If UseSQLdatabase() Then objSQLdatabase.SetNetworkParameter(strSiteCallsign, "CoLocatedRMS", "")
                    End If
                Catch ex As Exception
                    ' An exception here skips the remaining parameters in this block, but setup
                    ' continues with LoadNetworkParameters.
                    Exception("[SetUpRoutingInformation.RoutingParam] (" & strSection & ") " & Err.Description, False)
                End Try

            End SyncLock

            strSection = "Call LoadNetworkParameters"
            LoadNetworkParameters()

            strSection = "Call ForceRMStoCMSCheck"
            ForceRMStoCMSCheck()
        Catch ex As Exception
            Exception("[SetUpRoutingInformation] (" & strSection & ") : " & Err.Description, False)
            RoutingLog("[SetUpRoutingInformation] (" & strSection & ") : " & Err.Description, False)
        End Try
        Return ""
    End Function

    Private Sub LoadNetworkParameters()

        Dim strIntNames() As String = {"RF POWER", "REQUIRED SNR", "MAX DELAY HOURS",
                                        "MIN PATH QUALITY", "MIN PATH RELIABILITY", "MAX MPS"}

        Dim strDoubleNames() As String = {"MULTIPATH TOLERANCE", "MULTIPATH DELAY", "HOP DELAY"}
        Dim strBoolNames() As String = {"AUTOMATIC PATH ADJUSTMENT"}
        Dim strParameter As String

        If objRouting Is Nothing Then Exit Sub

        objNetParametersFile = New INIFile("Data\NetworkParameters.ini", False, False)
        ' If the file does not load, no routing or scheduling value is changed.
        If objNetParametersFile.Load(False) Then

            RoutingLog("Loading network parameters from NetworkParameters.ini", True)
            SyncLock objPropagationLock
                'Set integer parameters
                For Each strParameter In strIntNames
                    ' Each parameter has its own Try, so one bad value does not stop the others.
                    Try
                        ' Only keys present in the file are applied, so a missing key keeps
                        ' objRouting's current value instead of the default 0 passed to
                        ' GetInteger.
                        If objNetParametersFile.ParameterExists("Routing", strParameter) Then
                            If Not objRouting.SetIntParameter(strParameter, objNetParametersFile.GetInteger("Routing", strParameter, 0)) Then RoutingLog("Unrecognized parameter: " & strParameter, False)
                        End If
                    Catch ex As Exception
                        Exception("[LoadNetworkParameters] Set integer parameter " & strParameter & ": " & Err.Description, False)
                    End Try
                Next

                'Set double parameters
                For Each strParameter In strDoubleNames
                    Try
                        If objNetParametersFile.ParameterExists("Routing", strParameter) Then
                            If Not objRouting.SetDoubleParameter(strParameter, objNetParametersFile.GetDouble("Routing", strParameter, 0)) Then RoutingLog("Unrecognized parameter: " & strParameter, True)
                        End If
                    Catch ex As Exception
                        Exception("[LoadNetworkParameters] Set double parameter " & strParameter & ": " & Err.Description, False)
                    End Try
                Next

                'Set boolean parameters
                For Each strParameter In strBoolNames
                    Try
                        If objNetParametersFile.ParameterExists("Routing", strParameter) Then
                            If Not objRouting.SetBoolParameter(strParameter, objNetParametersFile.GetBoolean("Routing", strParameter, True)) Then RoutingLog("Unrecognized parameter: " & strParameter, True)
                        End If
                    Catch ex As Exception
                        Exception("[LoadNetworkParameters] Set boolean parameter " & strParameter & ": " & Err.Description, False)
                    End Try

                Next
            End SyncLock

            'Load schedule and sending timer values
            Try
                ' The current value is passed as the default, so a missing key leaves it
                ' unchanged. All eight share one Try, so an exception stops the ones after it.
                intBestChanChannelSettleTime = objNetParametersFile.GetInteger("Scheduling", "Channel Settle Time", intBestChanChannelSettleTime)
                intBestChanFreeSeconds = objNetParametersFile.GetInteger("Scheduling", "Channel Free Time", intBestChanFreeSeconds)
                intBusyBaseTimeout = objNetParametersFile.GetInteger("Scheduling", "Busy Base Time", intBusyBaseTimeout)
                intBusyIncTimeout = objNetParametersFile.GetInteger("Scheduling", "Busy Increment Time", intBusyIncTimeout)
                intUnreachableBaseTimeout = objNetParametersFile.GetInteger("Scheduling", "Unreachable Base Time", intUnreachableBaseTimeout)
                intUnreachableIncTimeout = objNetParametersFile.GetInteger("Scheduling", "Unreachable Increment Time", intUnreachableIncTimeout)
                intDelayAfterSendOrReceive = objNetParametersFile.GetInteger("Scheduling", "Delay After Send Receive", intDelayAfterSendOrReceive)
                intManualStopTime = objNetParametersFile.GetInteger("Scheduling", "Delay After Manual Stop", intManualStopTime)

            Catch ex As Exception
                Exception("[LoadNetworkParameters] Scheduling and sending parameters: " & Err.Description, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Validates one range per line in "low-high" form and logs each valid one; no value is passed
    ''' to objRouting here. Checking stops at the first bad line and its message is returned, after
    ''' earlier lines were already logged. An empty result means every line passed. intType picks
    ''' the wording: 1 allowed, 2 excluded, 3 Pactor 3/4. Any other value gives no message even for
    ''' a bad line.
    ''' </summary>
    Public Function SetFrequencyRestriction(ByVal strExcludedFrequencies As String, ByVal intType As Integer) As String

        Dim strBuf As String
        Dim reader As New StringReader(strExcludedFrequencies)
        Dim strResult As String = ""
        Dim dblLowFreq As Double
        Dim dblHighFreq As Double

        If objRouting Is Nothing Then Return "Routing not set up"

        SyncLock objPropagationLock
            Do
                strBuf = reader.ReadLine
                If strBuf Is Nothing Then Exit Do
                strBuf = strBuf.Trim

                If strBuf = "" Then
                    'do nothing
                Else
                    ' Any extra '-' in the line, such as a negative value, gives more than two
                    ' parts and is rejected.
                    Dim args() As String = strBuf.Split("-"c)
                    If args.Count <> 2 Then
                        Select Case intType
                            Case 1 : strResult = "Invalid allowed frequency range: " & strBuf
                            Case 2 : strResult = "Invalid exclude frequency range: " & strBuf
                            Case 3 : strResult = "Invalid P3/P4 frequency range: " & strBuf
                        End Select
                        Exit Do
                    End If
                    dblLowFreq = ConvertStringToDouble(args(0).Trim, "")
                    dblHighFreq = ConvertStringToDouble(args(1).Trim, "")
                    If dblLowFreq >= dblHighFreq Then
                        Select Case intType
                            Case 1 : strResult = "Invalid allowed frequency. Low frequency must be less than high freq: " & strBuf
                            Case 2 : strResult = "Invalid exclude frequency. Low frequency must be less than high freq: " & strBuf
                            Case 3 : strResult = "Invalid P3/P4 frequency. Low frequency must be less than high freq: " & strBuf
                        End Select
                        Exit Do
                    End If
                    ' Both ends must lie within 1000 to 72000 inclusive. For example, "7000-7300"
                    ' passes and "500-7300" fails.
                    If dblLowFreq < 1000 Or dblLowFreq > 72000 Or
                                    dblHighFreq < 1000 Or dblHighFreq > 72000 Then
                        Select Case intType
                            Case 1 : strResult = "Invalid allowed frequency. Frequencies must be in the range 1000 to 72000: " & strBuf
                            Case 2 : strResult = "Invalid exclude frequency. Frequencies must be in the range 1000 to 72000: " & strBuf
                            Case 3 : strResult = "Invalid P3/P4 frequency. Frequencies must be in the range 1000 to 72000: " & strBuf
                        End Select
                        Exit Do
                    End If
                End If

                Select Case intType
                    Case 1
                        ' Commas are replaced so the log shows a dot decimal under locales that
                        ' use a comma. For example, 7100,5 is logged as 7100.5.
                        RoutingLog("Allowed frequencies: " & dblLowFreq.ToString.Replace(",", ".") & "-" & dblHighFreq.ToString.Replace(",", "."), True)
                    Case 2
                        RoutingLog("Exclude frequencies: " & dblLowFreq.ToString.Replace(",", ".") & "-" & dblHighFreq.ToString.Replace(",", "."), True)
                    Case 3
                        RoutingLog("Pactor 3/4 frequencies: " & dblLowFreq.ToString.Replace(",", ".") & "-" & dblHighFreq.ToString.Replace(",", "."), True)
                End Select

            Loop
        End SyncLock
        Return strResult
    End Function

    ''' <summary>
    ''' Replaces the whole exclusion list. Blank lines are skipped, entries are upper-cased and
    ''' duplicates are kept. Empty text gives an empty list. Always returns an empty string.
    ''' </summary>
    Public Function SetExcludedRMS(ByVal strExcludedRMS As String) As String
        Dim strBuf As String
        Dim reader As New StringReader(strExcludedRMS)

        lstExcludedRMS = New List(Of String)

        Do
            strBuf = reader.ReadLine
            If strBuf Is Nothing Then Exit Do
            strBuf = strBuf.Trim
            If strBuf = "" Then
                'do nothing
            Else
                lstExcludedRMS.Add(strBuf.ToUpper)
            End If
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' An expiry at or before now lifts an existing block. A new block is added only when its
    ''' expiry is in the future and the station is not already on lstExcludedRMS. The file is
    ''' rewritten and the RMS-to-CMS check forced on every call, even when nothing changed.
    ''' </summary>
    Public Sub SetTemporaryBlock(ByVal strRMS As String, ByVal dttExpiration As Date)

        If dicTempBlockRMS.ContainsKey(strRMS) Then
            If dttExpiration <= Date.UtcNow Then
                dicTempBlockRMS.Remove(strRMS)
            Else
                dicTempBlockRMS(strRMS) = dttExpiration
            End If
        ElseIf dttExpiration > Date.UtcNow And Not lstExcludedRMS.Contains(strRMS) Then
            dicTempBlockRMS.Add(strRMS, dttExpiration)
        End If
        FlushTemporaryBlocks()
        ForceRMStoCMSCheck()
    End Sub

    ''' <summary>
    ''' Each line is a callsign, a space and an expiry read by ParseStandardDate, matching what
    ''' FlushTemporaryBlocks writes. Expired or malformed lines are dropped and the file is
    ''' rewritten without them. If the file is missing, the exception is swallowed and the
    ''' dictionary stays empty, having been cleared first.
    ''' </summary>
    Public Sub ReadTemporaryBlocks()
        Dim blnFlush As Boolean = False
        dicTempBlockRMS.Clear()
        Try
            Dim strData As String = File.ReadAllText(strDataDirectory & "TemporaryBlock.txt")
            Dim reader As New StringReader(strData)
            Dim strBuf As String

            lstExcludedRMS = New List(Of String)

            Do
                strBuf = reader.ReadLine
                If strBuf Is Nothing Then Exit Do
                strBuf = strBuf.Trim
                If strBuf = "" Then
                    'do nothing
                Else
                    Dim args() As String = strBuf.Split(" "c)
                    If args.Length >= 2 Then
                        Dim dttExpire As Date = ParseStandardDate(args(1))
                        If dttExpire > Date.UtcNow Then
                            ' A callsign listed twice throws on Add. The Catch below then ends
                            ' reading, so later lines are not loaded.
                            dicTempBlockRMS.Add(args(0), dttExpire)
                        Else
                            blnFlush = True
                        End If
                    Else
                        blnFlush = True
                    End If
                End If
            Loop

            If blnFlush Then FlushTemporaryBlocks()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes only unexpired entries, so expired blocks drop out of the file. An empty dictionary
    ''' leaves an empty file. Callsigns must not contain spaces, since the reader splits each line
    ''' on spaces. On a write failure the in-memory blocks are kept and the error is logged.
    ''' </summary>
    Public Sub FlushTemporaryBlocks()
        Dim strData As New StringBuilder
        For Each kvp As KeyValuePair(Of String, Date) In dicTempBlockRMS
            If kvp.Value > Date.UtcNow Then
                strData.AppendLine(kvp.Key & " " & FormatStandardDate(kvp.Value))
            End If
        Next

        Try
            File.WriteAllText(strDataDirectory & "TemporaryBlock.txt", strData.ToString)
        Catch ex As Exception
            Exception("[FlushTemporaryBlocks] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces lstRMStoCMS the same way SetExcludedRMS does. Empty text gives an empty list, which
    ''' the caller's comment treats as forwarding to any RMS.
    ''' </summary>
    Public Function SetSelectedRMStoCMS(ByVal strRMStoCMS As String) As String
        Dim strBuf As String
        Dim reader As New StringReader(strRMStoCMS)

        lstRMStoCMS = New List(Of String)

        Do
            strBuf = reader.ReadLine
            If strBuf Is Nothing Then Exit Do
            strBuf = strBuf.Trim
            If strBuf = "" Then
                'do nothing
            Else
                lstRMStoCMS.Add(strBuf.ToUpper)
            End If
        Loop
        Return ""
    End Function

    Public Function GetPropagationQuality(ByVal strRMS As String, ByVal intCenterFrequency As Integer) As String
        Dim objPQ As PathQualityClass
        Dim strQuality As String = ""

        objPQ = objRouting.GetPropagationQuality(strBaseCallsign, strRMS, intCenterFrequency, -1)
        If Not objPQ Is Nothing Then
            ' Returns an empty string when objRouting finds no path quality for the station.
            strQuality = objPQ.m_intMinPathQuality.ToString
        End If
        Return strQuality
    End Function

    Public Sub HoldMessage(ByVal strMessageId As String, ByVal strRMS As String, ByVal strFrequency As String, ByVal strReason As String)

        If strMessageId Is Nothing OrElse strMessageId = "" Then Exit Sub
        Dim expMessage As structHoldMessage

        If dicHoldMessage.ContainsKey(strMessageId) Then
            expMessage = dicHoldMessage(strMessageId)
            expMessage.intFailureCount += 1
            expMessage.dttLastFailure = Date.UtcNow
            ' RMS and reason are only replaced by non-empty values, so a repeat failure without
            ' them keeps the earlier ones. The log lines below still print the strRMS argument,
            ' which may be empty.
            If strRMS <> "" Then expMessage.strRMS = strRMS
            If strReason <> "" Then expMessage.strReason = strReason
            dicHoldMessage(strMessageId) = expMessage
            RoutingLog("Hold message for retry: " & strMessageId &
                       " Failures=" & expMessage.intFailureCount.ToString &
                           ", RMS=" & strRMS &
                          ", Freq= " & strFrequency &
                        ", Reason=" & expMessage.strReason, True)
            ReportEvent("HoldMessage", strMessageId, strRMS, "", "",
                        "Hold for retry. Failures=" & expMessage.intFailureCount.ToString &
                                            ", RMS=" & strRMS &
                                           ", Freq= " & strFrequency &
                                         ", Reason=" & expMessage.strReason)
            objMessageTrace.Log(strMessageId, "HoldMessage",
                      "Hold message for retry. " &
                                           "Failures=" & expMessage.intFailureCount.ToString &
                                            ", RMS=" & strRMS &
                                           ", Freq= " & strFrequency &
                                         ", Reason=" & expMessage.strReason, "", "", strRMS, "", "", 0, 0)
        Else
            expMessage = New structHoldMessage
            expMessage.strMessageId = strMessageId
            expMessage.strRMS = strRMS
            expMessage.strReason = strReason
            expMessage.intFailureCount = 1
            expMessage.dttFirstFailure = Date.UtcNow
            expMessage.dttLastFailure = Date.UtcNow
            ' New holds start with retry disabled. Repeat calls here leave blnEnableRetry as it
            ' was.
            expMessage.blnEnableRetry = False
            dicHoldMessage.Add(strMessageId, expMessage)
            ReportEvent("HoldMessage", strMessageId, strRMS, "", "",
                        "Hold for retry. Failures=" & expMessage.intFailureCount.ToString &
                                        ", RMS=" & strRMS &
                                       ", Freq= " & strFrequency &
                                     ", Reason=" & expMessage.strReason)
            RoutingLog("Hold message for retry: " & strMessageId & " Failures=1, RMS=" & strRMS & ", Reason=" & strReason, True)
            objMessageTrace.Log(strMessageId, "HoldMessage", "Hold message for retry. Failures=1, RMS=" & strRMS & ", Reason=" & strReason, "", "", strRMS, "", "", 0, 0)
        End If

        ' This event is raised on every call, on top of the one in each branch, so each hold
        ' reports two HoldMessage events. The first-failure time is UTC and shows no date.
        ReportEvent("HoldMessage", strMessageId, strRMS, "", "",
                    "Reason=" & strReason &
                    " Count=" & expMessage.intFailureCount.ToString &
                    " First=" & expMessage.dttFirstFailure.ToString("HH:mm:ss"))

    End Sub

    Public Sub MessageSendFailure(ByVal strMessageId As String, ByVal strRMS As String, ByVal strReason As String)

        If strMessageId Is Nothing OrElse strMessageId = "" Then Exit Sub
        Dim expMessage As structHoldMessage

        ' Uses dicMessageFailure, separate from dicHoldMessage, with the same update rules as
        ' HoldMessage. The entry lasts until MessageSendFinished removes it.
        If dicMessageFailure.ContainsKey(strMessageId) Then
            expMessage = dicMessageFailure(strMessageId)
            expMessage.intFailureCount += 1
            expMessage.dttLastFailure = Date.UtcNow
            If strRMS <> "" Then expMessage.strRMS = strRMS
            If strReason <> "" Then expMessage.strReason = strReason
            dicMessageFailure(strMessageId) = expMessage
        Else
            expMessage = New structHoldMessage
            expMessage.strMessageId = strMessageId
            expMessage.strRMS = strRMS
            expMessage.strReason = strReason
            expMessage.intFailureCount = 1
            expMessage.dttFirstFailure = Date.UtcNow
            expMessage.dttLastFailure = Date.UtcNow
            expMessage.blnEnableRetry = False
            dicMessageFailure.Add(strMessageId, expMessage)
        End If
        ReportEvent("SendFailure", strMessageId, strRMS, "", "", "Reason=" & strReason)
    End Sub

    Public Function MessageFailureInfo(ByVal strMessageId As String) As structHoldMessage
        ' An empty id returns Nothing, while an unknown id returns a new structHoldMessage, so
        ' callers must handle both.
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return Nothing
        Dim expMessage As New structHoldMessage

        If dicMessageFailure.ContainsKey(strMessageId) Then
            expMessage = dicMessageFailure(strMessageId)
        End If
        Return expMessage

    End Function

    Public Sub MessageSendFinished(ByVal strMessageId As String)
        If strMessageId Is Nothing OrElse strMessageId = "" Then Exit Sub

        If dicMessageFailure.ContainsKey(strMessageId) Then
            dicMessageFailure.Remove(strMessageId)
        End If
    End Sub

    Public Function GetMessageHoldingTime(ByVal strMessageId As String) As Double
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return -1
        Dim dblTime As Double = -1
        Dim expMessage As structHoldMessage

        If dicHoldMessage.ContainsKey(strMessageId) Then
            expMessage = dicHoldMessage(strMessageId)
            ' -1 means no hold time applies: the id is not held, retry has been enabled, or no RMS
            ' was recorded.
            If expMessage.blnEnableRetry Or expMessage.strRMS = "" Then
                dblTime = -1
            Else
                dblTime = RMSHoldTime(expMessage.strRMS)
            End If
        End If
        Return dblTime

    End Function

    Public Function GetMessageHoldingReason(ByVal strMessageId As String) As String
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return ""
        Dim strReason As String = ""
        Dim expMessage As structHoldMessage

        If dicHoldMessage.ContainsKey(strMessageId) Then
            expMessage = dicHoldMessage(strMessageId)
            ' The reason is hidden once retry has been enabled.
            If Not expMessage.blnEnableRetry Then strReason = expMessage.strReason
        End If
        Return strReason
    End Function

    Public Function GetMessageTryCount(ByVal strMessageId As String) As Integer
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return 0
        Dim intTries As Integer = 0

        If dicHoldMessage.ContainsKey(strMessageId) Then
            ' Counts only HoldMessage calls. Failures recorded by MessageSendFailure live in a
            ' separate dictionary and are not included.
            intTries = dicHoldMessage(strMessageId).intFailureCount
        End If
        Return intTries
    End Function

    Public Function GetHeldMessageRMS(ByVal strMessageId As String) As String
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return ""
        Dim strRMS As String = ""

        If dicHoldMessage.ContainsKey(strMessageId) Then
            strRMS = dicHoldMessage(strMessageId).strRMS
        End If
        Return strRMS
    End Function

End Module
