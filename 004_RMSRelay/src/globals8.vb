Option Compare Text

Imports System.Text
Imports System.IO
Imports System.Runtime.Remoting.Metadata.W3cXsd2001
Imports System.Security.Cryptography
Imports WinlinkInterop
Imports WinlinkServiceClasses
Imports RMSDatabaseLib
Imports RoutingLib
Imports SyslogLib.Syslog

Partial Public Module Globals
    Public strLogsDirectory As String
    ''' <summary>
    ''' Changing this constant makes the stored Authorization value undecryptable.
    ''' GetRegistryPrivileges then normally returns Nothing, and SetForwardingPrivileges falls back
    ''' to unrestricted mode.
    ''' </summary>
    Private Const strPrivKey As String = "PRIVILEGE-KEY-PLACEHOLDER"
    Public blnProgramClosing As Boolean
    Public dttSchedulePropagationUpdate As Date
    Public objMain As Main
    Public objLocalDatabase As LocalDatabase
    ''' <summary>
    ''' Non-Nothing while a build thread is running; both ways of starting a build test it.
    ''' </summary>
    Public thrMakeProp As System.Threading.Thread
    Public objSQLdatabase As RMSDatabaseLib.RMSDatabaseLib

    Public Function GetRmsRelayOptions(Optional ByVal blnReportClosing As Boolean = False) As String
        'Set the RMS Relay options for propagation calcs
        Dim strOptions As String = ""

        ' Closing reports only "*C". Otherwise the result is the prefix plus one letter per
        ' setting. For example, Normal mode with no HF forwarding, CMS auto, manual mail check,
        ' and no master, secondary or PO sync gives "*NNNAMNNN".
        If blnReportClosing Then
            strOptions = "*C"
        Else
            ' In Normal mode, a RadioNetwork HF mode is reset to None in the global itself, before
            ' the HF letters below are chosen. The string therefore never reports network
            ' forwarding in Normal mode. An operating mode not listed here leaves the prefix
            ' empty.
            Select Case enmOperatingMode
                Case OperatingMode.Normal
                    strOptions = "*N"
                    If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                        enmHFForwardMode = HFForwardMode.None
                    End If
                Case OperatingMode.LocalStore
                    strOptions = "*L"
                Case OperatingMode.HoldForInternet
                    If blnInternetAvailable Then
                        strOptions = "*H"
                    Else
                        strOptions = "*L"
                    End If
                Case OperatingMode.RadioOnlyIfNoInternet
                    If InternetAvailable(15) Then
                        strOptions = "*R"
                    Else
                        strOptions = "*L"
                    End If
                Case OperatingMode.PostOffice
                    strOptions = "*P"
            End Select

            'Now HF forwarding mode
            If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                If blnAutoNetworkEnable Then
                    strOptions = strOptions & "A"
                Else
                    strOptions = strOptions & "M"
                End If
            Else
                strOptions = strOptions & "N"
            End If
            Select Case enmHFForwardMode
                Case HFForwardMode.ForwardToCMS
                    strOptions = strOptions & "C"
                Case HFForwardMode.None
                    strOptions = strOptions & "N"
                Case HFForwardMode.RadioNetwork
                    strOptions = strOptions & "R"
            End Select

            'Next, see if we have Internet forwarding enabled
            If blnEnableForwardToCMS Then
                If blnAutoForwardToCMS Then
                    strOptions = strOptions & "A"
                Else
                    strOptions = strOptions & "M"
                End If
            Else
                strOptions = strOptions & "N"
            End If

            'Now see if we have incoming mail checking enabled
            If blnEnableIncomingMailCheck Then
                If blnEnableAutoMailCheck Then
                    strOptions = strOptions & "A"
                Else
                    strOptions = strOptions & "M"
                End If
            Else
                strOptions = strOptions & "N"
            End If

            'Next is Master RMS parameter
            If blnIsMasterRMS Then
                strOptions = strOptions & "P"
            Else
                strOptions = strOptions & "N"
            End If

            'Next is secondary Master RMS parameter
            If blnIsSecondaryRMS Then
                strOptions = strOptions & "S"
            Else
                strOptions = strOptions & "N"
            End If

            'Next is PO sync (synchronize list with other R/Ms running as primary WLE post office
            If blnPoSyncEnable Then
                strOptions = strOptions & "Z"
            Else
                strOptions = strOptions & "N"
            End If
        End If

        Return strOptions
    End Function

    Public Function StopProgram(strProgramFile As String) As Boolean
        'Stop a running program
        Dim i As Integer, blnProgramWasRunning As Boolean = False
        Dim j As Integer = 0

        'Get base of root program
        i = strProgramFile.LastIndexOf("\"c)
        ' Needs a full path: a name without "\", or starting with it, returns False without
        ' searching.
        If i <= 0 Then Return False

        ' Example: "C:\Relay\Prog.exe" gives base "PROG". Only processes with that name are
        ' examined, and this process is always skipped.
        Dim strProgramBase As String = strProgramFile.Substring(i + 1).ToUpper
        i = strProgramBase.IndexOf("."c)
        If i > 0 Then strProgramBase = strProgramBase.Substring(0, i)

        'Get the current process
        Dim p = Process.GetCurrentProcess
        Dim intCurProcessId As Integer = p.Id

        'Enumerate processes
        Dim processes() As Process = Process.GetProcesses
        ' Reading MainModule of a process this account cannot inspect throws. Any exception ends
        ' the search, is logged with the stage recorded in j, and returns False.
        Try

            For i = 0 To 10
                blnProgramWasRunning = False
                j = 1
                For Each cp As Process In processes
                    j = 2
                    'If not running, try next one
                    If cp.ProcessName.ToUpper = strProgramBase And Not cp.Id = intCurProcessId Then
                        j = 3
                        ' A process whose path contains "\BIN\" is stopped even when its path
                        ' differs from strProgramFile.
                        Dim blnIsBin As Boolean = cp.MainModule.FileVersionInfo.FileName.ToUpper.Contains("\BIN\")
                        If cp.MainModule.FileVersionInfo.FileName.ToUpper = strProgramFile.ToUpper Or blnIsBin Then   'Here is one running - get its process so we can close it
                            j = 4
                            Try
                                ' A failed Kill goes to the outer handler, which logs it and returns
                                ' False; otherwise the call waits three seconds and returns True after
                                ' the first match.
                                cp.Kill()
                                RoutingLog("Stopping program: " & strProgramFile, False)
                            Catch
                                Throw
                            End Try
                            blnProgramWasRunning = True
                            System.Threading.Thread.Sleep(3000)
                            Return True
                        End If
                    End If
                Next

                'If program was not running, return true
                If Not blnProgramWasRunning Then Return True
            Next
        Catch
            Exception("[StopProgram] " & j.ToString & " Exception trying to stop " & strProgramFile & " - " & Err.Description, False)
        End Try

        'If here, we failed to stop a program we attempted to stop
        Return False

    End Function

    Public Sub SetUploadCheckTime(Optional ByVal intCheckTime As Integer = 20)
        'Set up the timer to check for mail to upload from CMS or forward to other RMS programs/TNCs
        intUploadTicks = intCheckTime
        ForceMessageQueueScan()   'Scan the message queue immediately if HF forwarding is enabled
    End Sub

    Public Function FormatDouble(ByVal dblValue As Double,
                                 Optional ByVal intTotalWidth As Integer = 0,
                                 Optional ByVal intDecPlaces As Integer = 0,
                                 Optional ByVal blnForceDecimal As Boolean = False) As String
        'Format a double variable using periods for a decimal separator
        Dim strTemp As String

        ' Replacing "," gives a period separator in every culture. For example, 3.14159 with width
        ' 8 and 2 places gives "    3.14". PadLeft never truncates, so longer values exceed the
        ' width.
        strTemp = dblValue.ToString("F" & intDecPlaces.ToString).Replace(","c, "."c)
        ' With no decimal places, blnForceDecimal appends a bare point: 5 becomes "5.".
        If intDecPlaces = 0 And blnForceDecimal Then strTemp = strTemp & "."

        Return strTemp.PadLeft(intTotalWidth)
    End Function

    Public Function TrimBlankLines(strInput As String) As String
        ' Collapses CRLF pairs until none remain, e.g. "a" + three CRLFs + "b" gives "a" + CRLF +
        ' "b". Bare CR or LF runs are left alone. Trim runs only when at least one double CRLF was
        ' found.
        While strInput.Contains(vbCrLf & vbCrLf)
            strInput = strInput.Replace(vbCrLf & vbCrLf, vbCrLf).Trim
        End While
        Return strInput
    End Function

    Public Sub SchedulePropagationUpdate(Optional ByVal dblSecondsToDelay As Double = 20)
        'Schedule a propagation matrix update
        RoutingLog("Schedul propagation matrix update in " & dblSecondsToDelay.ToString & " seconds.", False)
        ' Stored in UTC; MakePropagationMatrix resets it to DateTime.MinValue when a build starts.
        dttSchedulePropagationUpdate = Date.UtcNow.AddSeconds(dblSecondsToDelay)
    End Sub

    Public Sub QueueMakePropagationMatrix(blnUseBootstrapFile As Boolean,
                                          blnRequestRadioUpdate As Boolean)
        ' Starts nothing while a build is in progress, and the request is not remembered.
        If thrMakeProp Is Nothing Then
            Dim objPropParam As New PropagationFileParameters
            objPropParam.blnUseBootstrapFile = blnUseBootstrapFile
            objPropParam.blnRequestRadioUpdate = blnRequestRadioUpdate

            thrMakeProp = BeginMakingPropagationMatrix(objPropParam)
        End If
    End Sub

    Public Function GeneratePropagationMatrixAndMPS(blnUseBootstrapFile As Boolean, blnRequestRadioUpdate As Boolean, blnWait As Boolean) As String
        'Generate a new propagation matrix
        If Not blnTrimodeInstalled Then Return "You cannot build a propagation matrix unless RMS Trimode is installed and you have an HF radio."
        If enmOperatingMode = OperatingMode.PostOffice Then Return "You cannot build a propagation matrix while running a a network post office.  You must have HF radio access."

        ' Flag that we will no longer need to do a propagation matrix
        blnUpdatePropogationAndMPS = False
        ' Generate the propagation matrix and MPS files
        Dim strResults As String = GeneratePropagationMatrixFile(blnUseBootstrapFile, blnRequestRadioUpdate, blnWait, 0)
        ' Only a waited build can return an error here. The update flag above is cleared even if
        ' the build was skipped because one was already running.
        If Not (strResults = "") Then
            MessageBox.Show("Error generating propagation matrix and/or MPS file: " & strResults)
        End If
        Return strResults
    End Function

    Public Function GeneratePropagationMatrixFile(blnUseBootstrapFile As Boolean,
                                              blnRequestRadioUpdate As Boolean,
                                              blnWait As Boolean,
                                              Optional intDelaySeconds As Integer = 0) As String
        'Generate the propagation matrix (only)
        'blnRequestRadioUpdate is True for a manual rebuild of prop matrix, false for automatic
        If Not blnTrimodeInstalled Then Return "You cannot build a propagation matrix unless RMS Trimode is installed and you have an HF radio."
        If enmOperatingMode = OperatingMode.PostOffice Then Return "You cannot build a propagation matrix while running a a network post office.  You must have HF radio access."

        Dim strResults As String = ""
        'Return if we are already making a propagation matrix
        If Not (thrMakeProp Is Nothing) Then
            Return ""
        End If
        If blnRequestRadioUpdate Then RoutingLog("GeneratePropagationMatrixFile: RequestRadioUpdate=True", False)
        'Begin making a proragation matrix
        Dim objPropParam As New PropagationFileParameters
        objPropParam.blnUseBootstrapFile = blnUseBootstrapFile
        objPropParam.blnRequestRadioUpdate = blnRequestRadioUpdate
        objPropParam.intDelaySeconds = intDelaySeconds
        thrMakeProp = BeginMakingPropagationMatrix(objPropParam)

        ' Without blnWait the result is always "", since the thread reports only through
        ' objPropParam.
        If blnWait Then
            Dim objWorking As New DialogWorking
            objWorking.lblMessage.Text = "Creating propagation matrix..."
            ' Refresh is called around Show because the loop below keeps the UI thread busy, so
            ' the dialog does not repaint by itself.
            objWorking.Refresh()
            objWorking.Show()
            objWorking.Refresh()
            ' The loop ends on blnFinished, not on thread exit; Join(100) only paces the polling.
            Dim thrWait As Threading.Thread = thrMakeProp
            While Not objPropParam.blnFinished
                If thrWait Is Nothing Then
                    System.Threading.Thread.Sleep(100)
                Else
                    thrWait.Join(100)
                End If
            End While
            objWorking.Close()
            strResults = objPropParam.strResult
            If strResults = "" Then
                RoutingLog("Successfully created propagation matrix", True)
            Else
                RoutingLog("Error creating propagation matrix file: " & strResults, True)
            End If
        End If

        Return strResults
    End Function

    Private Function BeginMakingPropagationMatrix(ByRef objPropParam As PropagationFileParameters) As Threading.Thread
        'Next, update the propagation matrix thread
        objPropParam.strResult = ""
        objPropParam.blnFinished = False
        thrMakeProp = New Threading.Thread(AddressOf MakePropagationMatrix)
        ' Below-normal priority, since the build can run for many minutes and should not compete
        ' with the UI thread.
        thrMakeProp.Priority = Threading.ThreadPriority.BelowNormal
        thrMakeProp.Start(objPropParam)
        Return thrMakeProp
    End Function

    ''' <summary>
    ''' Runs on the thread started by BeginMakingPropagationMatrix. Every exit path must clear
    ''' thrMakeProp, because QueueMakePropagationMatrix and GeneratePropagationMatrixFile start
    ''' nothing while it is set.
    ''' </summary>
    Private Sub MakePropagationMatrix(objArgument As Object)
        'Make (or try to make) the propagation matrix from dowloaded files
        'Return an error message, or "" if no error.

        'Get the message object
        Dim objPropParam As PropagationFileParameters, strCurAction As String = ""
        objPropParam = DirectCast(objArgument, PropagationFileParameters)

        'if we are a post office, then never build a prop matrix
        If enmOperatingMode = OperatingMode.PostOffice Or Not blnTrimodeInstalled Then
            ' Setting blnFinished releases a caller waiting in GeneratePropagationMatrixFile.
            objPropParam.blnFinished = True
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
            RoutingLog("Set MakingPropagationMatrix = " & blnMakingPropagationMatrix.ToString, False)
            thrMakeProp = Nothing
            Return
        End If

        'See it we need to wait before doing this
        If objPropParam.intDelaySeconds > 0 Then
            System.Threading.Thread.Sleep(objPropParam.intDelaySeconds * 1000)
        End If

        'Wait it there is an HF session active
        If objMain.HFSessionActive Then
            ' No timeout: the build waits as long as the HF session lasts.
            While objMain.HFSessionActive
                System.Threading.Thread.Sleep(200)
            End While
            'We have had an HF session active - wait 8 seconds for TNC to clear
            System.Threading.Thread.Sleep(8000)
        End If

        ' Checked after the delays above, so a shutdown that began during them still cancels the
        ' build.
        If blnProgramClosing Then
            'Do not run a propagation matrix if we are shutting down
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
            RoutingLog("Set MakingPropagationMatrix = " & blnMakingPropagationMatrix.ToString, False)
            thrMakeProp = Nothing
            Return
        End If
        'Now, report our current parameters.
        RegisterNetworkParameters()

        System.Threading.Thread.Sleep(2000)

        ' objPropagationLock must be assigned before this runs, since SyncLock on Nothing throws;
        ' the Catch below would report that as the result. Other code holding this lock delays the
        ' whole build.
        Try

            'SyncLock the entire process if making a propagation matrix
            SyncLock objPropagationLock

                strCurAction = "Set modes"
                'Flag that we are making the propagation matrix
                objPropParam.strResult = ""
                blnMakingPropagationMatrix = True
                blnUpdatePropogationAndMPS = False
                ' Clears any pending scheduled update, since this build takes its place.
                dttSchedulePropagationUpdate = DateTime.MinValue
                'Set the program options
                objRouting.SetProgramFolder(strExecutionDirectory)
                objRouting.SetDataFolder(strDataDirectory)
                objRouting.SetLogsFolder(strLogsDirectory)
                ' Options are computed once and the same string is sent with the download and the
                ' matrix build.
                Dim strOptions As String = GetRmsRelayOptions(False)
                'Set SFI for this computer
                strCurAction = "Set SFI"
                If Not objRouting.SetIntParameter("SFI", intSFI) Then RoutingLog("Unrecognized parameter: SFI", True)
                If Not objRouting.SetStringParameter("RADIO FORWARDING HOURS", strRadioForwardingHours) Then RoutingLog("Unrecognized parameter: RADIO FORWARDING HOURS", True)

                ' Bootstrap files are loaded up front only when no propagation files exist and
                ' either the bootstrap was requested or the Internet check fails.
                If Not objRouting.HavePropagationFiles And (objPropParam.blnUseBootstrapFile Or Not InternetAvailable(15)) Then
                    SetupPropagationFilesFromBootstrap()
                End If

                'First, see if we can do this
                If UseSQLdatabase() Or AutoUpdateMasterDatabase() Or InternetAvailable(15) Then
                    'First, populate the network database
                    Dim strNoDatabaseData As String = "UseSQLdatabase=" & UseSQLdatabase.ToString & ", AutoUpdateMasterDatabase=" & AutoUpdateMasterDatabase.ToString & ", InternetAvailable=" & InternetAvailable(15).ToString()
                    If AutoUpdateMasterDatabase() And InternetAvailable(15) Then
                        ' When the local SQL database is not in use, master RMS mode is switched
                        ' on just long enough to initialise and populate it, and switched back off
                        ' after reporting parameters.
                        Dim blnWasLocal As Boolean = UseSQLdatabase()
                        Try
                        If Not blnWasLocal Then
                            SetMasterRMS(True)
                            InitializeSQLdatabase(True)
                        End If

                        'Now, populate the network database
                        RoutingLog("Updating the local SQL network database from the Internet", False)
                        Dim strTempError As String = objSQLdatabase.PopulateTables(True, strServiceCodes, "")
                        If Not (strTempError = "") Then
                            Exception("[MakePropagationMatrix] Error updating network database: " & strTempError, False)
                        End If
                        'Now, report our current parameters.
                        strCurAction = "Report parameters"
                        ReportOurParameters("Make propagation work 3 " & strNoDatabaseData, False)
                        Finally
                            If Not (blnWasLocal) Then SetMasterRMS(False)
                        End Try
                    Else
                        'Now, report our current parameters.
                        strCurAction = "Report parameters"
                        ReportOurParameters("Make propagation work 4 " & strNoDatabaseData, False)
                    End If

                    RoutingLog("Begin downloading propagation information (MakePropagationMatrix)", False)

                    strCurAction = "objLocalDatabase.UpdateRecords"

                    'Next, use "Download Radio/Telnet/Pactor Propagation Information" on main window
                    strCurAction = "Download info for propagation matrix"
                    RoutingLog("Download propagation information from " & objWL2KInterop.GetApiServer() & " server.", False)
                    objPropParam.strResult = objRouting.DownloadPropagationInformation(strBaseCallsign, strOptions, strServiceCodes)
                    strCurAction = "Download info finished"

                    If Not (objPropParam.strResult = "") Then
                        RoutingLog("Error downloading propagation info: " & objPropParam.strResult, False)
                        'Set flag to use info from bootstrap file to make the propagation matrix
                        objPropParam.blnUseBootstrapFile = True
                    Else
                        strCurAction = "Successfully downloaded propagation information"
                        RoutingLog("Successfully downloaded propagation information", False)
                        'Set the last network update time in the INI file
                        dttLastNetworkUpdate = Date.UtcNow
                        ' Only a successful download updates Last Network Update and its source in
                        ' the INI file.
                        objINIFile.WriteString("Properties", "Last Network Update", FormatDate(dttLastNetworkUpdate, False))
                        strLastNetworkUpdateFrom = "Internet"
                        objINIFile.WriteString("Properties", "Last Network Update From", strLastNetworkUpdateFrom)
                    End If
                End If

                strCurAction = "After downloading info check if we have files"
                If Not objRouting.HavePropagationFiles And (objPropParam.blnUseBootstrapFile Or Not InternetAvailable(15)) Then
                    strCurAction = "Get info from bootstrap file"
                    objPropParam.strResult = SetupPropagationFilesFromBootstrap()
                End If

                strCurAction = "Check if we have propagation files 2"

                If objRouting.HavePropagationFiles Then

                    strCurAction = "Begin creating the propagation matrix"
                    RoutingLog("Begin creating the propagation matrix", False)
                    'Note that this calculation may take 20+ minutes - lots of files to parse
                    strCurAction = "Calling MakePropagationMatrix"
                    ' Each later step overwrites strResult, so the final value reflects the last
                    ' step that ran, not the first failure.
                    objPropParam.strResult = objRouting.MakePropagationMatrix(strBaseCallsign, strServiceCodes, strOptions)

                    If objPropParam.strResult = "" Then
                        'Successful - create the MPS file and we are done
                        strCurAction = "Successfully created prop matrix"
                        RoutingLog("Finished creating the propagation matrix", False)

                        If objRouting.HavePropagationMatrix Then
                            strCurAction = "Call MessageTrace"
                            objMessageTrace.TraceMessage("", "MakePropMatrix", "Successfully created propagation matrix",
                                                         strBaseCallsign, "", "", "Service code = " & strServiceCodes & "; Grid square = " & strGridSquare, "", 0, 0)
                            blnHaveRoutingTable = True

                            If UseSQLdatabase() Or InternetAvailable(15) Then

                                'Next, make the MPS file
                                strCurAction = "Make MPS table"
                                RoutingLog("Begin making the MPS file", False)
                                objPropParam.strResult = objRouting.MakeMPSFile(strBaseCallsign, strServiceCodes)

                                If Not objPropParam.strResult = "" Then
                                    RoutingLog("MakeMPSFile returned an error: " & objPropParam.strResult, False)
                                Else
                                    RoutingLog("Finished making the MPS file", False)
                                End If
                                strCurAction = "Finished making MPS table"
                            Else
                                'Load the MPS table
                                strCurAction = "Load MPS table"
                                RoutingLog("Begin loading the MPS file", False)
                                objPropParam.strResult = objRouting.LoadMPS(strServiceCodes)
                                strCurAction = "Finished loading MPS file"
                                RoutingLog("Finished loading the MPS file", False)
                            End If
                            blnHaveMPS = True
                        Else
                            strCurAction = "Prop matrix does not exist after making it"
                            Exception("Propagation matrix does not exist after making it", False)
                            objPropParam.strResult = "Propagation matrix does not exist after making it"
                        End If
                    Else
                        'We had an error building the propagation matrix
                        strCurAction = "Error creating propagation matrix"
                        Exception("Error creating propagation matrix: " & objPropParam.strResult, False)
                    End If
                Else
                    strCurAction = "Don't have required files for prop matrix"
                    RoutingLog("The required files are not available to make the propagation matrix", False)
                    objPropParam.strResult = "The required files are not available to make the propagation matrix"
                End If

                ' Runs whatever the outcome of the build above.
                SetupTooCloseRMS()

                ' blnFinished is set before the checks below, so a waiting caller resumes while
                ' this thread is still running forwarding checks and queueing reports.
                objPropParam.blnFinished = True
                blnMakingPropagationMatrix = False
                strCurAction = "Finished making prop matrix 2"

                strCurAction = "Call HavePropagationMatrix after build"

                If objRouting.HavePropagationMatrix Then
                    'Check to see if we need to generate the radio report
                    strCurAction = "See if we need to send update via radio"
                    ForceRMStoCMSCheck()    'See if we need to then forward anything via CMS
                    If objPropParam.blnRequestRadioUpdate And blnEnableRadioReports Then
                        RoutingLog("MakePropagationMatrix: RequestRadioUpdate=True and EnableRadioReports=True. Queue send site parameters by radio.", False)
                        strCurAction = "QueueSendSiteParameters"
                        QueueSendSiteParameters("After making propagation matrix", True)
                    End If

                    strCurAction = "Check for pending update requests"
                    CheckPendingNetUpdates()
                End If
            End SyncLock
        Catch ex As System.Exception
            Exception("[MakePropagationMatrix] (" & strCurAction & ") : " & ex.Message, False)
            objPropParam.strResult = ex.Message
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
        End Try

        'Here to return
        If Not (objPropParam.strResult = "") Then
            RoutingLog("Exiting MakePropagationMatrix thread.  Final result = " & objPropParam.strResult, False)
        Else
            RoutingLog("Exiting MakePropagationMatrix thread.", False)
        End If

        ' Reached after both normal completion and a caught exception, so a failed build does not
        ' block later ones.
        thrMakeProp = Nothing

    End Sub

    Private Function SetupPropagationFilesFromBootstrap() As String
        'Extract information from the bootstrap files to 1) generate a Message Propagation System (MPS) table and
        '2) Generate the propagation matrix.  Return value = "" for no error.

        RoutingLog("Setting up network information from the bootstrap file", False)
        Dim strError As String = SetupBootstrapFile(True)
        If Not (strError = "") Then
            RoutingLog("Error extracting info from bootstrap file: " & strError, False)
        Else
            RoutingLog("Successfully set up information from the bootstrap file", False)
        End If

        Return strError
    End Function

    Public Function RadioOnlyMID(strMID As String) As Boolean
        'Return true if we are supposed to forward msg via radio only
        Return strMID.EndsWith("@R")
    End Function

    Public Function RemoveRoutingFlag(strMID As String) As String
        'Remove the "@R" indicator if it is still on the MID
        If strMID.EndsWith("@R") Then
            ' Example: "ABC123@R" gives "ABC123". EndsWith and LastIndexOf compare
            ' case-sensitively regardless of Option Compare Text, so "@r" is not treated as the
            ' flag.
            Return strMID.Substring(0, strMID.LastIndexOf("@R"))
        Else
            Return strMID
        End If
    End Function

    Public Function GetPassword(strCallsign As String) As String
        'Get the password for our call sign
        Dim strPw1 As String = objINIFile.GetString("Properties", "Password", "")
        ' A plain-text Password entry is migrated: it is encrypted into Password2, the plain key
        ' is deleted, and this call returns the plain value. Later calls decrypt Password2.
        If Not (strPw1 = "") Then
            StorePassword(strCallsign, strPw1)
            objINIFile.DeleteKey("Properties", "Password")
        Else
            Dim strEncPw As String = objINIFile.GetString("Properties", "Password2", "")
            If Not (strEncPw = "") Then
                ' The key includes the callsign, so decrypting with a different callsign uses a
                ' different key than the one used to store the password.
                Return objWL2KInterop.DecryptString(strEncPw, strPasswordKey & strCallsign)
            End If
        End If
        ' Returns "" when neither entry exists.
        Return strPw1
    End Function

    Public Sub StorePassword(strCallsign As String, strPassword As String)
        'Store the encrypted password for our call sign
        Dim strEncPw As String = objWL2KInterop.EncryptString(strPassword, strPasswordKey & strCallsign)
        objINIFile.WriteString("Properties", "Password2", strEncPw)
    End Sub

    Public Function StoreRegistryPrivileges(objPriv As classRegistryPrivileges) As Boolean
        'Store the routing information
        Return SetPrivilegeStringIni(objPriv.strCallsign & "|" & objPriv.blnManualKey &
                        "|" & objPriv.blnAuthenticated.ToString & "|" & objPriv.blnForcePrivileges.ToString &
                        "|" & objPriv.blnMARSOnly & "|" & objPriv.blnAllowCMS &
                        "|" & objPriv.blnManualForward.ToString & "|" & objPriv.blnAutoForward.ToString &
                        "|" & objPriv.blnMasterRMS.ToString & "|" & objPriv.blnSecondaryRMS.ToString)
    End Function

    Public Function GetRegistryPrivileges() As classRegistryPrivileges
        'Retreive the registry privileges
        Dim objPriv As classRegistryPrivileges
        Dim strTemp As String = GetPrivilegesStringIni()
        If strTemp Is Nothing Then
            objPriv = Nothing
        Else
            ' Field order must match StoreRegistryPrivileges, and a callsign containing "|" shifts
            ' every later field. Eight or nine fields are accepted; the master and secondary
            ' fields are read only when ten are present.
            Dim strParts As String() = strTemp.Split("|"c)
            If strParts.Count < 8 Then
                objPriv = Nothing
            Else
                'Build the privileges classRegistryPrivileges object
                objPriv = New classRegistryPrivileges
                objPriv.strCallsign = strParts(0)
                ' Convert.ToBoolean accepts only "True" or "False" text in any case. Anything else
                ' throws FormatException, which is not caught here.
                objPriv.blnManualKey = Convert.ToBoolean(strParts(1))
                objPriv.blnAuthenticated = Convert.ToBoolean(strParts(2))
                objPriv.blnForcePrivileges = Convert.ToBoolean(strParts(3))
                objPriv.blnMARSOnly = Convert.ToBoolean(strParts(4))
                objPriv.blnAllowCMS = Convert.ToBoolean(strParts(5))
                objPriv.blnManualForward = Convert.ToBoolean(strParts(6))
                objPriv.blnAutoForward = Convert.ToBoolean(strParts(7))
                If strParts.Count >= 10 Then
                    objPriv.blnMasterRMS = Convert.ToBoolean(strParts(8))
                    objPriv.blnSecondaryRMS = Convert.ToBoolean(strParts(9))
                End If
                ' These overrides run after parsing, so stored master and secondary values never
                ' reach the caller.
                objPriv.blnMasterRMS = False        'Make sure we do not go in as primary
                objPriv.blnSecondaryRMS = False     'Make sure we do not go in as secondary
            End If
        End If

        Return objPriv
    End Function

    Public Sub SetForwardingPrivileges()
        'Set the message-forwarding privileges per the registry
        Dim objPriv As classRegistryPrivileges = GetRegistryPrivileges()
        ' In the restricted branch, blnAllowMasterRMS and blnIsSecondaryRMS always end up False,
        ' because GetRegistryPrivileges clears both flags after parsing. The unrestricted branch
        ' leaves both unchanged.
        If objPriv Is Nothing OrElse Not objPriv.blnForcePrivileges Then
            'We are not restricted - allow all forward options
            blnNoInternetAllowed = False
            blnMARSonly = False
            blnAllowManualForward = True
            blnAllowAutoForward = True
        Else
            'We are restricted to privileges as spefified in the registry
            blnAllowAutoForward = objPriv.blnAutoForward
            blnAllowManualForward = objPriv.blnManualForward
            blnNoInternetAllowed = Not objPriv.blnAllowCMS
            blnAllowMasterRMS = objPriv.blnMasterRMS
            blnIsSecondaryRMS = objPriv.blnSecondaryRMS
            blnMARSonly = objPriv.blnMARSOnly
        End If

        'Next, if we can't be a master RMS, turn the parameter off if it is on!
        If Not blnAllowMasterRMS And blnIsMasterRMS Then SetMasterRMS(False)

        'Next, if we are not allowed to forward anything via HF we can not be in an HF forwarding mode
        If Not blnAllowAutoForward And Not blnAllowManualForward And enmHFForwardMode = HFForwardMode.RadioNetwork Then
            enmHFForwardMode = HFForwardMode.None
            ' The reduced HF mode is written back so it persists in the INI file.
            objINIFile.WriteInteger("Properties", "HF Forwarding Mode", CInt(enmHFForwardMode))
        End If

        'Finally, if we cannot allow automatic program VIEW to auto forward, then do not allow
        'automatic network updates.
        If Not blnAllowAutoForward Then blnAutoNetworkEnable = False
    End Sub

    Private Function SetPrivilegeStringIni(strPrivileges As String) As Boolean
        'Set the routing info string
        Try
            ' Any exception during encryption or the INI write returns False.
            Dim strEncText As String = EncryptString(strPrivileges, strPrivKey)
            'Store the routing info in the INI file
            objINIFile.WriteString("Properties", "Authorization", strEncText)
        Catch
            Return False
        End Try
        Return True
    End Function
    Public Sub DeletePrivilegesIni()
        objINIFile.DeleteKey("Properties", "Authorization")
    End Sub

    Private Function GetPrivilegesStringIni() As String
        'Get the routing info
        Dim strDecText As String = Nothing
        Try
            Dim strEncText As String = objINIFile.GetString("Properties", "Authorization", "")
            ' An absent key returns Nothing. A value that fails to decode or decrypt comes back
            ' from DecryptString as "", which the caller rejects because it splits into fewer than
            ' eight fields.
            If Not strEncText = "" Then
                strDecText = DecryptString(strEncText, strPrivKey)
            End If
        Catch
            ' Any exception also yields Nothing, which callers treat as no stored privileges.
            strDecText = Nothing
        End Try
        Return strDecText
    End Function
    Public Function EncryptString(plainText As String, secretKey As String) As String
        If plainText Is Nothing Then plainText = ""
        ' Text is encoded as UTF-16 and padded to 16-byte blocks. So 5 characters (10 bytes) give
        ' 16 bytes, or 32 hex digits, and 8 characters (16 bytes) give 32 bytes, or 64 hex digits.
        Return ByteArrayToHexString(Encrypt(plainText, secretKey))
    End Function

    ''' <summary>
    ''' Encrypts specified plaintext using Rijndael symmetric key algorithm.
    ''' </summary>
    ''' <param name="plainText">
    ''' Plaintext value to be encrypted. Plain text is expected to be a normal
    ''' human-readable string.
    ''' </param>
    ''' <param name="secretKey">
    ''' Secret key used to encrypt data. This is the only value that needs to be 
    ''' secret -- the rest of the encryption parameters can be hard-coded in 
    ''' your program. Anyone who knows the secret key and hard-coded encryption 
    ''' parameters will be able to decrypt your data.
    ''' </param>
    ''' <returns>
    ''' Encrypted value as a byte array.
    ''' </returns>
    Public Function Encrypt(plainText As String, secretKey As String) As Byte()
        Try
            Using memoryStream As New MemoryStream
                Dim algorithm As RijndaelManaged = getAlgorithm(secretKey)

                ' FlushFinalBlock must come before ToArray, or the final padded block is missing
                ' from the output.
                Using cryptoStream As New CryptoStream(memoryStream, algorithm.CreateEncryptor(), CryptoStreamMode.Write)

                    'Plain text value in bytes. It will eventually be encrypted
                    Dim plainTextBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(plainText)

                    'Start encrypting
                    cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

                    'Finish the encryption
                    cryptoStream.FlushFinalBlock()

                    'Convert our encrypted data from a memory stream into a byte array.
                    Return memoryStream.ToArray()
                End Using
            End Using
        Catch
            ' Any failure returns Nothing instead of throwing.
            Return Nothing
        End Try
    End Function

    Public Function DecryptString(strEncText As String, strKey As String) As String
        If strEncText Is Nothing OrElse strEncText = "" Then Return ""
        ' Text SoapHexBinary cannot parse gives Nothing, and an empty array is rejected too, so
        ' every failure returns "" rather than Nothing.
        Dim bytEncoded As Byte() = HexStringToByteArray(strEncText)
        If bytEncoded Is Nothing OrElse bytEncoded.Length = 0 Then Return ""
        Dim strOutput As String = Decrypt(bytEncoded, strKey)
        If strOutput Is Nothing Then strOutput = ""
        Return strOutput
    End Function

    Public Function Decrypt(encryptedBytes As Byte(), secretKey As String) As String
        'This function decrypts a string which has been encrypted using the encrypt function
        'in this class. This function is the counterpart to that function, both using the same
        'secretKey for descryption. The return value from the Decrypt function is the decrypted data string.
        Dim decryptedString As String = Nothing

        Try
            Using memoryStream As New MemoryStream(encryptedBytes)

                Dim algorithm As RijndaelManaged = getAlgorithm(secretKey)

                Using cryptoStream As New CryptoStream(memoryStream, algorithm.CreateDecryptor(), CryptoStreamMode.Read)
                    ' The buffer is sized to the ciphertext, which PKCS7 padding makes at least as
                    ' long as the plaintext; decryptedByteCount trims the unused bytes.
                    Dim plainTextBytes(0 To CInt(memoryStream.Length - 1)) As Byte
                    Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, CInt(memoryStream.Length))
                    decryptedString = System.Text.Encoding.Unicode.GetString(plainTextBytes, 0, decryptedByteCount)
                End Using
            End Using

        Catch
            ' A wrong key normally fails the padding check and lands here, returning Nothing,
            ' which DecryptString turns into "".
            Return Nothing
        End Try

        Return decryptedString
    End Function

    Private Function getAlgorithm(secretKey As String) As RijndaelManaged
        'This function gets the Rijndael symmetric key algorithm.
        'This function is used by the above two functions and MUST STAY CONSTANT.
        'Any change in this function will cause old encrypt/decrypt calls to fail.
        Dim localkeybytes As Byte() = Encoding.Unicode.GetBytes("Copyright (c) Example Organization")

        ' Key and IV both come from this secret and the fixed salt above. A given secret therefore
        ' always yields the same IV, and equal plaintexts encrypt to equal hex strings.
        Dim passwordKey As New Rfc2898DeriveBytes(secretKey, localkeybytes)

        Dim algorithm As New RijndaelManaged

        algorithm.KeySize = 256
        ' The IV is drawn first and the key second from the same derivation stream. Swapping these
        ' two lines changes both values and makes every stored Password2 and Authorization value
        ' undecryptable.
        algorithm.IV = passwordKey.GetBytes(CInt(algorithm.BlockSize / 8))
        algorithm.Key = passwordKey.GetBytes(CInt(algorithm.KeySize / 8))
        algorithm.Padding = PaddingMode.PKCS7

        Return algorithm
    End Function

    Public Function StringToByteArray(str As String) As Byte()
        ' ASCII replaces each non-ASCII character with "?", so a round trip through
        ' ByteArrayToString loses such text.
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    Public Function ByteArrayToString(bytEncoded As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(bytEncoded)
    End Function

    Public Function ByteArrayToHexString(bytInput As Byte()) As String
        'Convert a byte array to a hex string
        Try
            Return New SoapHexBinary(bytInput).ToString
        Catch
            Return Nothing
        End Try
    End Function
    Public Function HexStringToByteArray(strInput As String) As Byte()
        'Convert a hex string to a byte array
        Try
            ' Returns Nothing for any text SoapHexBinary cannot parse.
            Return SoapHexBinary.Parse(strInput).Value
        Catch
            Return Nothing
        End Try
    End Function

    Public Function CleanArg(strInput As String, Optional ByVal blnRemoveCrLf As Boolean = False) As String
        'Encode a string for XML and remove any control characters

        If strInput Is Nothing Then Return ""
        Dim strArg As New StringBuilder
        For Each ch As Char In strInput
            ' Only &, < and > are escaped and quotes are kept, so the result fits element text,
            ' not attribute values. Already-escaped input is escaped again: "&amp;" becomes
            ' "&amp;amp;".
            Select Case ch
                Case "&"
                    strArg.Append("&amp;")
                Case "<"
                    strArg.Append("&lt;")
                Case ">"
                    strArg.Append("&gt;")
                Case vbCr, vbLf
                    If Not blnRemoveCrLf Then strArg.Append(ch)
                Case Else
                    ' Tab and other control characters are always dropped; CR and LF are the only
                    ' ones that can survive.
                    If Not [Char].IsControl(ch) Then
                        strArg.Append(ch)
                    End If
            End Select
        Next

        Return strArg.ToString
    End Function

    Public Function RemoveControl(strInput As String) As String
        'Removes any non-printable characters
        If strInput Is Nothing OrElse strInput = "" Then Return ""
        Dim strOutput As String = ""
        For Each c As Char In strInput
            Dim i As Integer = AscW(c)
            ' Keeps printable ASCII only, dropping tab, CR, LF and every non-ASCII character such
            ' as "é"; "A" + Tab + "B" gives "AB".
            If i >= 32 And i <= 126 Then strOutput = strOutput & c
        Next
        Return strOutput
    End Function

End Module
