Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Module Globals

    Public strLogsDirectory As String
    Public blnProgramClosing As Boolean
    Public dttSchedulePropagationUpdate As Date
    Public objMain As Main
    Public objLocalDatabase As LocalDatabase
    ''' <summary>
    ''' Non-Nothing while a build thread is running; both ways of starting a build test it.
    ''' </summary>
    Public thrMakeProp As System.Threading.Thread
    Public objSQLdatabase As RMSDatabaseLib.RMSDatabaseLib
    Public blnDebug As Boolean

#Region "Runtime state and settings"
    Public dttNextNotifyMsgCheck As Date                    ' When pending-message notifications are next sent
    Public intNotifyCheckMinutes As Integer = 5             ' Minutes between pending-message notification passes
    Public dttPurgeOldDB As Date                            ' Local time of the last daily database purge
    Public blnPoSyncPasswordReady As Boolean = False        ' True once LoadPostOfficeSyncPassword has the sync password
    Public blnUseTestCMS As Boolean = False                 ' [Properties] "Test CMS"
    Public blnStoreAllCallHistoryReports As Boolean = False ' [Properties] "All Call History Reports"
    Public objSendPendingMQTTEvents As SendPendingMQTTEvents = Nothing
    Public queMQTTreports As Queue = Queue.Synchronized(New Queue)   ' MQTTreport items from the broker
    Public objQueueLock As New Object                       ' Held while queMQTTreports is read or written
    Public intBusyFreqPropBias As Integer = 10              ' Quality added before a reported frequency counts as busy
    Public strITSHFBCDirectory As String = "C:\itshfbc\"    ' Folder of the propagation program (RoutingLib's default)
    Public objDicPoSyncStationsLock As New Object           ' Held while dicPoSyncStations is read or written
#End Region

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

End Module
