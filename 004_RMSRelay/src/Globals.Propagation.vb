Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Runtime.Remoting.Metadata.W3cXsd2001
Imports WinlinkInterop.clsWinlinkInterop
Imports RMS_Relay.clsIniFile
Imports RoutingLib.clsRoutingLib
Imports MD5lib

Partial Public Module Globals

#Region "File operations"

    ' Returns True if command succeeds
    Function DeleteMimeFile(ByVal strMessageId As String) As Boolean
        ' Attempt to delete the mime file for the specified message ID

        Dim blnReturn As Boolean = False

        ' Builds the path by plain concatenation, so strMessageDirectory must already end with a
        ' path separator. Returns False both when no .mime file exists and when the delete throws.
        ' A failure is logged, not raised. For example, with strMessageDirectory "D:\Msg\" and ID
        ' "ABC123", the target is "D:\Msg\ABC123.mime".
        Try
            If File.Exists(strMessageDirectory & strMessageId & ".mime") Then
                File.Delete(strMessageDirectory & strMessageId & ".mime")
                blnReturn = True
            End If
        Catch ex As Exception
            Exception("[DeleteMimeFile] " & Err.Description, False)
        End Try

        Return blnReturn

    End Function
#End Region

#Region "Subs and functions"
    ''' <summary>
    ''' Returns True after stopping the first matching process or when none is found. Returns False
    ''' when the path has no usable backslash or when anything in the search throws.
    ''' </summary>
    Function StopProgram(ByVal strProgramFile As String) As Boolean
        ' Attempt to stop all processes of the program specified by strProgramFile
        ' Return True if successful

        Dim blnReturn As Boolean
        Dim blnIsRunning As Boolean = False
        Dim intResult As Integer = 0

        ' A backslash at index 0, or none at all, gives no usable file name, so the function gives
        ' up at once.
        Dim intSlash As Integer = strProgramFile.LastIndexOf("\"c)
        If intSlash <= 0 Then Return False

        ' Get the name of the program we're looking for
        Dim strSearch As String = strProgramFile.Substring(intSlash + 1).ToUpper
        ' Strips the extension so the name can match Process.ProcessName, which has none. For
        ' example, "C:\Prog\App.exe" becomes "APP".
        intSlash = strSearch.IndexOf("."c)
        If intSlash > 0 Then strSearch = strSearch.Substring(0, intSlash)

        ' Check whether the program is already running
        Dim lngMyPid As Integer = System.Diagnostics.Process.GetCurrentProcess.Id
        ' The process list is read once, so every pass of the outer loop scans the same list.
        Dim objAllProcesses() As Process = Process.GetProcesses

        Try
            ' Each pass either returns True after a kill or returns True because nothing matched.
            ' The first pass therefore always decides the result.
            For i As Integer = 0 To 10
                blnIsRunning = False
                ' intResult records how far the search got (1 to 4). The exception log uses it to
                ' show where a failure happened.
                intResult = 1
                ' Loop through the processes to see if there are any with the same name
                For Each objP As Process In objAllProcesses
                    intResult = 2

                    ' Skip us
                    If objP.ProcessName.ToUpper = strSearch And objP.Id <> lngMyPid Then

                        ' Found one that matches our name
                        ' Check its file name and path
                        ' If we're in development make sure we don't count the built executable
                        intResult = 3

                        ' Any running copy whose path contains "\BIN\" counts as a match even if
                        ' its path differs from strProgramFile. Reading MainModule can throw for
                        ' some processes, and that ends the search through the outer Catch.
                        Dim blnDebug = objP.MainModule.FileVersionInfo.FileName.ToUpper.Contains("\BIN\")

                        ' The comparison is case-insensitive because both paths are upper-cased.
                        If objP.MainModule.FileVersionInfo.FileName.ToUpper = strProgramFile.ToUpper Or blnDebug Then
                            ' Same program.  Try to stop the other instance
                            intResult = 4
                            ' A failed Kill goes to the outer handler, which logs it and returns
                            ' False.
                            Try
                                objP.Kill()
                                RoutingLog("Stopping program: " & strProgramFile, False)
                            Catch
                                Throw
                            End Try
                            blnIsRunning = True
                            ' Pauses three seconds so the killed process has time to exit before
                            ' the caller continues.
                            Thread.Sleep(3000)
                            Return True
                        End If
                    End If
                Next

                If Not blnIsRunning Then Return True
            Next
        Catch ex As Exception
            ' The error log carries intResult, which shows whether the failure came before the
            ' scan (1), during it (2), on a name match (3) or at the kill (4).
            Exception("[StopProgram] " & intResult.ToString & " Exception trying to stop " & strProgramFile & " - " & Err.Description, False)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Sets intUploadTicks to the given value, 20 by default, and then forces a message queue scan.
    ''' </summary>
    Public Sub SetUploadCheckTime(Optional intCheckTime As Integer = 20)
        ' Set the next uload check time
        ' Causes the main loop to check the message queues immediately

        intUploadTicks = intCheckTime
        ForceMessageQueueScan()

    End Sub

    ''' <summary>
    ''' For example, 3.14159 with width 8 and 2 places gives "    3.14". 42 with width 0, 0 places
    ''' and blnForceDecimal gives "42.". A negative or zero width leaves the string unpadded.
    ''' </summary>
    Function FormatDouble(ByVal dblValue As Double, Optional intTotalWidth As Integer = 0, Optional intDecPlaces As Integer = 0, Optional blnForceDecimal As Boolean = False) As String
        ' Return the specified number as a string with specified width, decimal places and (optionally) a padded decimal point
        Dim strFormat As String = "F" & intDecPlaces.ToString
        ' The "F" format never adds group separators, so the only comma that can appear is a
        ' culture's decimal separator. Replacing it always gives a dot-decimal string, for example
        ' "3,14" becomes "3.14".
        Dim strOutput As String = dblValue.ToString(strFormat).Replace(",", ".")
        If intDecPlaces = 0 And blnForceDecimal Then strOutput &= "."
        Return strOutput.PadLeft(intTotalWidth)

    End Function

    ''' <summary>
    ''' Only truly empty lines are removed. A line that holds spaces is not empty and stays. For
    ''' example, "a" + CRLF CRLF CRLF + "b" becomes "a" + CRLF + "b".
    ''' </summary>
    Function TrimBlankLines(ByVal strInput As String) As String
        ' Remove any blank or empty lines
        While strInput.Contains(vbCrLf & vbCrLf)
            ' Trim runs only on passes where a replacement happens. Input with no doubled CRLF
            ' comes back with its leading and trailing whitespace unchanged.
            strInput = strInput.Replace(vbCrLf & vbCrLf, vbCrLf).Trim
        End While
        Return strInput

    End Function

    ''' <summary>
    ''' Each call overwrites the scheduled time, so the latest call decides when the update runs.
    ''' MakePropagationMatrix resets the time to DateTime.MinValue when it starts working.
    ''' </summary>
    Sub SchedulePropagationUpdate(Optional dblSecondsToDelay As Double = 20)
        ' Cause a propagation matrix update after the a short delay allows us to batch multiple requests together

        RoutingLog("Schedul propagation matrix update in " & dblSecondsToDelay.ToString & " seconds.", False)
        dttSchedulePropagationUpdate = DateTime.UtcNow.AddSeconds(dblSecondsToDelay)

    End Sub

    ''' <summary>
    ''' Starts the build on a background thread without waiting and leaves intDelaySeconds at its
    ''' default. Any request made while thrMakeProp is set is silently dropped.
    ''' </summary>
    Sub QueueMakePropagationMatrix(ByVal blnUseBootstrapFile As Boolean, ByVal blnRequestRadioUpdate As Boolean)
        ' Common routine to queue a request to generate a propagation matrix
        ' objOptions from the frmSetupWizard class (an ugly hack), but the new class can be pased directly

        If thrMakeProp IsNot Nothing Then Return

        Dim objParams As New PropagationFileParameters
        objParams.blnUseBootstrapFile = blnUseBootstrapFile
        objParams.blnRequestRadioUpdate = blnRequestRadioUpdate

        BeginMakingPropagationMatrix(objParams)

    End Sub

    ''' <summary>
    ''' Clears blnUpdatePropogationAndMPS before starting the build. A message box can appear only
    ''' when blnWait is True and the worker reports an error, because without waiting
    ''' GeneratePropagationMatrixFile returns "".
    ''' </summary>
    Function GeneratePropagationMatrixAndMPS(ByVal blnUseBootstrapFile As Boolean, ByVal blnRequestRadioUpdate As Boolean, ByVal blnWait As Boolean) As String
        ' Main screen cover for the next sub.

        If Not blnTrimodeInstalled Then Return "You cannot build a propagation matrix unless RMS Trimode is installed and you have an HF radio."
        If enmOperatingMode = OperatingMode.PostOffice Then Return "You cannot build a propagation matrix while running a a network post office.  You must have HF radio access."

        blnUpdatePropogationAndMPS = False
        Dim strStatus As String = GeneratePropagationMatrixFile(blnUseBootstrapFile, blnRequestRadioUpdate, blnWait)

        If strStatus <> "" Then
            MessageBox.Show("Error generating propagation matrix and/or MPS file: " & strStatus)
        End If

        Return strStatus

    End Function

    ''' <summary>
    ''' Resets the result fields before the thread starts, so a waiting caller never sees a stale
    ''' result. The thread runs at below-normal priority and as a background thread, so it does not
    ''' keep the process alive on exit.
    ''' </summary>
    Private Function BeginMakingPropagationMatrix(ByRef objPropParam As PropagationFileParameters) As System.Threading.Thread
        ' Begin a thread to making a propagation matrix (and MPS table)

        objPropParam.strResult = ""
        objPropParam.blnFinished = False

        ' thrMakeProp is set here, before Start. The thread also clears it when it exits, so the
        ' field means "a build is in progress".
        Dim thrNew As New Thread(AddressOf MakePropagationMatrix)
        thrNew.Priority = ThreadPriority.BelowNormal
        thrNew.IsBackground = True
        thrMakeProp = thrNew
        thrNew.Start(objPropParam)

        Return thrNew

    End Function

    ''' <summary>
    ''' Returns "" at once if a build is already running. That empty string cannot be told apart
    ''' from a successful build. The status is meaningful only when blnWait is True.
    ''' </summary>
    Function GeneratePropagationMatrixFile(ByVal blnUseBootstrapFile As Boolean, ByVal blnRequestRadioUpdate As Boolean, ByVal blnWait As Boolean, Optional intDelaySeconds As Integer = 0) As String
        ' Generate a propagation matrix file
        ' Returns a blank string if successful or an error message if not

        If Not blnTrimodeInstalled Then Return "You cannot build a propagation matrix unless RMS Trimode is installed and you have an HF radio."
        If enmOperatingMode = OperatingMode.PostOffice Then Return "You cannot build a propagation matrix while running a a network post office.  You must have HF radio access."

        Dim strStatus As String = ""

        ' Return if we are already making a propagation matrix
        If thrMakeProp IsNot Nothing Then Return ""

        If blnRequestRadioUpdate Then RoutingLog("GeneratePropagationMatrixFile: RequestRadioUpdate=True", False)

        Dim objPropParam As New PropagationFileParameters
        objPropParam.blnUseBootstrapFile = blnUseBootstrapFile
        objPropParam.blnRequestRadioUpdate = blnRequestRadioUpdate
        objPropParam.intDelaySeconds = intDelaySeconds

        Dim thrWorker As Thread = BeginMakingPropagationMatrix(objPropParam)

        ' DialogWorking is shown without being modal, and Refresh is called before and after Show
        ' so the message paints while this thread stays busy in the wait loop.
        If blnWait Then
            Dim fWorking As New DialogWorking
            fWorking.lblMessage.Text = "Creating propagation matrix..."
            fWorking.Refresh()
            fWorking.Show()
            fWorking.Refresh()

            ' Wait for propagation matrix thread to finish
            While Not objPropParam.blnFinished
                thrWorker.Join(100)
            End While

            fWorking.Close()

            ' Check status
            strStatus = objPropParam.strResult
            If strStatus = "" Then
                RoutingLog("Successfully created propagation matrix", True)
            Else
                RoutingLog("Error creating propagation matrix file: " & strStatus, True)
            End If
        End If

        Return strStatus

    End Function

    ''' <summary>
    ''' Runs on the worker thread. It waits for any HF session to end, registers network parameters,
    ''' and then does all table work under objPropagationLock. The work is: getting the propagation
    ''' files (bootstrap or download), building the matrix, making or loading the MPS table, and the
    ''' follow-up reports. strResult holds the last step's error text, or "" on success.
    ''' </summary>
    Private Sub MakePropagationMatrix(ByVal objArgument As Object)
        ' Start the proapgation matrix thread

        Dim objPropParam As PropagationFileParameters = DirectCast(objArgument, PropagationFileParameters)

        ' Every exit path clears thrMakeProp so that later requests are accepted again.
        If enmOperatingMode = OperatingMode.PostOffice Or Not blnTrimodeInstalled Then
            objPropParam.blnFinished = True
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
            RoutingLog("Set MakingPropagationMatrix = " & blnMakingPropagationMatrix.ToString, False)
            thrMakeProp = Nothing
            Return
        End If

        ' Allow more time to ensure things are more stable
        If objPropParam.intDelaySeconds > 0 Then Thread.Sleep(objPropParam.intDelaySeconds * 1000)

        ' After an HF session ends it waits another eight seconds. This only happens if a session
        ' was active when the check ran.
        If objMain.HFSessionActive Then
            While objMain.HFSessionActive
                Thread.Sleep(200)
            End While
            Thread.Sleep(8000)
        End If

        Dim strRoutingStep As String = ""

        ' Return if program is closing
        If blnProgramClosing Then
            ' Sets blnFinished so a caller waiting in GeneratePropagationMatrixFile stops waiting.
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
            RoutingLog("Set MakingPropagationMatrix = " & blnMakingPropagationMatrix.ToString, False)
            thrMakeProp = Nothing
            Return
        End If

        ' Make sure we are registered on the network before building the propagation matrix
        RegisterNetworkParameters()

        ' Allow more time to ensure things are more stable
        Thread.Sleep(2000)

        Try
            ' The lock keeps this whole build apart from any other code that takes
            ' objPropagationLock.
            SyncLock objPropagationLock
                ' strRoutingStep is updated as the build moves on, so the exception log names the
                ' step that failed.
                strRoutingStep = "Set modes"

                objPropParam.strResult = ""
                blnMakingPropagationMatrix = True
                blnUpdatePropogationAndMPS = False

                ' Cancels any update scheduled by SchedulePropagationUpdate, because this build
                ' covers it.
                dttSchedulePropagationUpdate = DateTime.MinValue

                ' Set working folders
                objRouting.SetProgramFolder(strExecutionDirectory)
                objRouting.SetDataFolder(strDataDirectory)
                objRouting.SetLogsFolder(strLogsDirectory)

                ' Set program options
                Dim strRmsRelayOptions As String = GetRmsRelayOptions()

                ' Set SFI 
                strRoutingStep = "Set SFI"
                If objRouting.SetIntParameter("SFI", intSFI) = False Then RoutingLog("Unrecognized parameter: SFI", True)
                If objRouting.SetStringParameter("RADIO FORWARDING HOURS", strRadioForwardingHours) = False Then RoutingLog("Unrecognized parameter: RADIO FORWARDING HOURS", True)

                ' Make sure we have all the propagation files
                If objRouting.HavePropagationFiles = False And (objPropParam.blnUseBootstrapFile Or InternetAvailable(15) = False) Then
                    SetupPropagationFilesFromBootstrap()
                End If

                ' The download branch runs when any one of the three conditions holds.
                If UseSQLdatabase() Or AutoUpdateMasterDatabase() Or InternetAvailable(15) Then

                    Dim strStatusReport = "UseSQLdatabase=" & UseSQLdatabase().ToString & ", AutoUpdateMasterDatabase=" & AutoUpdateMasterDatabase().ToString & ", InternetAvailable=" & InternetAvailable(15).ToString
                    ' To refresh the SQL database, a station that is not a master is switched to
                    ' master for the duration and switched back afterwards. blnSavedMaster
                    ' remembers the original state.
                    If AutoUpdateMasterDatabase() And InternetAvailable(15) Then
                        ' If we're a master RMS and auto-upate is enabled and we have Inrternet, update the SQL database from the Internet
                        ' If we're running as a master RMS we can use the portal, but we'll pretend we're not
                        Dim blnSavedMaster = UseSQLdatabase()
                        If blnSavedMaster = False Then
                            SetMasterRMS(True)

                            ' Initialize RMS SQL database for downloading network tables
                            InitializeSQLdatabase(True)
                        End If

                        Try
                            RoutingLog("Updating the local SQL network database from the Internet", False)
                            Dim strUpdateDBstatus = objSQLdatabase.PopulateTables(True, strServiceCodes, "")
                            ' A failed database update is logged only, and the propagation download
                            ' still goes ahead.
                            If strUpdateDBstatus <> "" Then Exception("[MakePropagationMatrix] Error updating network database: " & strUpdateDBstatus, False)

                            strRoutingStep = "Report parameters"
                            ReportOurParameters("Make propagation work 3 " & strStatusReport, False)
                        Finally
                            If blnSavedMaster = False Then SetMasterRMS(False)
                        End Try
                    Else
                        strRoutingStep = "Report parameters"
                        ReportOurParameters("Make propagation work 4 " & strStatusReport, False)
                    End If


                    RoutingLog("Begin downloading propagation information (MakePropagationMatrix)", False)
                    strRoutingStep = "objLocalDatabase.UpdateRecords"

                    strRoutingStep = "Download info for propagation matrix"
                    RoutingLog("Download propagation information from " & objWL2KInterop.GetApiServer() & " server.", False)
                    ' Any non-empty return is treated as a failure.
                    objPropParam.strResult = objRouting.DownloadPropagationInformation(strBaseCallsign, strRmsRelayOptions, strServiceCodes)

                    strRoutingStep = "Download info finished"

                    If objPropParam.strResult <> "" Then
                        ' Download from WL2K failed.  Use bootstrap file if we haven't alrady done so
                        RoutingLog("Error downloading propagation info: " & objPropParam.strResult, False)
                        ' Forces the bootstrap check further down to run, so a failed download can
                        ' still be covered by the bootstrap file.
                        objPropParam.blnUseBootstrapFile = True
                    Else
                        ' Download succeeded
                        strRoutingStep = "Successfully downloaded propagation information"
                        RoutingLog("Successfully downloaded propagation information", False)

                        dttLastNetworkUpdate = DateTime.UtcNow
                        ' Stores the update time and source in the INI "Properties" section, so
                        ' they persist across restarts.
                        objINIFile.WriteString("Properties", "Last Network Update", FormatDate(dttLastNetworkUpdate, False))
                        strLastNetworkUpdateFrom = "Internet"
                        objINIFile.WriteString("Properties", "Last Network Update From", strLastNetworkUpdateFrom)
                    End If
                End If

                ' If we didn't have files and download failed or bootstrap was forced extract info from Bootstrap file
                strRoutingStep = "After downloading info check if we have files"
                ' The second bootstrap check. Its status becomes strResult and is then replaced by
                ' the matrix build result if files are present afterwards.
                If objRouting.HavePropagationFiles = False And (objPropParam.blnUseBootstrapFile Or InternetAvailable(15) = False) Then
                    strRoutingStep = "Get info from bootstrap file"
                    objPropParam.strResult = SetupPropagationFilesFromBootstrap()
                End If

                strRoutingStep = "Check if we have propagation files 2"
                If objRouting.HavePropagationFiles Then

                    ' Build the propagation matrix
                    strRoutingStep = "Begin creating the propagation matrix"
                    RoutingLog("Begin creating the propagation matrix", False)

                    strRoutingStep = "Calling MakePropagationMatrix"
                    ' Passes the option code from GetRmsRelayOptions along with the callsign and
                    ' service codes.
                    objPropParam.strResult = objRouting.MakePropagationMatrix(strBaseCallsign, strServiceCodes, strRmsRelayOptions)

                    If objPropParam.strResult = "" Then
                        strRoutingStep = "Successfully created prop matrix"
                        RoutingLog("Finished creating the propagation matrix", False)
                        If objRouting.HavePropagationMatrix Then
                            strRoutingStep = "Call MessageTrace"
                            objMessageTrace.TraceEvent("", "MakePropMatrix", "Successfully created propagation matrix", strBaseCallsign, "", "", "Service code = " & strServiceCodes & "; Grid square = " & strGridSquare, "", 0, 0)
                            blnHaveRoutingTable = True
                            ' With SQL or Internet access the MPS table is rebuilt. Otherwise the
                            ' existing MPS file is loaded. Either way strResult now reports the
                            ' MPS step rather than the matrix build.
                            If UseSQLdatabase() Or InternetAvailable(15) Then
                                ' Make the MPS table
                                strRoutingStep = "Make MPS table"
                                RoutingLog("Begin making the MPS file", False)
                                objPropParam.strResult = objRouting.MakeMPSFile(strBaseCallsign, strServiceCodes)
                                If objPropParam.strResult <> "" Then
                                    RoutingLog("MakeMPSFile returned an error: " & objPropParam.strResult, False)
                                Else
                                    RoutingLog("Finished making the MPS file", False)
                                End If
                                strRoutingStep = "Finished making MPS table"
                            Else
                                strRoutingStep = "Load MPS table"
                                RoutingLog("Begin loading the MPS file", False)
                                objPropParam.strResult = objRouting.LoadMPS(strServiceCodes)
                                strRoutingStep = "Finished loading MPS file"
                                RoutingLog("Finished loading the MPS file", False)
                            End If
                            If objPropParam.strResult = "" Then blnHaveMPS = True
                        Else
                            strRoutingStep = "Prop matrix does not exist after making it"
                            Exception("Propagation matrix does not exist after making it", False)
                            objPropParam.strResult = "Propagation matrix does not exist after making it"
                        End If
                    Else
                        strRoutingStep = "Error creating propagation matrix"
                        Exception("Error creating propagation matrix: " & objPropParam.strResult, False)
                    End If
                Else
                    strRoutingStep = "Don't have required files for prop matrix"
                    RoutingLog("The required files are not available to make the propagation matrix", False)
                    objPropParam.strResult = "The required files are not available to make the propagation matrix"
                End If

                ' Runs whether or not the build succeeded.
                SetupTooCloseRMS()

                ' blnFinished is set here, before the follow-up steps below, so waiting callers
                ' are released early.
                objPropParam.blnFinished = True
                blnMakingPropagationMatrix = False

                strRoutingStep = "Finished making prop matrix 2"

                strRoutingStep = "Call HavePropagationMatrix after build"
                ' The follow-up steps depend only on whether a matrix exists, which can be one
                ' left over from an earlier build.
                If objRouting.HavePropagationMatrix Then

                    strRoutingStep = "See if we need to send update via radio"
                    ForceRMStoCMSCheck()

                    ' The site parameters go out by radio only when the caller asked for it and
                    ' radio reports are enabled.
                    If objPropParam.blnRequestRadioUpdate And blnEnableRadioReports Then
                        RoutingLog("MakePropagationMatrix: RequestRadioUpdate=True and EnableRadioReports=True. Queue send site parameters by radio.", False)

                        strRoutingStep = "QueueSendSiteParameters"
                        QueueSendSiteParameters("After making propagation matrix", True)
                    End If

                    strRoutingStep = "Check for pending update requests"
                    CheckPendingNetUpdates()
                End If

            End SyncLock

        Catch ex As Exception
            Exception("[MakePropagationMatrix] (" & strRoutingStep & ") : " & ex.Message, False)
            ' The exception message becomes the final result for a waiting caller.
            objPropParam.strResult = ex.Message
            objPropParam.blnFinished = True
            blnMakingPropagationMatrix = False
        End Try

        If objPropParam.strResult <> "" Then
            RoutingLog("Exiting MakePropagationMatrix thread.  Final result = " & objPropParam.strResult, False)
        Else
            RoutingLog("Exiting MakePropagationMatrix thread.", False)
        End If

        ' Clears the busy marker so QueueMakePropagationMatrix and GeneratePropagationMatrixFile
        ' accept new requests.
        thrMakeProp = Nothing

    End Sub

    ''' <summary>
    ''' Returns SetupBootstrapFile's status unchanged ("" on success) and logs the outcome either
    ''' way.
    ''' </summary>
    Private Function SetupPropagationFilesFromBootstrap() As String
        ' Extract the propagation and callsign files from the bootstrap file

        RoutingLog("Setting up network information from the bootstrap file", False)
        Dim strStatus = SetupBootstrapFile(True)

        If strStatus <> "" Then
            Dim strErr = "Error extracting info from bootstrap file: " & strStatus
            RoutingLog(strErr, False)
        Else
            RoutingLog("Successfully set up information from the bootstrap file", False)
        End If

        Return strStatus

    End Function

    ''' <summary>
    ''' Builds a code string of "*" plus eight letters that describes the station's operating
    ''' options. blnReportClosing gives just "*C". For example, Normal mode with HF forwarding None,
    ''' ICS messages forwarded automatically, manual mail check, and no master, secondary or sync
    ''' gives "*NNNAMNNN".
    ''' </summary>
    Function GetRmsRelayOptions(Optional blnReportClosing As Boolean = False) As String

        Dim strRmsRelayOptions As String = ""

        If blnReportClosing Then
            strRmsRelayOptions = "*C"
        Else
            ' Operating mode
            Select Case enmOperatingMode
                Case OperatingMode.Normal
                    strRmsRelayOptions = "*N"
                    ' This is a side effect: Normal mode switches a RadioNetwork forwarding mode
                    ' to None in the shared state. The two HF letters that follow are then never
                    ' "A"/"M" and "R" in Normal mode.
                    If enmHFForwardMode = HFForwardMode.RadioNetwork Then enmHFForwardMode = HFForwardMode.None
                Case OperatingMode.LocalStore
                    strRmsRelayOptions = "*L"
                Case OperatingMode.HoldForInternet
                    ' HoldForInternet reads the cached blnInternetAvailable. RadioOnlyIfNoInternet
                    ' below calls InternetAvailable(15) instead.
                    If blnInternetAvailable Then
                        strRmsRelayOptions = "*H"
                    Else
                        strRmsRelayOptions = "*L"
                    End If
                Case OperatingMode.RadioOnlyIfNoInternet
                    If InternetAvailable(15) Then
                        strRmsRelayOptions = "*R"
                    Else
                        strRmsRelayOptions = "*L"
                    End If
                Case OperatingMode.PostOffice
                    strRmsRelayOptions = "*P"
            End Select

            ' Send messages via HF
            If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                If blnAutoNetworkEnable Then
                    strRmsRelayOptions &= "A"
                Else
                    strRmsRelayOptions &= "M"
                End If
            Else
                strRmsRelayOptions &= "N"
            End If

            ' Other radio forwarding options
            Select Case enmHFForwardMode
                Case HFForwardMode.ForwardToCMS : strRmsRelayOptions &= "C"
                Case HFForwardMode.None : strRmsRelayOptions &= "N"
                Case HFForwardMode.RadioNetwork : strRmsRelayOptions &= "R"
            End Select

            ' Send ICS Messages To CMS
            If blnEnableForwardToCMS Then
                If blnAutoForwardToCMS Then
                    strRmsRelayOptions &= "A"
                Else
                    strRmsRelayOptions &= "M"
                End If
            Else
                strRmsRelayOptions &= "N"
            End If

            ' Receive mail from CMS
            If blnEnableIncomingMailCheck Then
                If blnEnableAutoMailCheck Then
                    strRmsRelayOptions &= "A"
                Else
                    strRmsRelayOptions &= "M"
                End If
            Else
                strRmsRelayOptions &= "N"
            End If

            ' Master RMS
            If blnIsMasterRMS Then
                strRmsRelayOptions &= "P"
            Else
                strRmsRelayOptions &= "N"
            End If

            ' Secondary RMS
            If blnIsSecondaryRMS Then
                strRmsRelayOptions &= "S"
            Else
                strRmsRelayOptions &= "N"
            End If

            ' Enable sync to master and Post Office
            If blnPoSyncEnable Then
                strRmsRelayOptions &= "Z"
            Else
                strRmsRelayOptions &= "N"
            End If
        End If

        Return strRmsRelayOptions

    End Function

    Public Function RadioOnlyMID(ByVal strMID As String) As Boolean
        If strMID Is Nothing Then Return False
        Return strMID.EndsWith("@R")
    End Function

    Function RemoveRoutingFlag(ByVal strMID As String) As String
        If strMID.EndsWith("@R") Then
            Return strMID.Substring(0, strMID.LastIndexOf("@R"))
        Else
            Return strMID
        End If
    End Function

    ''' <summary>
    ''' Returns "" when neither key exists. The key is strPasswordKey joined with the callsign, so a
    ''' password stored under one callsign cannot be decrypted under another.
    ''' </summary>
    Public Function GetPassword(ByVal strCallsign As String) As String
        ' Retrieve the password and store it if it hasn't yet been stored

        ' First check for an unencrypted password
        Dim strPW As String = objINIFile.GetString("Properties", "Password", "")
        ' A plain "Password" entry takes priority. It is encrypted into "Password2" and then
        ' deleted, so the plain form is moved over the first time it is read.
        If strPW <> "" Then
            ' Found unencrypted password.  Encrypt and hide it
            StorePassword(strCallsign, strPW)
            objINIFile.DeleteKey("Properties", "Password")
        Else
            ' Get the encrypted password
            Dim strPW2 As String = objINIFile.GetString("Properties", "Password2", "")
            If strPW2 <> "" Then
                strPW = objWL2KInterop.DecryptString(strPW2, strPasswordKey & strCallsign)
            End If
        End If

        ' Return the decrypted password
        Return strPW
    End Function

    ''' <summary>
    ''' Overwrites any existing "Password2" value. GetPassword must be given the same callsign to
    ''' read it back.
    ''' </summary>
    Public Sub StorePassword(ByVal strCallsign As String, ByVal strPassword As String)
        Dim strHex As String = objWL2KInterop.EncryptString(strPassword, strPasswordKey & strCallsign)
        objINIFile.WriteString("Properties", "Password2", strHex)
    End Sub

    ''' <summary>
    ''' Writes the privileges as ten pipe-separated fields in the order GetRegistryPrivileges reads
    ''' them. Booleans become "True"/"False", for example
    ''' "CALL|False|True|True|False|True|True|True|False|False".
    ''' </summary>
    Function StoreRegistryPrivileges(ByVal objPriv As classRegistryPrivileges) As Boolean

        Return SetPrivilegeStringIni(objPriv.strCallsign & "|" &
                                     objPriv.blnManualKey & "|" &
                                     objPriv.blnAuthenticated.ToString & "|" &
                                     objPriv.blnForcePrivileges.ToString & "|" &
                                     objPriv.blnMARSOnly & "|" &
                                     objPriv.blnAllowCMS & "|" &
                                     objPriv.blnManualForward.ToString & "|" &
                                     objPriv.blnAutoForward.ToString & "|" &
                                     objPriv.blnMasterRMS.ToString & "|" &
                                     objPriv.blnSecondaryRMS.ToString)

    End Function

    ''' <summary>
    ''' Returns Nothing when no stored string exists, it cannot be decrypted, or it has fewer than
    ''' eight fields. Each boolean field must read True or False (in any case), as Convert.ToBoolean
    ''' requires.
    ''' </summary>
    Function GetRegistryPrivileges() As classRegistryPrivileges

        Dim strPriv As String = GetPrivilegesStringIni()

        If strPriv Is Nothing Then Return Nothing

        Dim strParts() As String = strPriv.Split("|"c)
        If strParts.Count < 8 Then Return Nothing

        Dim objPriv As New classRegistryPrivileges
        objPriv.strCallsign = strParts(0)
        objPriv.blnManualKey = Convert.ToBoolean(strParts(1))
        objPriv.blnAuthenticated = Convert.ToBoolean(strParts(2))
        objPriv.blnForcePrivileges = Convert.ToBoolean(strParts(3))
        objPriv.blnMARSOnly = Convert.ToBoolean(strParts(4))
        objPriv.blnAllowCMS = Convert.ToBoolean(strParts(5))
        objPriv.blnManualForward = Convert.ToBoolean(strParts(6))
        objPriv.blnAutoForward = Convert.ToBoolean(strParts(7))

        ' Older strings with only eight fields are still accepted.
        If strParts.Count >= 10 Then
            objPriv.blnMasterRMS = Convert.ToBoolean(strParts(8))
            objPriv.blnSecondaryRMS = Convert.ToBoolean(strParts(9))
        End If

        objPriv.blnMasterRMS = False
        objPriv.blnSecondaryRMS = False

        Return objPriv

    End Function

    ''' <summary>
    ''' Forced privileges replace the allow flags. Otherwise the defaults allow Internet, manual and
    ''' automatic forwarding, and blnAllowMasterRMS and blnIsSecondaryRMS keep their current values.
    ''' Deleting the stored privileges therefore brings back the defaults on the next call.
    ''' </summary>
    Sub SetForwardingPrivileges()
        ' Apply privilege changes from Pactor forwarding

        Dim objPriv As classRegistryPrivileges = GetRegistryPrivileges()

        If objPriv IsNot Nothing AndAlso objPriv.blnForcePrivileges Then
            blnAllowAutoForward = objPriv.blnAutoForward
            blnAllowManualForward = objPriv.blnManualForward
            blnNoInternetAllowed = Not objPriv.blnAllowCMS
            blnAllowMasterRMS = objPriv.blnMasterRMS
            blnIsSecondaryRMS = objPriv.blnSecondaryRMS
            blnMARSonly = objPriv.blnMARSOnly
        Else
            blnNoInternetAllowed = False
            blnMARSonly = False
            blnAllowManualForward = True
            blnAllowAutoForward = True
        End If

        ' The steps below bring the current settings back in line with the new permissions.
        If blnAllowMasterRMS = False And blnIsMasterRMS Then SetMasterRMS(False)

        ' The new HF mode is saved to the INI only when both kinds of forwarding are disallowed.
        If blnAllowAutoForward = False And blnAllowManualForward = False And enmHFForwardMode = HFForwardMode.RadioNetwork Then
            enmHFForwardMode = HFForwardMode.None
            objINIFile.WriteInteger("Properties", "HF Forwarding Mode", enmHFForwardMode)
        End If

        If blnAllowAutoForward = False Then blnAutoNetworkEnable = False

    End Sub

    ''' <summary>
    ''' Uses strPrivKey, a different key from the one used for passwords. Any exception during
    ''' encryption or the write gives False.
    ''' </summary>
    Private Function SetPrivilegeStringIni(ByVal strPrivileges As String) As Boolean
        ' Encrypt and store the priv file.  Returns True if successful

        Try
            Dim strHex As String = EncryptString(strPrivileges, strPrivKey)
            objINIFile.WriteString("Properties", "Authorization", strHex)
        Catch
            Return False
        End Try

        Return True
    End Function

    Sub DeletePrivilegesIni()
        ' After this, GetRegistryPrivileges returns Nothing, and SetForwardingPrivileges falls
        ' back to its defaults.
        objINIFile.DeleteKey("Properties", "Authorization")
    End Sub

    ''' <summary>
    ''' Returns Nothing when the key is missing or reading fails. A decrypt failure inside
    ''' DecryptString gives "" instead.
    ''' </summary>
    Private Function GetPrivilegesStringIni() As String
        ' Retrieve and decrypt an authorization string

        Dim strHex As String
        Dim strPriv As String

        Try
            strHex = objINIFile.GetString("Properties", "Authorization", "")

            If strHex <> "" Then
                strPriv = DecryptString(strHex, strPrivKey)
            Else
                Return Nothing
            End If

        Catch
            Return Nothing
        End Try

        Return strPriv
    End Function

    ' Encryption routines

    ' Encrypt a string to a byte string
    Public Function EncryptString(ByVal plainText As String, ByVal secretKey As String) As String
        ' Nothing is treated as an empty string so the encryption call always gets a string.
        If plainText Is Nothing Then plainText = ""
        Return objWL2KInterop.EncryptString(plainText, secretKey)
    End Function

    ''' <summary>
    ''' Produces the legacy byte format that Decrypt reads. Returns Nothing if encryption throws.
    ''' </summary>
    Function Encrypt(ByVal plainText As String, ByVal secretKey As String) As Byte()

        Dim objEnc As New Encryption
        Dim ba() As Byte

        Try
            ba = objEnc.EncryptLegacyString(plainText, secretKey)
        Catch
            Return Nothing
        End Try

        Return ba
    End Function

    ''' <summary>
    ''' Accepts two formats: text starting with "*" goes to the interop decryptor, and anything else
    ''' is read as legacy hex bytes. Every failure path returns "" rather than Nothing.
    ''' </summary>
    Public Function DecryptString(ByVal strEncText As String, ByVal strKey As String) As String
        ' Convert an encrypted hexadecimal string to bytes, and decrupt them
        If strEncText Is Nothing OrElse strEncText = "" OrElse strKey Is Nothing OrElse strKey = "" Then Return ""

        If strEncText(0) = "*"c Then Return objWL2KInterop.DecryptString(strEncText, strKey)


        ' HexStringToByteArray returns Nothing for bad hex, and that becomes "" here.
        Dim ba() As Byte = HexStringToByteArray(strEncText)
        If ba Is Nothing OrElse ba.Length = 0 Then Return ""

        Dim strOut = Decrypt(ba, strKey)
        If strOut Is Nothing Then strOut = ""

        Return strOut

    End Function

    ''' <summary>
    ''' The result is set by assigning to the function name. An exception during decryption gives
    ''' Nothing.
    ''' </summary>
    Function Decrypt(ByVal encryptedBytes() As Byte, ByVal secretKey As String) As String
        Dim objEnc As New Encryption

        Try
            Decrypt = objEnc.DecryptLegacyString(encryptedBytes, secretKey)
        Catch
            Return Nothing
        End Try
    End Function

    ' Encoding tools
    Function StringToByteArray(str As String) As Byte()
        ' ASCII encoding turns each character outside 0 to 127 into "?" (0x3F), so for example "é"
        ' becomes byte 63.
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    ''' <summary>
    ''' Bytes above 127 decode as "?", so a round trip through these two functions keeps only 7-bit
    ''' text.
    ''' </summary>
    Function ByteArrayToString(ByVal bytEncoded() As Byte) As String
        Return System.Text.Encoding.ASCII.GetString(bytEncoded)
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, for example {&amp;H0A, &amp;HFF} gives "0AFF".
    ''' Returns Nothing if conversion throws.
    ''' </summary>
    Function ByteArrayToHexString(ByVal bytInput() As Byte) As String
        ' Convert a byte array to a string of hexadecimal digits
        Try
            Return (New SoapHexBinary(bytInput)).ToString()
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the hex form written by ByteArrayToHexString. Returns Nothing on bad input, and
    ''' DecryptString relies on that.
    ''' </summary>
    Function HexStringToByteArray(ByVal strInput As String) As Byte()
        ' Convert an ASCII string of hex digits to a byte array
        Try
            Return SoapHexBinary.Parse(strInput).Value
        Catch
            ' Bad hex encoding
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Escapes &amp;, &lt; and &gt; as XML entities and drops every other control character, tab
    ''' included. Quotes are not escaped. For example "a&lt;b" + Tab + "c" gives "a&amp;lt;bc". CR
    ''' and LF are dropped only when blnRemoveCrLf is True.
    ''' </summary>
    Function CleanArg(ByVal strInput As String, Optional blnRemoveCrLf As Boolean = False) As String
        ' Add escape sequences to all command strings
        If strInput Is Nothing Then Return ""
        Dim strOutput As New System.Text.StringBuilder

        For Each ch As Char In strInput
            Select Case ch
                Case "&"
                    strOutput.Append("&amp;")
                Case "<"
                    strOutput.Append("&lt;")
                Case ">"
                    strOutput.Append("&gt;")
                Case vbCr, vbLf
                    If Not blnRemoveCrLf Then strOutput.Append(ch)
                Case Else
                    If Not Char.IsControl(ch) Then strOutput.Append(ch)
            End Select
        Next

        Return strOutput.ToString

    End Function

    ''' <summary>
    ''' Keeps only printable ASCII from space (0x20) to tilde (0x7E), so CR, LF, tab and any
    ''' non-ASCII character are removed. For example "Zoë" + CRLF gives "Zo".
    ''' </summary>
    Function RemoveControl(ByVal strInput As String) As String
        If strInput Is Nothing OrElse strInput = "" Then Return ""

        Dim strOutput As String = ""
        For Each ch As Char In strInput
            Dim byt As Integer = AscW(ch)
            If byt >= &H20 And byt <= &H7E Then strOutput = strOutput & CStr(ch)
        Next

        Return strOutput

    End Function

    ''' <summary>
    ''' Any code not listed gives "-----". Codes 31 and 17 give the same text, and 21 has a leading
    ''' space so it is four characters wide like "1600".
    ''' </summary>
    Function ModeToString(ByVal intMode As Integer) As String
        Select Case intMode
            Case 11
                Return "P1"
            Case 12
                Return "P2, P1"
            Case 13
                Return "P3, P2, P1"
            Case 31
                Return "P4, P3, P2, P1"
            Case 14
                Return "P2"
            Case 15
                Return "P3, P2"
            Case 16
                Return "P3"
            Case 17
                Return "P4, P3, P2, P1"
            Case 18
                Return "P4, P3, P2"
            Case 19
                Return "P4, P3"
            Case 20
                Return "P4"
            Case 21
                Return " 500"
            Case 22
                Return "1600"
            Case 50
                Return "V2300"
            Case 53
                Return "V500"
            Case 54
                Return "V2750"
            Case Else
                Return "-----"
        End Select

    End Function

    ''' <summary>
    ''' Moves the last-check time back one day instead of setting a flag, then releases the message
    ''' queues through ForceMessageQueueScan.
    ''' </summary>
    Sub ForceRMStoCMSCheck()
        ' Trigger a check to see if we can access a WL2K.  We might not be able to if the local gateway is down or full
        ' The RMS-to-CMS check will also log into the servers to make sure we get anything we need
        ' This routine is a bit risky in that if there's something wrong and every program thinks it needs to reset
        ' The RMS to CMS check it could lock up with all programs trying to force a check but using the same Internet port.
        dttLastCheckCanReachCMS = DateTime.UtcNow.AddDays(-1)
        ' Just in case something's up make sure any blocked message queue commands can run
        ForceMessageQueueScan()
    End Sub

#End Region

End Module
