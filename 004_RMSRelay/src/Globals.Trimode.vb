Option Compare Text

Imports System.IO
Imports System.Threading
Imports Ionic.Zip
Imports System.Text
Imports System.Web
Imports System.Net.Mail
Imports WinlinkInterop
Imports WinlinkServiceClasses
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports RoutingLib

Partial Public Module Globals

    ''' <summary>
    ''' ExpireOldLogFiles and ExpireOldFiles append a relative folder name straight onto this path,
    ''' so it needs a trailing backslash.
    ''' </summary>
    Public strExecutionDirectory As String
    Public strPassword As String                    'Node password
    Public objWL2KInterop As WinlinkInterop.WinlinkInterop     'Handles interface to Winlink services





    'True if we are to forward Radio-only traffic to parent RMSes selected by the site; the Radio-only traffic would otherwise be forwarded normally




    ''' <summary>
    ''' Converts a grid square to the centre of its square or subsquare. Every failure returns LL
    ''' with blnValid left False, after reporting through Exception with the input text. Callers
    ''' must check blnValid before using the coordinates.
    ''' </summary>
    Public Function GridSquareToLatitudeLongitude(ByVal strGridSquare As String) As WinlinkInterop.Enumerations.LatitudeLongitude
        Dim LL As New Enumerations.LatitudeLongitude(False)

        ' Full six-character validation of the trimmed input runs before the conversion; a
        ' four-character square is checked inside the Try. Because of Option Compare Text, its
        ' letter-range checks also accept lower-case input.
        Dim strErrorText As String = ""
        If strGridSquare.Trim.Length <> 4 Then strErrorText = ValidateGridSquare(strGridSquare.Trim)
        If strErrorText <> "" Then
            Exception("[GridSquareToLatitudeLongitude] " & strErrorText & ". Gridsquare = " & strGridSquare, False)
            Return LL
        End If

        Try
            Dim dblLat, dblLong As Double
            ' A letter's position in this string plus one gives the field or subsquare multiplier.
            ' ToUpper below makes lower-case input index correctly.
            Dim strAlphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWX"

            'Validate gridsquare
            Dim strUpperGridSquare As String = strGridSquare.Trim.ToUpper()
            ' Length and character-class checks are repeated on the trimmed upper-case copy,
            ' because the indexing below depends on them.
            If strUpperGridSquare.Length < 4 Then
                Exception("[GridSquareToLatitudeLongitude] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return LL
            End If
            If Char.IsLetter(strUpperGridSquare(0)) = False Or Char.IsLetter(strUpperGridSquare(1)) = False Or _
                Char.IsDigit(strUpperGridSquare(2)) = False Or Char.IsDigit(strUpperGridSquare(3)) = False Then
                Exception("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return LL
            End If
            If strUpperGridSquare.Length > 4 Then
                If strUpperGridSquare.Length < 6 Then
                    Exception("[GridSquareToLatitudeLongitude] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return LL
                End If
                If Char.IsLetter(strUpperGridSquare(4)) = False Or Char.IsLetter(strUpperGridSquare(5)) = False Then
                    Exception("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return LL
                End If
            End If

            ' Latitude comes from the second letter and the fourth digit: -100 + 10*(index+1) +
            ' digit. For "FN31pr": N has index 13, so -100 + 140 + 1 = 41.
            dblLat = -100 + (10 * (1 + strAlphabet.IndexOf(strUpperGridSquare.Substring(1, 1))) + CInt(strUpperGridSquare.Substring(3, 1)))
            ' Both branches compute 20*(index+1) - 200 + 2*digit. For "FN31pr": F has index 5 and
            ' the digit is 3, so -200 + 120 + 6 = -74.
            If strAlphabet.IndexOf(strUpperGridSquare.Substring(0, 1)) < 9 Then
                dblLong = -200 + (20 * (1 + strAlphabet.IndexOf(strUpperGridSquare.Substring(0, 1))) + (2 * CInt(strUpperGridSquare.Substring(2, 1))))
            Else
                dblLong = 20 * (1 + strAlphabet.IndexOf(strUpperGridSquare.Substring(0, 1))) - 200 + (2 * CInt(strUpperGridSquare.Substring(2, 1)))
            End If

            ' Inputs other than six characters get the centre of the one-degree by two-degree
            ' square. Six-character inputs add the centre of the subsquare instead.
            If strUpperGridSquare.Length <> 6 Then
                'Take middle of 1 degree lat, 2 degree long area
                dblLat += 0.5
                dblLong += 1
            Else
                ' Subsquare latitude steps are 2.5 minutes, centred by subtracting 1.25. For "r"
                ' (index 17): (45 - 1.25)/60 ≈ 0.729, giving about 41.729.
                dblLat += (((2.5 * (1 + strAlphabet.IndexOf(strUpperGridSquare.Substring(5, 1)))) - 1.25) / 60)
                ' Subsquare longitude steps are 5 minutes, centred by subtracting 2.5. For "p"
                ' (index 15): 77.5/60 ≈ 1.292, moving -74 to about -72.708.
                dblLong += (-2.5 + (5 * (1 + strAlphabet.IndexOf(strUpperGridSquare.Substring(4, 1))))) / 60
            End If

            LL.dblLatitude = dblLat
            LL.dblLongitude = dblLong
            LL.blnValid = True
            Return LL
        Catch ex As System.Exception
            ' Any runtime error, such as CInt failing on a character, is reported with the input
            ' and returns the invalid LL.
            Exception("[GridSquareToLatitudeLongitude] (" & strGridSquare & ") " & ex.Message, False)
            Return LL
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the input is valid, otherwise the first error found. The length check runs
    ''' first, so a null input throws rather than returning text. Under Option Compare Text the "R"
    ''' and "X" comparisons ignore case, so "fn31pr" passes.
    ''' </summary>
    Public Function ValidateGridSquare(ByVal strGridSquare As String) As String
        If strGridSquare.Length <> 6 Then Return "Error: The grid square must be 6 characters long."

        'The first field (upper case letters A-R),
        If Char.IsLetter(strGridSquare(0)) = False Or Char.IsLetter(strGridSquare(1)) = False Then
            Return "Error: The first two characters of the grid square must be letters"
        End If
        If strGridSquare(0) > "R" Or strGridSquare(1) > "R" Then
            Return "Error: The first two letters of the grid square must be in the range A to R"
        End If

        'The second field (digits 0-9),
        If Char.IsDigit(strGridSquare(2)) = False Or Char.IsDigit(strGridSquare(3)) = False Then
            Return "Error: The third and fourth characters of a grid square must be digits"
        End If

        'The third field (lower case letters a-x).
        If Char.IsLetter(strGridSquare(4)) = False Or Char.IsLetter(strGridSquare(5)) = False Then
            Return "Error: The last two characters of the grid square must be letters"
        End If
        If strGridSquare(4) > "X" Or strGridSquare(5) > "X" Then
            Return "Error: The last two letters of the grid square must be in the range A to X"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' An empty result only means no problem was found. It is also returned when there is no
    ''' Internet connection or the gateway check gives no response, so "" does not prove access was
    ''' verified.
    ''' </summary>
    Public Function VerifyGatewayAccess() As String
        'See if we have Internet access
        If objWL2KInterop.HaveInternetConnection("Relay:VerifyGatewayAccess", False) = False Then Return ""

        'Verify we have gateway access
        Dim rInfo As AccountGatewayAccessGetResponse = objWL2KInterop.CheckGatewayAccess(strBaseCallsign, False)
        ' A missing response is treated as inconclusive rather than as a denial.
        If rInfo Is Nothing Then
            Return ""
        End If
        If rInfo.GatewayAccess = False Then
            Return "Your callsign " & strBaseCallsign & " is not authorized for Winlink gateway access."
        End If

        'Verify the password
        Dim apvcResult As WinlinkInterop.Enumerations.AccountValidationCodes
        apvcResult = objWL2KInterop.AccountPasswordValidate(strBaseCallsign, strPassword, "", "")
        ' Both a normal authenticated result and a temporary password count as valid. Every other
        ' code is reported as a wrong password.
        If apvcResult <> Enumerations.AccountValidationCodes.Authenticated And apvcResult <> Enumerations.AccountValidationCodes.TemporaryPassword Then
            Return "Your password is not correct."
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Delegates the US ham test for a callsign to the Winlink interop object.
    ''' </summary>
    Public Function IsUSham(ByVal strCallsign As String) As Boolean
        Return objWL2KInterop.IsUSHAMCallSign(strCallsign)
    End Function

    ''' <summary>
    ''' With no argument it tests strBaseCallsign. Option Compare Text makes the list comparison
    ''' case-insensitive.
    ''' </summary>
    Public Function IsWDTcallsign(Optional ByVal strCallsign As String = "") As Boolean
        If strCallsign = "" Then strCallsign = strBaseCallsign
        If strCallsign = "KX0AAA" Or strCallsign = "NNX0AA" Or
            strCallsign = "NNX0AB" Or strCallsign = "KX0AAB" Or
            strCallsign = "NNX0AC" Or strCallsign = "NNX0AD" Or
            strCallsign = "NCS000" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True for a fixed set of reserved names, matched case-insensitively under Option Compare
    ''' Text. Every other string returns False.
    ''' </summary>
    Public Function SystemCallsign(ByVal strCallsign As String) As Boolean
        If strCallsign = "INQUIRY" Or strCallsign = "QTH" Or strCallsign = "OPTIONS" Or
        strCallsign = "NEXUS" Or strCallsign = "SYSTEM" Or strCallsign = "SERVICE" Or
        strCallsign = "CHANNELS" Then Return True
        Return False
    End Function

    Public Function IsValidEmailIP(ByVal strIP As String) As Boolean
        ' The literal all-wildcard pattern short-circuits before the client address is parsed, so
        ' even a malformed address is accepted.
        If strSmtpIPRestriction = "*.*.*.*" Then Return True

        Dim straIP() As String = strIP.Split("."c)
        ' A client address that is not four dot-separated parts is rejected outright.
        If straIP.Count <> 4 Then Return False

        Dim straAllowedIP() As String = strSmtpIPRestriction.Split("."c)
        ' A restriction that does not split into four parts imposes no limit, and every four-part
        ' client address is accepted.
        If straAllowedIP.Count <> 4 Then Return True

        For intI As Integer = 0 To 3
            If straAllowedIP(intI).Trim <> "*" Then
                Dim intIP As Integer = Convert.ToInt32(straIP(intI).Trim)
                Dim intAllowedIP As Integer = Convert.ToInt32(straAllowedIP(intI).Trim)
                If intIP <> intAllowedIP Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds a LocalMessage, optionally with one attachment, records trace entries, logs it and
    ''' queues it through SaveNewMessage. The return value is warning text for the caller. It is ""
    ''' when there is no file, otherwise the attachment's size or a could-not-find-file note.
    ''' Attachment trouble never stops the message from being queued.
    ''' </summary>
    Public Function GenerateMessage(ByVal strRecipient As String, ByVal strSubject As String, ByVal strBody As String,
        Optional ByVal strSender As String = "", Optional ByVal strSource As String = "", Optional ByVal blnForceRouting As Boolean = False,
        Optional ByVal blnRadioOnly As Boolean = False, Optional ByVal blnAutoForward As Boolean = False,
        Optional ByVal strFileName As String = "") As String
        'Generate a locally generated message

        Dim strWarningText As String = ""

        'Populate a message
        Dim ThisMessage As New LocalMessage
        ThisMessage.AddAddress(strRecipient, False)
        ' The grid square is attached only when the station itself is the sender, not when a
        ' sender is given explicitly.
        If strSender <> "" Then
            ThisMessage.SetSender(strSender)
        Else
            ThisMessage.SetSender(strSiteCallsign)
            ThisMessage.SetGridsquare(strGridSquare)
        End If
        ' The " /auto/" suffix is added only when the message is both radio-only and
        ' auto-forwarded.
        If blnRadioOnly And blnAutoForward Then
            ThisMessage.SetSubject(strSubject & " /auto/")
        Else
            ThisMessage.SetSubject(strSubject)
        End If
        If strSource <> "" Then
            ThisMessage.SetSource(strSource)
        Else
            ThisMessage.SetSource("RMS_Relay")
        End If
        ThisMessage.SetRMSOriginator(strSiteCallsign)
        If blnRadioOnly Then ThisMessage.SetRoutingFlag(strHFOnlyFlag)
        ThisMessage.SetAutoForward(blnAutoForward)
        ' A new random message ID is created for every call, and the trace entries below are keyed
        ' on it.
        Dim strMID As String = GetNewRandomMid()
        ThisMessage.SetMessageID(strMID)
        ThisMessage.SetBody(strBody)

        If strFileName <> "" Then
            'Add in the file, if it is present
            If File.Exists(strFileName) Then
                Try
                    Dim strShortFileName As String = strFileName

                    'Shorten the file name if necessary
                    Dim intI As Integer = strFileName.LastIndexOf(CChar("\"))
                    ' Only the part after the last backslash becomes the attachment name. For
                    ' example, "C:\Temp\report.txt" becomes "report.txt". A backslash at index 0
                    ' leaves the name unchanged.
                    If intI > 0 Then
                        strShortFileName = strFileName.Substring(intI + 1)
                    End If
                    Dim objThisAttachment As New Attachment
                    objThisAttachment.Image = ReadFileBytes(strFileName)
                    objThisAttachment.FileName = strShortFileName
                    ' On success the warning text carries the raw byte count, so callers get size
                    ' information even when nothing failed.
                    strWarningText = "Uncompressed size of " & strShortFileName & " = " & objThisAttachment.Image.Length.ToString
                    ThisMessage.Attachments.Add(objThisAttachment)
                Catch
                    ' Any error while reading or attaching the file is reported the same way as a
                    ' missing file. The message is still queued without the attachment.
                    strWarningText = "Unable to find file for message: " & strFileName
                    RoutingLog("Unable to find file for message: " & strFileName, False)
                End Try
            Else
                strWarningText = "Unable to find file for message: " & strFileName
                RoutingLog("Unable to find file for message: " & strFileName, False)
            End If
        End If

        'Trace the message
        objMessageTrace.TraceEvent(ThisMessage.MessageId, "GenerateMessage",
                "Generate message: " & ThisMessage.MessageId &
                " (ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString & ")",
                       strSiteCallsign, strRecipient, "", "", "", 0, 0)
        objMessageTrace.TraceEvent(ThisMessage.MessageId, "QueueMessage",
                  "Post message " & strMID, ThisMessage.RMSOriginator, "", "", ThisMessage.Subject, strRecipient, 0, 0)
        RoutingLog("Queue internally generated message to " & strRecipient & ", Subject=" & strSubject &
                ", ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString, False)

        'Queue the message
        ThisMessage.SaveNewMessage(blnForceRouting, blnForceRouting, blnRadioOnly, False, False, False, False)

        Return strWarningText
    End Function

    ''' <summary>
    ''' When tracing is on, only the header and byte count are logged, never the payload. A Nothing
    ''' array logs as 0 bytes.
    ''' </summary>
    Public Sub IoTrace(ByVal strHeader As String, ByVal bytData As Byte())
        If blnDoIoTrace Then
            Dim intSize As Integer = 0
            If bytData IsNot Nothing Then intSize = bytData.Length
            QueueLogEntry("Logs\IoTrace_Relay", strHeader & ": [payload omitted; " & intSize.ToString & " bytes]")
        End If
    End Sub

    ''' <summary>
    ''' The header is prefixed only when it is non-empty, so an empty header logs the text alone.
    ''' </summary>
    Public Sub IoTrace(ByVal strHeader As String, ByVal strText As String)
        If blnDoIoTrace Then
            If strHeader <> "" Then strText = strHeader & ": " & strText
            QueueLogEntry("Logs\IoTrace_Relay", strText)
        End If
    End Sub

    ''' <summary>
    ''' Every routing entry goes to the queued Routing log regardless of blnAlwaysWrite.
    ''' </summary>
    Public Sub RoutingLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)
        QueueLogEntry("Logs\Routing", strText)
    End Sub

    Public Function ImapFixUsername(ByVal strUserName As String) As String
        If strUserName Is Nothing Then Return Nothing
        Dim intI As Integer = strUserName.IndexOf("@")        'Handle ham.winlink.org addresses
        If intI >= 0 Then
            strUserName = strUserName.Substring(0, intI)
        End If
        Return strUserName.ToUpper
    End Function

    ''' <summary>
    ''' Any case variant of INBOX is normalised to upper case. Other mailbox names are returned
    ''' unchanged.
    ''' </summary>
    Public Function ImapFixMailbox(ByVal strMailbox As String) As String
        If strMailbox Is Nothing Then Return Nothing
        If strMailbox.ToUpper = "INBOX" Then strMailbox = "INBOX"
        Return strMailbox
    End Function

    ''' <summary>
    ''' Warnings are written through ImapTrace, so they appear only when IMAP tracing is enabled.
    ''' </summary>
    Public Sub ImapWarn(ByVal strText As String)
        ImapTrace(strText)
    End Sub

    Public Sub ImapTrace(ByVal strText As String)
        If blnImapTrace Then EmailLog(strText, False)
    End Sub

    ''' <summary>
    ''' Email, routing, I/O and PO sync logs all feed QueueLogEntry with a different log name.
    ''' </summary>
    Public Sub EmailLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)
        QueueLogEntry("Logs\Email", strText)
    End Sub

    Public Sub PoSyncLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)
        QueueLogEntry("Logs\PoSync", strText)
    End Sub

    ''' <summary>
    ''' strFolder must end with a separator, because the path is built as folder &amp; name &amp; "
    ''' " &amp; date &amp; ".log". Returns "" when that file does not exist.
    ''' </summary>
    Public Function SpecificLogFile(ByVal strFolder As String, ByVal strFileName As String, ByVal strDate As String) As String
        'Return the log file name if todays log file exists as strSpecificLogFile. Otherwise we'll return ""
        Dim strThisFile As String = strFolder & strFileName & " " & strDate & ".log"
        SyncLock objLogLock
            If File.Exists(strThisFile) = False Then strThisFile = ""
        End SyncLock
        Return strThisFile
    End Function

    Public Function MostRecentLogFile(ByVal strFolder As String, ByVal strProgramName As String) As String
        Dim dttThisDate, dttBestDate As Date

        ' The initial best date only seeds the comparison. The strBestFile = "" test makes the
        ' first matching file win regardless of its date.
        dttBestDate = Now()
        dttBestDate = dttBestDate.AddDays(-999)
        Dim strThisFile As String
        Dim strBestFile As String = ""
        SyncLock objLogLock
            For Each strThisFile In Directory.GetFiles(strFolder)
                ' Directory.GetFiles returns full paths, so "\" plus the program name matches file
                ' names that start with that name. Contains is case-sensitive. Returns "" when no
                ' file matches.
                If strThisFile.Contains("\" & strProgramName) And strThisFile.EndsWith(".log") Then
                    dttThisDate = File.GetLastWriteTime(strThisFile)
                    If strBestFile = "" OrElse dttThisDate > dttBestDate Then
                        strBestFile = strThisFile
                        dttBestDate = dttThisDate
                    End If
                End If
            Next
        End SyncLock

        Return strBestFile
    End Function

    ''' <summary>
    ''' The log folder is relative to strExecutionDirectory. A file's age comes from the yyyyMMdd
    ''' stamp just before ".log", not from the file system. The outer Try means a folder-level error
    ''' silently ends the whole pass.
    ''' </summary>
    Public Sub ExpireOldLogFiles(ByVal strLogFolder As String)
        Try
            'Check log folder for expired log files
            Dim strFolder As String = strExecutionDirectory & strLogFolder
            If Directory.Exists(strFolder) Then        'Check log folder for expired files
                Dim strFile As String
                For Each strFile In Directory.GetFiles(strFolder)
                    Dim intI As Integer = strFile.LastIndexOf(".")
                    If strFile.EndsWith(".log") And intI > 0 Then
                        Dim strDate As String
                        ' The eight characters before the final dot must be the date stamp, as in
                        ' "Routing yyyyMMdd.log".
                        strDate = strFile.Substring(intI - 8, 8)
                        ' Names whose stamp does not parse are skipped by this empty Catch, and
                        ' scanning continues.
                        Try
                            Dim datThisDate As Date = Date.ParseExact(strDate, "yyyyMMdd",
                                                                  System.Globalization.CultureInfo.InvariantCulture)
                            ' A file is deleted only when its age is strictly greater than
                            ' intLogFileExpiration days. A zero setting deletes every log dated
                            ' before the current UTC moment.
                            If Date.UtcNow.Subtract(datThisDate).TotalDays > intLogFileExpiration Then File.Delete(strFile)
                        Catch ex As System.Exception
                        End Try
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ExpireOldLogFiles, age here comes from the file creation time. Any file type is
    ''' affected.
    ''' </summary>
    Public Sub ExpireOldFiles(ByVal strFolder As String, ByVal intExpirationDays As Integer)
        'Delete all files older than the expiration period
        Try
            Dim strCompleteFolder As String = strExecutionDirectory & strFolder
            If Directory.Exists(strCompleteFolder) Then
                Dim strFile As String
                For Each strFile In Directory.GetFiles(strCompleteFolder)
                    Dim dttDate As DateTime = File.GetCreationTime(strFile)
                    ' The comparison is >=, so intExpirationDays = 0 deletes every file in the
                    ' folder. Files still in use fail to delete and are skipped quietly.
                    If (DateTime.Now - dttDate).TotalDays >= intExpirationDays Then
                        Try
                            File.Delete(strFile)
                        Catch ex As System.Exception
                        End Try
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True when the TNC type text contains either substring anywhere in the string.
    ''' </summary>
    Public Function P4modem(ByVal strTNCtype As String) As Boolean
        If strTNCtype.Contains("7800") Or strTNCtype.Contains("7400") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Forces the hybrid-node settings into the globals, saves them to the INI file and flushes it.
    ''' It then pushes PACTOR levels and forwarding protocols to the server, makes Trimode use this
    ''' relay and schedules a propagation rebuild. INI writes must come before Flush, and Trimode
    ''' configuration runs after the hybrid flags are set.
    ''' </summary>
    Public Sub ConfigureAsHybridNode()
        'Enable routines that check for internet connectivity and queue packet files for transmission as appropriate 
        'Also disable various checks for busy PACTOR/180 in 1-minute node checks
        blnAutoNetworkEnable = False

        'Make sure we only handle FSKs of baud 600 or less
        If intMaxPactorLevel = 1 Then intMaxPactorLevel = 2

        ' US ham sites turn off busy detection, write the frequency files and re-register network
        ' parameters. The older "Updated US Ham" keys are replaced by the third-generation marker.
        If IsUSham(strSiteCallsign) Then
            blnPactorBusy = False
            'Write the allowed frequency file for US HAM
            File.WriteAllText(strDataDirectory & "AllowedFrequencies.txt", strUSHamDigitalBands)

            'Write the bands we'll use to transmit
            File.WriteAllText(strDataDirectory & "P3P4Frequencies.txt", strAutoTransmitBands)

            'Update the RMS parameters on the server to define this
            RegisterNetworkParameters()

            'Set flag so that we don't repeat this
            objINIFile.DeleteKey("Properties", "Updated US Ham")
            objINIFile.DeleteKey("Properties", "Updated US Ham 2")
            objINIFile.WriteBoolean("Properties", "Updated US Ham 3", True)
        Else
            ' Non-US sites are raised to level 4. Busy detection then depends on HamUser and
            ' blnAllowPactorBusy.
            intMaxPactorLevel = 4

            If HamUser() Then
                'Only check for busy if license class = CLUB or AMATEUR EXTRA
                If blnAllowPactorBusy = False Then
                    blnPactorBusy = False           'Do not check for busy channel
                End If
            Else
                blnPactorBusy = True
            End If
        End If

        ' A US site in Normal mode becomes RadioOnlyIfNoInternet. Any other site, including a US
        ' site in PostOffice mode, becomes HoldForInternet unless it is already
        ' RadioOnlyIfNoInternet.
        If IsUSham(strSiteCallsign) And enmOperatingMode = OperatingMode.Normal Then
            enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet
        Else
            'If D1/P2 hybrid node is using Trimode, let's set to Hold for Internet instead of the default of Radio only
            'If someone really wants Radio only, let them choose. Otherwise it just gets contradictory!
            If enmOperatingMode <> OperatingMode.RadioOnlyIfNoInternet Then
                enmOperatingMode = OperatingMode.HoldForInternet
            End If
        End If

        enmHFForwardMode = HFForwardMode.RadioNetwork       'All sites are on the network radio backbone, not just P2/D1
        blnAutoNetworkEnable = True                         'Automatically control network 
        blnAutoNetFileGen = True                            'Automatically generate network files
        blnEnableForwardToCMS = True    'Enable CMS forward
        blnAutoForwardToCMS = True      'Do forward to CMS automatically
        blnAutoCheckBusy = True         'Automatically check for busy
        blnAllowAutoForward = True      'Allow automatic forwarding
        blnUpdateNotify = False         'Do not check for updates

        blnTrimodeAutoControl = True    'Trimode control is automatic
        'Update the ini file
        objINIFile.WriteInteger("Properties", "HF Forwarding Mode", enmHFForwardMode)
        objINIFile.WriteInteger("Properties", "OperatingMode", enmOperatingMode)
        objINIFile.WriteBoolean("Properties", "Automatic Operation", blnAutoNetworkEnable)
        objINIFile.WriteBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)
        objINIFile.WriteBoolean("Properties", "Enable forward to CMS", blnEnableForwardToCMS)
        objINIFile.WriteBoolean("Properties", "Automatic Busy Check", blnAutoCheckBusy)
        objINIFile.WriteBoolean("Properties", "Trimode automatic control", blnTrimodeAutoControl)
        objINIFile.WriteBoolean("Properties", "Auto forward to a CMS", blnAutoForwardToCMS)
        objINIFile.WriteBoolean("Properties", "Update Notify", blnUpdateNotify)
        ' Marks the hybrid configuration as done in the INI file.
        objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", True)  'Flag to avoid repeating this process every time

        objINIFile.WriteBoolean("Properties", "Pactor Busy Detection", blnPactorBusy)
        objINIFile.WriteInteger("Properties", "Maximum Pactor Level", intMaxPactorLevel)
        objINIFile.WriteInteger("Properties", "Minimum Pactor Level", intMinPactorLevel)

        'We will allow use of both if both are configured properly in Trimode
        'Controlling use and non-use from here turned out to be a real mess
        objINIFile.WriteBoolean("Properties", "Forward via Pactor", blnForwardViaPactor)
        objINIFile.WriteBoolean("Properties", "Forward via Vara", blnForwardViaVara)

        ' Nothing written above persists until this flush.
        objINIFile.Flush()

        'Update the PACTOR levels on the server
        Dim strParameters As String = intMinPactorLevel.ToString & ";" & intMaxPactorLevel.ToString
        objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "PactorLevels", strParameters)

        'Pass in the correct protocols to use for forwarding messages
        Dim strFwdProt As String = ""
        If blnForwardViaPactor Then strFwdProt &= "P"
        If blnForwardViaVara Then strFwdProt &= "V"
        objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "ForwardingProtocols", strFwdProt)

        ' Passing True lets ConfigureTrimodeForRMSRelay restart Trimode if it had to stop it to
        ' change the relay flag.
        ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)

        blnPostVersionRecord = True                     'Update version number on server
        blnSetOperatingMode = True
        RoutingLog("Configured station to operate as a hybrid network node", False)
        SchedulePropagationUpdate(intPropagationBuildDelaySeconds)
    End Sub

    ''' <summary>
    ''' Requires both the INI file and the executable in strTrimodeFolder. Having the INI file alone
    ''' returns False.
    ''' </summary>
    Public Function IsTrimodeAvailable() As Boolean
        If OpenTrimodeIniFile(strTrimodeFolder, True) Is Nothing Then Return False
        If File.Exists(strTrimodeFolder & "RMS Trimode.exe") = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Tries up to five times, one second apart, to open Trimode's INI file. It syncs the enabled
    ''' flags and clears the matching forward-via flag for each disabled TNC. Returns True if either
    ''' TNC is enabled. If the file is found with neither enabled, it stops retrying and returns
    ''' False.
    ''' </summary>
    Public Function IsForwardingProtocolAvailable() As Boolean
        'See if Trimode is available and if we have Pactor or Vara TNCs properly set up there
        Dim blnFound As Boolean = False
        Dim objTrimodeFile As INIFile
        For intI As Integer = 0 To 4
            objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder, True)
            If objTrimodeFile IsNot Nothing Then
                blnFound = True
                blnPactorEnabled = objTrimodeFile.GetBoolean("Pactor TNC", "Enabled", False)
                ' A disabled PACTOR TNC clears blnForwardViaPactor, so ConfigureAsHybridNode will
                ' not save or send it.
                If blnPactorEnabled = False Then blnForwardViaPactor = False
                blnVaraEnabled = objTrimodeFile.GetBoolean("Vara TNC", "Enabled", False)
                If blnVaraEnabled = False Then blnForwardViaVara = False
                If blnPactorEnabled Or blnVaraEnabled Then
                    Return True
                Else
                    objTrimodeFile = Nothing
                    Exit For
                End If
            End If
            ' Reached only when the file was not found. Successful reads return or exit the loop
            ' before this wait, so the worst case is about five seconds.
            Thread.Sleep(1000)                  'Give it time in case it is being written!
        Next
        If blnFound = False Then
            'We couldn't find it
            RoutingLog("Unable to open Trimode.ini file: " & strTrimodeFolder & "RMS Trimode.ini", False)
            Return False                          'Make sure we disable forwarding on lack of Trimode
        End If
        Return blnPactorEnabled
    End Function

    ''' <summary>
    ''' Clears all RMS-selection state after a service-code change: both selected-RMS forwarding
    ''' flags, the excluded list, the blocked-RMS file and the RMS-to-CMS list. It then
    ''' re-registers, rebuilds routing and forces a new RMS-to-CMS check. File deletions ignore
    ''' errors, and the INI changes persist only at the final Flush.
    ''' </summary>
    Public Sub ServiceCodeChanged()
        'Update the blocked RMS and forwarding RMS stuff if the user switched service codes
        blnRoForwardToSelectedRMS = False
        objINIFile.WriteBoolean("Properties", "Radio-only Forward to selected RMS", blnRoForwardToSelectedRMS)
        SetExcludedRMS("")
        Try
            File.Delete(strDataDirectory & "BlockedRMS.txt")                  'Remove the blocked RMS list
        Catch
        End Try

        'Turn off forwarding if turned on
        blnForwardToSelectedRMS = False
        objINIFile.WriteBoolean("Properties", "Forward to selected RMS", blnForwardToSelectedRMS)

        lstRMStoCMS = New List(Of String)
        Try
            File.Delete(strDataDirectory & "SelectedRMStoCMS.dat")
        Catch
        End Try

        'Update the telnet capabilities file and routing information
        RegisterNetworkParameters()
        SetUpRoutingInformation()
        ForceRMStoCMSCheck()

        objINIFile.Flush()
    End Sub

    ''' <summary>
    ''' Stops and restarts Trimode only when its "Use RMS Relay" flag has to be set. It then checks
    ''' that Trimode's configured relay host matches strIncomingConnectionIP.
    ''' </summary>
    Public Sub ConfigureTrimodeForRMSRelay(ByVal strTrimodeFolder As String, Optional ByVal blnRestartTrimode As Boolean = True)
        'Tell Trimode that we're using RMS Relay to manage the Internet connection
        If enmOperatingMode = OperatingMode.PostOffice Then Return
        ' Opened read-only first, so a correctly configured Trimode is never stopped.
        Dim objTrimodeFile As INIFile = OpenTrimodeIniFile(strTrimodeFolder, True)
        If objTrimodeFile Is Nothing Then Return                    'Can't access Trimode

        'Make sure Trimode is set to use RMS Relay, stopping Trimode to change the setting if it is not
        If objTrimodeFile.GetBoolean("Site Properties", "Use RMS Relay", False) = False Then
            ' Trimode is stopped before the edit, so it cannot overwrite the INI file while it is
            ' being changed. The one-second wait gives it time to exit.
            objTrimodeFile = Nothing
            StopTrimode("Configure for RMS Relay", False)
            Thread.Sleep(1000)
            ' Reopened for writing. Load(True) re-reads the contents written by the stopped
            ' Trimode before the flag is set.
            objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder, False)
            objTrimodeFile.Load(True)                       'Make sure we've got the current contents
            objTrimodeFile.WriteBoolean("Site Properties", "Use RMS Relay", True)
            objTrimodeFile.Flush()
            RoutingLog("Set flag in RMS Trimode.ini file to tell it to use RMS Relay", False)
            ' Restarts only when automatic control is enabled and the caller allowed it. Otherwise
            ' Trimode is left stopped.
            If blnTrimodeAutoControl And blnRestartTrimode Then StartTrimode()
        End If

        'Check that the IP address of RMS Relay listed in Trimode matches the one we listen on
        Dim strTrimodeRelayHost As String
        ' A missing key reads as "". CompareIP then decides whether that matches the listen
        ' address.
        strTrimodeRelayHost = objTrimodeFile.GetString("Site Properties", "RMS Relay Host", "")     'Get what's there
        ' A mismatch is only logged and reported. The Trimode INI file is not changed.
        If CompareIP(strTrimodeRelayHost, strIncomingConnectionIP) = False Then
            RoutingLog("Trimode is trying to connect to RMS Relay at IP " & strIncomingConnectionIP &
                       " but Relay is listening on " & strTrimodeRelayHost, False)
            Exception("Trimode is trying to connect to RMS Relay at IP " & strIncomingConnectionIP &
                       " but Relay is listening on " & strTrimodeRelayHost, False)
        End If

        objTrimodeFile = Nothing
    End Sub

    ''' <summary>
    ''' Scans channel keys "Mode 1" to "Mode 8". A missing key reads as 0 and never matches. For
    ''' example, flags 5 with mask 1 and mode flag 4 return True, because both bit tests are
    ''' non-zero.
    ''' </summary>
    Private Function CheckTrimodeChannelMode(ByVal objTrimodeFile As INIFile, ByVal intModeFlag As Integer) As Boolean
        'See if any of the Trimode's channels that we can use the Pactor for handles the specified mode flag
        'Return TRUE if such a channel was found
        For intI As Integer = 1 To 8
            Dim intThisModeFlags As Integer
            intThisModeFlags = objTrimodeFile.GetInteger("Channels", "Mode " & intI.ToString, 0)
            If (intThisModeFlags And ChanMode_BitFlags) <> 0 AndAlso (intThisModeFlags And intModeFlag) <> 0 Then
                'This channel can be used with the Pactor TNC and with this mode
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is absent, and callers use that as "Trimode not installed".
    ''' Files are opened writable unless blnReadOnly is True.
    ''' </summary>
    Public Function OpenTrimodeIniFile(ByVal strTrimodeFolder As String, Optional ByVal blnReadOnly As Boolean = False) As INIFile
        Dim strFile As String = strTrimodeFolder & "RMS Trimode.ini"
        If File.Exists(strFile) = False Then Return Nothing
        Return New INIFile(strFile, True, blnReadOnly)
    End Function

    ''' <summary>
    ''' On success the process ID is kept and the UTC start time is recorded, then it waits two more
    ''' seconds. The start time is reset even when StartProgram found an already-running Trimode.
    ''' </summary>
    Public Function StartTrimode() As Boolean
        intTrimodeProcessID = StartProgram(strTrimodeFolder & "RMS Trimode.exe", blnTrimodeMinimize)
        If intTrimodeProcessID <> -1 Then
            dttTrimodeStartTime = DateTime.UtcNow
            Thread.Sleep(2000)           'Wait for it to start up
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the running process ID if the program is already running, otherwise launches it and
    ''' returns Shell's result. Any launch error is swallowed, so intI stays -1 from
    ''' IsProgramRunning and the start is logged as failed.
    ''' </summary>
    Private Function StartProgram(ByVal strProgramName As String, ByVal blnMinimize As Boolean) As Integer
        Dim intI As Integer

        RoutingLog("Starting " & strProgramName, False)
        intI = IsProgramRunning(strProgramName)
        If intI <> -1 Then Return intI          'Process is already running!

        Try
            ' The path is quoted so folders containing spaces survive. "nosplash" is always passed
            ' as an argument.
            Dim strCommand As String = """" & strProgramName & """" & " nosplash"
            If blnMinimize Then
                ' With Wait True, Shell returns 0 if the program exits within 1000 ms, and the
                ' process ID otherwise. Either result is treated as success.
                intI = Shell(strCommand, AppWinStyle.MinimizedFocus, True, 1000)
            Else
                intI = Shell(strCommand, AppWinStyle.NormalFocus, True, 1000)
            End If
        Catch
        End Try

        If intI <> -1 Then
            RoutingLog("Successfully started " & strProgramName, False)
            ' A fresh launch waits five seconds here. An already-running program returns earlier
            ' without waiting.
            Thread.Sleep(5000)                           'Give it time to start
        Else
            RoutingLog("Failed to start " & strProgramName, False)
        End If

        Return intI
    End Function

    Public Function IsTrimodeRunning() As Boolean
        Dim intI As Integer

        'Check if it is running
        intI = IsProgramRunning(strTrimodeFolder & "RMS Trimode.exe")
        If intI = -1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns the process ID of another process whose upper-cased name, without path or extension,
    ''' matches the file. That process must run either from exactly this path or from any folder
    ''' containing "\BIN\". This process is always excluded.
    ''' </summary>
    Private Function IsProgramRunning(ByVal strProgramFile As String) As Integer
        Dim intStage As Integer = 0
        Dim objProcess As System.Diagnostics.Process
        Dim intI As Integer

        'Return the process ID if the program is running.
        'Otherwise return -1

        'Get program name minus path and extension
        intI = strProgramFile.LastIndexOf(CChar("\"))
        ' A path without a backslash after its first character is treated as not running.
        If intI <= 0 Then
            'Modest sanity check
            Return -1
        End If
        ' For example, "X:\Folder\RMS Trimode.exe" becomes "RMS TRIMODE" after the extension is
        ' removed below.
        Dim strProgramName As String = strProgramFile.Substring(intI + 1).ToUpper

        intI = strProgramName.IndexOf(CChar("."))
        If intI > 0 Then
            strProgramName = strProgramName.Substring(0, intI)
        End If

        'Get the current process so that we can exclude it
        Dim CurrentProc As Process
        CurrentProc = Process.GetCurrentProcess
        Dim intThisProcessID As Integer = CurrentProc.Id

        'Now iterate through all processes looking for ours.
        Dim processlist As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()

        Try
            ' intStage records how far the scan got (1 loop start, 2 name test, 3 module path),
            ' for the error report in the Catch.
            intStage = 1
            For Each objProcess In processlist

                intStage = 2
                If objProcess.ProcessName.ToUpper = strProgramName And objProcess.Id <> intThisProcessID Then
                    'Match on the name, exclude this process
                    intStage = 3
                    Dim blnRunningInBinDirectory As Boolean
                    ' Reading MainModule can throw for processes this program cannot inspect. That
                    ' ends the whole scan through the Catch and returns -1.
                    blnRunningInBinDirectory = objProcess.MainModule.FileVersionInfo.FileName.ToUpper.Contains("\BIN\")
                    If objProcess.MainModule.FileVersionInfo.FileName.ToUpper = strProgramFile.ToUpper Or
                    blnRunningInBinDirectory Then
                        'We found it, return the ID
                        Return objProcess.Id
                    End If
                End If
            Next
        Catch
            Exception("[IsProgramRunning] " & intStage.ToString & " Checking if program is running " & strProgramFile & " - " & Err.Description, False)
        End Try
        Return -1              'Process is not running
    End Function

    ''' <summary>
    ''' Trimode is stopped through StopProgram, and the stored process ID is then marked as -1.
    ''' </summary>
    Public Function KillTrimode() As Boolean
        RoutingLog("Killing Trimode", False)
        StopProgram(strTrimodeFolder & "RMS Trimode.exe")
        intTrimodeProcessID = -1            'Tell Relay Trimode is gone
    End Function
End Module
