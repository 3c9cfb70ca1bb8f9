Option Compare Text

Imports WinlinkInterop.Winlink
Imports Ionic.Zip
Imports RoutingLib
Imports System.IO


Public Class DialogRadioNetworkSettings

    Private strBlockedRMS As String              'If one or more RMSs have been told not to use us as a mail exchanger, this is their list

    Private blnInitialized As Boolean = False
    Private blnStartedPropBuild As Boolean = False
    Private blnShowExtraControls As Boolean = False     'Set only when testing
    Private blnOldStorePartialMessages As Boolean       'We need to remember this in case it changes and they turn it off

    ''' <summary>
    ''' Captures the stored settings into the controls. The partial-message flag is saved first so
    ''' Save can tell whether storage was just turned off.
    ''' </summary>
    Private Sub DialogRadioNetworkSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        blnOldStorePartialMessages = blnStorePartialMessages
        chkAutoGenerateNetworkFiles.Checked = blnAutoNetFileGen
        ' intAutoNetFileGenTime is minutes after midnight, so 605 shows as "10:05"; "d2" pads 7
        ' minutes to "07".
        Dim strTime As String = (intAutoNetFileGenTime \ 60).ToString("d2") & ":" & (intAutoNetFileGenTime Mod 60).ToString("d2")
        txtAutoNetFileGenerationTime.Text = strTime

        chkAllowControlMessages.Checked = blnSendDiagnosticInfo
        chkStorePartialMessages.Checked = blnStorePartialMessages

        cmbSound.Text = strForwardingPendingSound
        chkRepeatForwardingSound.Checked = blnRepeatForwardingSound

        txtForwardingEmail.Text = strForwardingEmail

        ' Both conditions must hold. With blnShowExtraControls at its False default, the test
        ' tools stay hidden even for a ZALNOZA callsign.
        btnMakeMPSSysopFile.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnMakeHamBootstrap.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnMakeMARSBootstrap.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnMakeSHARESBootstrap.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnHybridOnlySysopFile.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnRmsNoSysop.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls
        btnTestUpdate.Visible = IsWDTcallsign(strSiteCallsign) And blnShowExtraControls

        lblLatestSFI.Text = "Latest SFI: " & intSFI.ToString & " @ " & FormatDate(dttLastSFIDownload, False) & " (UTC)"

        ShowFileDates()

        'Set up the blocked RMS list
        Try
            ' Any failure reading BlockedRMS.txt lands in the Catch, which empties the whole list,
            ' so temporary blocks are dropped as well.
            strBlockedRMS = File.ReadAllText(strDataDirectory & "BlockedRMS.txt")

            'Add in temp blocked RMSs
            For Each kvpTempBlock As KeyValuePair(Of String, DateTime) In dicTempBlockRMS
                ' Only temporary blocks whose expiry is still ahead of the current UTC time are
                ' added, one per line.
                If kvpTempBlock.Value > Date.UtcNow Then
                    strBlockedRMS &= vbCrLf & kvpTempBlock.Key
                End If
            Next

        Catch ex As Exception
            strBlockedRMS = ""
        End Try

        ' Set last, so it is True only after every control has been loaded.
        blnInitialized = True
    End Sub

    ''' <summary>
    ''' Shows the local last-write time of each routing file, or says it is missing, so the user can
    ''' see how old the files are.
    ''' </summary>
    Private Sub ShowFileDates()
        Dim strFileName As String
        Dim dttFileDate As DateTime

        strFileName = strDataDirectory & "PropagationMatrix.dat"
        If My.Computer.FileSystem.FileExists(strFileName) Then
            dttFileDate = File.GetLastWriteTime(strFileName)
            lblPropagationFileDate.Text = "Propagation matrix file date: " & dttFileDate.ToString("yyyy-MM-dd-HH:mm")
        Else
            lblPropagationFileDate.Text = "Propagation matrix file date: (file is missing)"
        End If

        strFileName = strDataDirectory & "MPS.txt"
        If My.Computer.FileSystem.FileExists(strFileName) Then
            dttFileDate = File.GetLastWriteTime(strFileName)
            lblMPSFileDate.Text = "MPS file date: " & dttFileDate.ToString("yyyy-MM-dd-HH:mm")
        Else
            lblMPSFileDate.Text = "MPS file date: (file is missing)"
        End If


    End Sub

    ''' <summary>
    ''' Each setting is copied into its global and written to the INI file right away. Nothing
    ''' reaches disk until the Flush at the end.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strErrorMessage As String
        Dim blnPreviousWinlinkEnabled As Boolean = False

        ' A trailing backslash lets file names be appended straight onto the folder path.
        If Not strTrimodeFolder.EndsWith("\") Then
            strTrimodeFolder &= "\"
        End If
        objINIFile.WriteString("Properties", "Trimode folder", strTrimodeFolder)

        blnAutoNetFileGen = chkAutoGenerateNetworkFiles.Checked
        objINIFile.WriteBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)

        blnSendDiagnosticInfo = chkAllowControlMessages.Checked
        objINIFile.WriteBoolean("Properties", "Allow diagnostic sends", blnSendDiagnosticInfo)

        ' Accepts "hh" or "hh:mm". "7" gives 420 and "07:30" gives 450. Split always returns at
        ' least one element. Empty or non-numeric parts are refused, and the dialog stays open.
        Dim strTimeElements As String() = txtAutoNetFileGenerationTime.Text.Trim.Split(New Char() {":"c})

        If strTimeElements.Length >= 1 Then
            Dim intHours As Integer
            Dim intMinutes As Integer = 0

            If Not Integer.TryParse(strTimeElements(0), intHours) OrElse
                (strTimeElements.Length >= 2 AndAlso Not Integer.TryParse(strTimeElements(1), intMinutes)) Then
                MsgBox("The generation time must be entered as hours and minutes, for example 02:30")
                Exit Sub
            End If

            intAutoNetFileGenTime = (intHours * 60) + intMinutes
            ' The randomized value is what gets stored, and Load displays it the next time the
            ' dialog opens, so it may differ from what was typed.
            intAutoNetFileGenTime = RandomizeIntegerTime(intAutoNetFileGenTime)

            objINIFile.WriteInteger("Properties", "Auto generate network files time", intAutoNetFileGenTime)
        End If

        strForwardingPendingSound = cmbSound.Text
        objINIFile.WriteString("Properties", "Forwarding pending sound", strForwardingPendingSound)

        blnRepeatForwardingSound = chkRepeatForwardingSound.Checked
        objINIFile.WriteBoolean("Properties", "Repeat forward pending sound", blnRepeatForwardingSound)

        strForwardingEmail = txtForwardingEmail.Text.Trim
        objINIFile.WriteString("Properties", "Forwarding Email", strForwardingEmail)

        blnStorePartialMessages = chkStorePartialMessages.Checked
        objINIFile.WriteBoolean("Properties", "Store partial messages", blnStorePartialMessages)

        'If we are just now switching partial message storage off, we should purge all the remaining files.  If it goes ON, we'll do purges normally.
        If Not blnStorePartialMessages And blnOldStorePartialMessages Then PurgeAllPartialInboundFiles()

        If blnPreviousWinlinkEnabled Then
            If InternetAvailable(15) Then
                strErrorMessage = RegisterNetworkParameters()
                If strErrorMessage <> "" Then MsgBox(strErrorMessage, MsgBoxStyle.Exclamation, "Error registering parameters: " & strErrorMessage)

                'Offer to build the propagation matrix
                If Not blnStartedPropBuild And enmOperatingMode <> OperatingMode.PostOffice And enmOperatingMode <> OperatingMode.LocalStore Then
                    Using objAsk As New AskMakePropagationMatrix
                    objAsk.ShowDialog()
                    If objAsk.Result = DialogResult.Yes Then
                        SchedulePropagationUpdate(30)
                        MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                    End If
                    End Using
                End If
            Else
                MessageBox.Show("Internet isn't available, so parameter changes you've made can't be reported to a CMS.", "No Internet", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        ' Set on every save, whatever changed.
        blnPostVersionRecord = True
        'OK if they said to do a propagation file build, it would be the one that determines whether the calls we pick are the RMSs we pick
        If Not blnStartedPropBuild Then
            If enmHFForwardMode = HFForwardMode.RadioNetwork Or blnEnableForwardToCMS Or blnEnableForwardToCMS Then
                'Adjust the pactor listen for changes
                strErrorMessage = SetUpRoutingInformation()
                If strErrorMessage <> "" Then RoutingLog("Error setting up routing info: " & strErrorMessage, HybridOperatingMode())
            End If

            'We need to check for bad RMSs to CMS Telnet connections if that was what we just changed it to
            ForceRMStoCMSCheck()
        End If

        ' Flushed before Close so the INI writes above are on disk when the dialog goes away.
        objINIFile.Flush()
        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    'Try making a propagation matrix file.  If we do it, show the message.
    '2.2.4.0 - we allow this to run even if internet isn't available
    Private Sub btnMakePropagationFile_Click(sender As Object, e As EventArgs) Handles btnMakePropagationFile.Click
        ' The order of checks is Trimode installed, then not a post office, then Internet. The
        ' first failing check ends the click.
        If Not blnTrimodeInstalled Then
            MsgBox("You cannot build a propagation matrix unless RMS Trimode is installed and you have an HF radio.")
            Exit Sub
        End If

        If enmOperatingMode = OperatingMode.PostOffice Then
            MsgBox("You cannot build a propagation matrix while running a a network post office.  You must have HF radio access.")
            Exit Sub
        End If

        ' Because of OrElse, the confirmation appears only when the Internet check fails. Choosing
        ' Cancel starts nothing.
        If InternetAvailable(15) OrElse MessageBox.Show("You don't have an Internet connection, so RMS Relay cannot download parameters to update the propagation matrix." & vbCr &
                                                            "Do you want to rebuild the matrix anyway?", "Confirm propagation matrix creation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            ' The flag set just below makes Save skip its own routing setup and CMS check.
            GeneratePropagationMatrixFile(True, False, False, 5)
            'NOTE:  No Winlink registration can be done, so don't schedule another build automatically, we want to let the user only build as needed.
            blnStartedPropBuild = True
            MsgBox("A task has been started to build the propagation matrix.")
        End If
    End Sub

    'List the RMSs that use this RMS as their MPS
    Private Sub btnListMPSUsers_Click(sender As Object, e As EventArgs) Handles btnListMPSUsers.Click
        Dim objDialogMPSUsers As New DialogMPSUsers
        objDialogMPSUsers.ShowDialog()
    End Sub

    'List the MPS choices for all the users
    Private Sub btnListAllMPS_Click(sender As Object, e As EventArgs) Handles btnListAllMPS.Click
        Dim objDialogMPSUsers As New DialogAllMPSUsers
        objDialogMPSUsers.ShowDialog()
    End Sub

    Private Sub btnMakeMPSSysopFile_Click(sender As Object, e As EventArgs) Handles btnMakeMPSSysopFile.Click
        Dim strReturn As String = ""
        ' The checkbox is inverted. Checking "Hybrid only" passes False for non-hybrid.
        Dim blnNonHybrid As Boolean = Not btnHybridOnlySysopFile.Checked

        strReturn = objRouting.MakeMPSSysopFile(strSiteCallsign, strServiceCodes, blnNonHybrid, 8, Nothing)

        ' An empty return means success, and the output is in MPSsysop.txt in the data directory.
        If strReturn = "" Then
            MessageBox.Show("Output was written to " & strDataDirectory & "MPSsysop.txt")
        Else
            MessageBox.Show(strReturn)
        End If
    End Sub

    Private Sub btnMakeHamBootstrap_Click(sender As Object, e As EventArgs) Handles btnMakeHamBootstrap.Click
        MakeBootstrapFile("Ham", "PUBLIC EMCOMM", "PublicHam")
    End Sub
    Private Sub btnMakeMARSBootstrap_Click(sender As Object, e As EventArgs) Handles btnMakeMARSBootstrap.Click
        MakeBootstrapFile("MARS", strMARSServiceCode & " ", strMARSServiceCode)
    End Sub

    Private Sub btnMakeSHARESBootstrap_Click(sender As Object, e As EventArgs) Handles btnMakeSHARESBootstrap.Click
        MakeBootstrapFile("SHARES", strSHARESServiceCode, strSHARESServiceCode)
    End Sub

    ''' <summary>
    ''' Builds two archives in the execution directory: &lt;Service&gt;_Bootstrap.zip holding the
    ''' packed parameters as XML, and NetworkDb_&lt;Service&gt;.zip holding Network.db. Both are
    ''' password protected when strPassword is not empty. The method refuses to run when the SQL
    ''' database is in use, because it initializes, populates and then deletes Network.db.
    ''' </summary>
    Private Sub MakeBootstrapFile(strServiceName As String, strFileServiceCodes As String, strPassword As String)
        'This will make the bootstrap files
        'We cannot do this if the database has been activated
        If UseSQLdatabase() Then
            MsgBox("Error: You cannot do this while running as a Master or Secondary station.")
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor

        Dim strUnencryptedParameters As String = ""
        'Here is our generic service bootstrap callsign
        Dim strBootstrapWACallsign As String = strServiceName & "_Bootstrap"
        Dim strBootstrapPassword As String = GetRandomChallengePhrase()

        'We will make up a string of parameters for strBootstrapCallsign in strBootstrapServiceCodes
        Dim objParameters As New RoutingLib.NetworkUpdateParameters
        objParameters.strSiteCallsign = strSiteCallsign
        objParameters.strCallsign = strSiteCallsign
        objParameters.strServiceCodes = strFileServiceCodes
        objParameters.strPasswordChallenge = strBootstrapPassword
        ' The lock keeps packing from running alongside other code that takes objPropagationLock.
        SyncLock objPropagationLock
            strUnencryptedParameters = objRouting.PackNetworkParameters(objParameters)
        End SyncLock
        ' PackNetworkParameters reports errors through objParameters, not through its return
        ' value.
        If objParameters.strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(objParameters.strErrorMessage)
            Exit Sub
        End If

        'We need to put this string into a file so we can zip it up
        Dim strFullFileName As String = CreateTempFile(strUnencryptedParameters, strBootstrapWACallsign & ".xml")
        If strFullFileName = "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("Unable to create temp file for XML string")
            Exit Sub
        End If

        'Now make up the zip file and copy it to the execution directory
        Dim strReturnDetails As String = ""
        Dim strTargetFile As String = strExecutionDirectory & strBootstrapWACallsign & ".zip"
        ' The old archive is removed so the archive that is saved holds only this entry.
        If File.Exists(strTargetFile) Then File.Delete(strTargetFile)
        Try
            Dim objBootZip As New ZipFile
            If strPassword <> "" Then objBootZip.Password = strPassword
            objBootZip.AddFile(strFullFileName)
            objBootZip.Save(strTargetFile)
            objBootZip.Dispose()
            strReturnDetails = "Created " & strTargetFile
        Catch
            strReturnDetails = "Exception while creating the file"
        End Try
        DeleteFile(strFullFileName)
        '1.0.0.1
        'Next, make up a database file, put it in a zip file, and copy it to the execution directory.  It will be called NetworkDb_%strServiceName%.zip
        strFullFileName = strDataDirectory & "Network.db"
        strTargetFile = strExecutionDirectory & "NetworkDb_" & strServiceName & ".zip"
        If Not InitializeSQLdatabase(False) Then
            MsgBox("Error initializing SQL database")
            Exit Sub
        End If
        ' strReturnDetails is reused here, so the closing message reports the database archive
        ' result.
        strReturnDetails = objSQLdatabase.PopulateTables(True, strFileServiceCodes, "")
        If strReturnDetails <> "" Then
            MsgBox("Error populating tables: " & strReturnDetails)
            Exit Sub
        End If

        If File.Exists(strTargetFile) Then File.Delete(strTargetFile)
        Try
            Dim objBootZip As New ZipFile
            If strPassword <> "" Then objBootZip.Password = strPassword
            objBootZip.AddFile(strFullFileName)
            objBootZip.Save(strTargetFile)
            objBootZip.Dispose()
            strReturnDetails = "Created " & strTargetFile
        Catch
            strReturnDetails = "Exception while creating the zip file"
        End Try

        ' Network.db exists only to be zipped, so it is removed afterwards.
        DeleteFile(strFullFileName)

        Me.Cursor = Cursors.Default
        MessageBox.Show(strReturnDetails)

    End Sub


    Private Sub btnRmsNoSysop_Click(sender As Object, e As EventArgs) Handles btnRmsNoSysop.Click
        Dim frmNosysop As New RmsNoSysop
        frmNosysop.ShowDialog()
    End Sub

    ''' <summary>
    ''' Round-trips this station's parameters through the same steps a real network update takes:
    ''' unpack the bootstrap, package, parse, repack, then apply the password update, the group
    ''' address update and the parameter unpack. It stops at the first error and shows which step
    ''' failed.
    ''' </summary>
    Private Sub btnTestUpdate_Click(sender As Object, e As EventArgs) Handles btnTestUpdate.Click
        Dim strErrorMessage As String = ""
        Me.Cursor = Cursors.WaitCursor
        ' With intent False, the bootstrap data is unpacked for this test.
        strErrorMessage = SetupBootstrapFile(False)   'This will unpack the bootstrap data with intent=False

        If strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error unpacking bootstrap file")
            Exit Sub
        End If


        'Now, let's make packed parameters using the object we just got from the bootstrap file for THIS station
        Dim objResponse As New ReportParameters
        Dim strPackageBlock As String = objResponse.PackageParameters(True, strErrorMessage)
        ' Either an empty block or an error message stops the test, and Or checks both.
        If strPackageBlock = "" Or strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error packaging parameters")
            Exit Sub
        End If

        Dim strCallsign As String = "", strServiceCodes As String = "", strChannelHash As String = "", strMPSHash As String = ""
        Dim strNetParamHash As String = "", strProgramVerHash As String = "", strRequestSiteCallsign As String = ""
        Dim strPasswordHashcodesHash As String = "", strPasswordChallenge As String = ""
        Dim strGroupAddressHash As String = ""

        strErrorMessage = ParseNetworkParameterRequest(strPackageBlock, strCallsign, strServiceCodes, strChannelHash,
                            strMPSHash, strNetParamHash, strProgramVerHash, strRequestSiteCallsign, strPasswordHashcodesHash,
                            strPasswordChallenge, strGroupAddressHash)

        If strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error parsing our xml block")
            Exit Sub
        End If

        Dim objParameters As New RoutingLib.NetworkUpdateParameters
        objParameters.strSiteCallsign = strSiteCallsign
        objParameters.strFromCallsign = strSiteCallsign
        objParameters.strCallsign = strCallsign
        objParameters.strServiceCodes = strServiceCodes
        objParameters.strChannelHash = strChannelHash
        objParameters.strMPSHash = strMPSHash
        objParameters.strNetParamHash = strNetParamHash
        objParameters.strProgramVerHash = strProgramVerHash
        objParameters.strPasswordHash = objParameters.strPasswordHash
        objParameters.strPasswordHashcodesHash = strPasswordHashcodesHash
        objParameters.strPasswordChallenge = strPasswordChallenge
        objParameters.strGroupAddressHash = strGroupAddressHash

        Dim strNetworkUpdateToProcess As String = objRouting.PackNetworkParameters(objParameters)

        If objParameters.strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(objParameters.strErrorMessage, "Error generating network update reply string")
            Exit Sub
        End If

        Dim strWACallsigns As String = "False"
        Dim blnWAHasChanges As Boolean = False
        Dim blnWAActionRequired As Boolean = False
        Dim blnWAHashSent As Boolean = False        'So we aren't stepping on ourselves when announcing a WA station
        Dim blnPasswordRequestSent As Boolean = False
        Dim blnMandatoryChange As Boolean = False
        Dim blnAddProposed As Boolean = False
        Dim blnGroupAddressUpdateSent As Boolean = False

        ' The three processing steps use the same update string and run in this order. Each one
        ' must succeed before the next runs.
        strErrorMessage = ProcessPasswordUpdate(strNetworkUpdateToProcess, blnPasswordRequestSent)
        If strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error in ProcessPasswordUpdate")
            Exit Sub
        End If

        strErrorMessage = ProcessGroupAddressUpdate(strNetworkUpdateToProcess, blnGroupAddressUpdateSent)
        If strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error in ProcessGroupAddressUpdate")
            Exit Sub

        End If
        strErrorMessage = objRouting.UnpackNetParameters(strNetworkUpdateToProcess, strWACallsigns, blnWAHasChanges, blnWAActionRequired, blnWAHashSent,
                                 blnMandatoryChange, blnAddProposed)
        If strErrorMessage <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strErrorMessage, "Error in UnpackNetParameters")
            Exit Sub
        End If

        Me.Cursor = Cursors.Default
        MessageBox.Show("Successful test of update process", "Success")

    End Sub
End Class
