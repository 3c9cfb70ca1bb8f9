' Manages a dialog of saved HF channels, each a named pairing of a remote callsign and a center
' frequency in hertz, stored in the shared INI file. Channel names live in a pipe-terminated list
' under Properties/Channel Names, such as "Home|Field|", and each name has its own INI section;
' add, delete and update all rewrite that list and rebuild the name combo from it. SetRMSList
' fills the callsign choices from RMS Channels.dat and keeps the entries in arySelectedMBOs, which
' the callsign handler later searches for frequency lists. Option Compare Text makes = and <>
' string tests case-insensitive, but the IndexOf lookups remain case-sensitive.
Option Compare Text

Imports RMS_Relay.Globals
Imports WinlinkInterop

Public Class HFChannels
   Private stcChannel As Channel
   ''' <summary>
   ''' Entries in the form "CALLSIGN:freq,freq" from the last SetRMSList run that found entries; it
   ''' stays Nothing until such a run.
   ''' </summary>
   Private arySelectedMBOs() As String
   Private Sub HFChannels_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Dim arySplitter() As String
      Dim strChannel As String

      ' The RMS list loads first so the saved channel shown below can override the default
      ' callsign and frequency that SetRMSList writes.
      SetRMSList()

      strChannelNames = objINIFile.GetString("Properties", "Channel Names", "")
      arySplitter = strChannelNames.Split("|")
      cmbChannelName.Sorted = True
      For Each txt As String In arySplitter
         If txt <> "" Then
            cmbChannelName.Items.add(txt)
         End If
      Next

      strChannel = objINIFile.GetString("Properties", "Last Pactor Channel", "")
      If strChannel <> "" Then
         ' Setting the text fires cmbChannelName_TextChanged, which already sets the buttons and
         ' loads the channel when the name is in the list.
         cmbChannelName.Text = strChannel
         cmbCallsigns.Text = objINIFile.GetString(strChannel, "Remote Callsign", "")
         cmbCenterFrequencies.Text = HzToKHz(objINIFile.GetInteger(strChannel, "Center Frequency", 0))

         If cmbCallsigns.Text <> "" Then
            btnDelete.Enabled = True
            btnUpdate.Enabled = True
         Else
            ' A remembered channel with no stored callsign is treated as missing, so the form
            ' opens blank with every action button off.
            cmbChannelName.Text = ""
            btnAdd.Enabled = False
            btnDelete.Enabled = False
            btnUpdate.Enabled = False
         End If

      End If
      ' Disables the channel list download only when neither the internet nor the SQL database can
      ' supply it.
      If InternetAvailable(20) = False And UseSQLdatabase() = False Then
         btnUpdateChannelList.Enabled = False
      End If
   End Sub

   Private Sub AddChannel()
      Dim intFrequency As Integer
      Dim stcNewChannel As Channel

      cmbChannelName.Text = cmbChannelName.Text.Trim
      ' The pipe is the list delimiter, so it is stripped from the name before it is saved or
      ' searched for.
      cmbChannelName.Text = cmbChannelName.Text.Replace("|", "")
      ' This search looks for the raw text anywhere in the list string, with no delimiters around
      ' it.
      If strChannelNames.IndexOf(cmbChannelName.Text) <> -1 Then
         MsgBox(cmbChannelName.Text & " is in use...", MsgBoxStyle.Information)
         cmbChannelName.Focus()
         Exit Sub
      End If

      ' Text such as "7102.5" becomes 7102500 Hz; the bounds 1800000 and 54000000 themselves are
      ' accepted.
      intFrequency = KHzToHz(StripMode(cmbCenterFrequencies.Text.Trim))
      If intFrequency < 1800000 Or intFrequency > 54000000 Then
         MsgBox("Center frequency must be greater than 1800.0 and less than 54000.0", MsgBoxStyle.Critical)
         cmbCenterFrequencies.Focus()
         Exit Sub
      End If

      With stcNewChannel
         .Name = cmbChannelName.Text
         .Callsign = cmbCallsigns.Text.Trim.ToUpper
         .Hertz = intFrequency

         objINIFile.WriteString(.Name, "Channel Name", .Name)
         objINIFile.WriteString(.Name, "Remote Callsign", .Callsign)
         objINIFile.WriteInteger(.Name, "Center Frequency", .Hertz)

         ' Every name, including the last, is followed by a pipe, and the lookups that wrap the
         ' name in delimiters rely on this.
         strChannelNames &= .Name & "|"
         objINIFile.WriteString("Properties", "Channel Names", strChannelNames)

         Dim arySplitter() As String = strChannelNames.Split("|")

         cmbChannelName.Items.Clear()
         For Each strListItem As String In arySplitter
            If strListItem <> "" Then
               cmbChannelName.Items.add(strListItem)
            End If
         Next
      End With

      btnAdd.Enabled = False
      btnDelete.Enabled = True
      btnUpdate.Enabled = True
   End Sub

   Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
      AddChannel()
   End Sub

   Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
      ' The current text is saved even if it names no stored channel; on the next load such a name
      ' is cleared unless its section has a callsign.
      objINIFile.WriteString("Properties", "Last Pactor Channel", cmbChannelName.Text)
      Me.Close()
   End Sub

   Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
      DeleteChannel()

      cmbChannelName.Text = ""
      cmbCallsigns.Text = ""
      cmbCenterFrequencies.Items.Clear()
      cmbCenterFrequencies.Text = "0.0"
      ' The name was just cleared, so an empty last channel is stored and the next load starts
      ' blank.
      objINIFile.WriteString("Properties", "Last Pactor Channel", cmbChannelName.Text)

      btnAdd.Enabled = False
      btnDelete.Enabled = False
      btnUpdate.Enabled = False
   End Sub

   Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
      Dim intFrequency As Integer = KHzToHz(StripMode(cmbCenterFrequencies.Text.Trim))
      If intFrequency < 1800000 Or intFrequency > 54000000 Then
         MsgBox("Center frequency must be greater than 1800.0 and less than 54000.0", MsgBoxStyle.Critical)
         cmbCenterFrequencies.Focus()
         Exit Sub
      End If
      ' Removes the current name's exact entry before searching, so a channel can be saved under
      ' its own name. For example, "Home|Field|" with Field becomes "|Home|Field|", then "|Home|",
      ' then "Home|", and "Field" is not found.
      If ("|" & strChannelNames).Replace("|" & cmbChannelName.Text & "|", "|").Substring(1).IndexOf(cmbChannelName.Text.Trim.Replace("|", "")) <> -1 Then
         MsgBox(cmbChannelName.Text.Trim.Replace("|", "") & " is in use...", MsgBoxStyle.Information)
         cmbChannelName.Focus()
         Exit Sub
      End If
      ' Deleting first takes the old section and list entry out, so AddChannel's duplicate check
      ' does not reject the same name.
      DeleteChannel()
      AddChannel()
   End Sub

   Private Sub cmbCallsigns_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCallsigns.SelectedIndexChanged
      Dim strSplitter() As String
      Dim arySplitter() As String
      Dim strFreq As String

      For intIndex As Integer = 0 To arySelectedMBOs.Length - 1
         strSplitter = arySelectedMBOs(intIndex).Split(":")
         ' A case-insensitive match under Option Compare Text. The frequencies of the first
         ' matching entry replace the list and the handler returns, so the callsign below is
         ' stored only when no entry matched.
         If strSplitter(0) = cmbCallsigns.Text Then
            arySplitter = strSplitter(1).Split(",")
            If arySplitter.Length < 1 Then
               Exit Sub
            End If

            cmbCenterFrequencies.Items.Clear()
            cmbCenterFrequencies.Text = ""
            For intIndex2 As Integer = 0 To arySplitter.Length - 1
               strFreq = arySplitter(intIndex2)
               cmbCenterFrequencies.Items.Add(FormatFrequency(strFreq))
            Next

            Exit Sub
         End If
      Next intIndex
      stcSelectedChannel.Callsign = cmbCallsigns.Text
   End Sub

   Private Sub cmbChannelName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbChannelName.TextChanged
      ' The leading pipe lets the first entry match too. For example, "Field" is found in
      ' "|Home|Field|" as "|Field|", while "Fie" is not.
      If ("|" & strChannelNames).IndexOf("|" & cmbChannelName.Text & "|") <> -1 Then
         btnAdd.Enabled = False
         btnDelete.Enabled = True
         btnUpdate.Enabled = True
         SetCurrentChannel()
      Else
         ' A name that is not yet stored can be added only once it has at least four characters.
         btnAdd.Enabled = cmbChannelName.Text.Length >= 4
         btnDelete.Enabled = False
         btnUpdate.Enabled = False
      End If
   End Sub

   Private Sub SetCurrentChannel()
      If ("|" & strChannelNames).IndexOf("|" & cmbChannelName.Text & "|") <> -1 Then
         cmbCallsigns.Text = objINIFile.GetString(cmbChannelName.Text, "Remote Callsign", "")
         ' The frequency is read from the section named by StripMode of the channel name, while
         ' the callsign comes from the unmodified name.
         cmbCenterFrequencies.Text = HzToKHz(objINIFile.GetInteger(StripMode(cmbChannelName.Text), "Center Frequency", 0))
      End If
   End Sub

   Private Sub DeleteChannel()
      Dim ArySplitter() As String

      objINIFile.DeleteSection(cmbChannelName.Text)
      ' Removes exactly one delimited occurrence, as traced in btnUpdate_Click, and leaves the
      ' list pipe-terminated.
      strChannelNames = ("|" & strChannelNames).Replace("|" & cmbChannelName.Text & "|", "|").Substring(1)
      objINIFile.WriteString("Properties", "Channel Names", strChannelNames)

      ArySplitter = strChannelNames.Split("|")
      cmbChannelName.Items.Clear()
      For Each txt As String In ArySplitter
         If txt <> "" Then
            cmbChannelName.Items.add(txt)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Parses a text listing, ignoring everything up to the first line that contains the dashed
   ''' separator. After it, each block of lines separated by blank lines yields "CALL,freq,freq". A
   ''' block is kept only if at least one frequency survives, and a final block with no blank line
   ''' after it is dropped.
   ''' </summary>
   Function GetMBOList(ByVal strFilename As String) As String()
      Dim arySplitter() As String
      Dim blnStartParsing As Boolean
      Dim strCallsign As String
      Dim strResult As String
      Dim strFrequency As String
      Dim aryFrequencies() As String
      Dim aryMBOlist(-1) As String
      Dim blnStartFrequency As Boolean

      If System.IO.File.Exists(strFilename) = False Then
         Return aryMBOlist
      End If

      Try
         ' Line feeds are removed and the text is split on carriage returns, so CRLF files give
         ' one entry per line.
         arySplitter = ReadFileText(strFilename).Replace(ControlChars.Lf, "").Split(ControlChars.Cr)
         strCallsign = ""
         strFrequency = ""

         For Each strEntry As String In arySplitter
            If blnStartParsing = True Then
               If strEntry.Trim = "" And strCallsign <> "" Then
                  If strFrequency <> "" Then
                     ReDim Preserve aryMBOlist(aryMBOlist.Length)
                     strResult = strCallsign & "," & strFrequency
                     If strResult.EndsWith(",") = True Then strResult = strResult.Substring(0, strResult.Length - 1)
                     aryMBOlist(aryMBOlist.Length - 1) = strResult
                  End If

                  blnStartFrequency = False
                  strCallsign = ""
               ElseIf blnStartFrequency = True And strEntry.Trim.Length > 2 Then
                  ' Trimmed lines that begin with one of P, E, H, T, A or S followed by a space
                  ' are skipped as non-frequency lines.
                  If "P E H T A S ".IndexOf(strEntry.Trim.Substring(0, 2)) = -1 Then
                     aryFrequencies = strEntry.Split(" ")
                     For Each strFreq As String In aryFrequencies
                        ' Only tokens marked with "#" count here, and they are kept as written,
                        ' with the mark. Their value must lie strictly between 1801500 and
                        ' 54998500 Hz.
                        If strFreq.IndexOf("#") <> -1 AndAlso IsNumeric(strFreq.Replace("#", "")) = True Then
                           Dim intFrequency As Integer = KHzToHz(strFreq.Replace("#", ""))
                           If intFrequency > 1801500 And intFrequency < 54998500 Then
                              strFrequency = strFrequency & strFreq.Trim & ","
                           End If
                        End If
                     Next
                  End If
               ElseIf blnStartFrequency = False And strEntry.Trim <> "" Then
                  ' Callsign rules: text before the first comma, cut at the first ".", then only
                  ' what follows a "/". For example, "XX/W1AW.x, text" gives "W1AW".
                  strCallsign = strEntry.Split(",")(0).Trim
                  If strCallsign.IndexOf(".") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(".")).Trim
                  If strCallsign.IndexOf("/") <> -1 Then strCallsign = strCallsign.Substring(1 + strCallsign.IndexOf("/")).Trim
                  blnStartFrequency = True
                  strFrequency = ""
               End If
            Else
               ' Once the separator is seen, this branch never runs again, so the rest of the file
               ' is parsed.
               blnStartParsing = (strEntry.IndexOf("------------------------") <> -1)
            End If
         Next
      Catch
      End Try

      Return aryMBOlist
   End Function

   Private Function SetRMSList() As Boolean
      Dim aryMBOlist() As String

      aryMBOlist = New String() {}
      ' With no data file, the combos are left unchanged and False is returned. The warning
      ' appears only when an update is possible and RadioNetwork() is False.
      If System.IO.File.Exists(strDataDirectory & "RMS Channels.dat") = True Then
         aryMBOlist = Channels.ParseChannelList(strDataDirectory & "RMS Channels.dat")
      Else
         If (InternetAvailable(20) = True Or UseSQLdatabase() = True) And RadioNetwork() = False Then
            MsgBox("No RMS Channels.dat file found." & vbCrLf & "You should update the channel list.")
         End If
         Return False
      End If

      If aryMBOlist.Length > 0 Then
         arySelectedMBOs = aryMBOlist

         Dim intIndex As Integer
         Dim strFreqList As String
         Dim strFreq As String
         Dim strCallsign As String

         cmbCallsigns.Items.Clear()

         For Each strEntry As String In aryMBOlist
            ' Each entry is split at its first colon, and only the callsign part is listed here;
            ' the frequencies are read later from arySelectedMBOs.
            intIndex = strEntry.IndexOf(":")
            strFreqList = strEntry.Substring(intIndex + 1)
            strCallsign = strEntry.Substring(0, intIndex)
            cmbCallsigns.Items.Add(strCallsign)
         Next

         cmbCallsigns.Text = stcSelectedChannel.Callsign
         ' Hertz are shown as kHz with one decimal, and a decimal comma becomes a period. For
         ' example, 7102500 becomes "7102.5".
         strFreq = Format(stcSelectedChannel.Hertz / 1000, "0.0")
         cmbCenterFrequencies.Text = strFreq.Replace(",", ".")
      Else
         cmbCallsigns.Items.Clear()
         cmbCallsigns.Text = stcSelectedChannel.Callsign

         cmbCenterFrequencies.Items.Clear()
         cmbCenterFrequencies.Text = Format(stcSelectedChannel.Hertz / 1000, "0.0").Replace(",", ".")
      End If

      ' Replaces the defaults above with the stored callsign and frequency when the name box holds
      ' a saved channel.
      SetCurrentChannel()
      Return True
   End Function

   ''' <summary>
   ''' Works like GetMBOList, but it reads lines with File.ReadAllLines and accepts numeric tokens
   ''' with or without "#". The range also differs: strictly between 1800000 and 54000000 Hz.
   ''' </summary>
   Function ParsePMBOList(ByVal strFilename As String) As String()
      Dim arySplitter() As String
      Dim blnStartParsing As Boolean
      Dim strCallsign As String
      Dim strResult As String
      Dim strFrequency As String
      Dim aryFrequencies() As String
      Dim aryMBOlist(-1) As String
      Dim blnStartFrequency As Boolean

      If System.IO.File.Exists(strFilename) = False Then
         Return aryMBOlist
      End If

      Try
         arySplitter = System.IO.File.ReadAllLines(strFilename)
         strCallsign = ""
         strFrequency = ""

         For Each strEntry As String In arySplitter
            If blnStartParsing = True Then
               If strEntry.Trim = "" And strCallsign <> "" Then
                  If strFrequency <> "" Then
                     ReDim Preserve aryMBOlist(aryMBOlist.Length)
                     strResult = strCallsign & "," & strFrequency
                     If strResult.EndsWith(",") = True Then strResult = strResult.Substring(0, strResult.Length - 1)
                     aryMBOlist(aryMBOlist.Length - 1) = strResult
                  End If

                  blnStartFrequency = False
                  strCallsign = ""
               ElseIf blnStartFrequency = True And strEntry.Trim.Length > 2 Then
                  If "P E H T A S ".IndexOf(strEntry.Trim.Substring(0, 2)) = -1 Then
                     aryFrequencies = strEntry.Split(" ")
                     For Each strFreq As String In aryFrequencies
                        If IsNumeric(strFreq.Replace("#", "")) = True Then
                           Dim intFrequency As Integer = KHzToHz(strFreq.Replace("#", ""))
                           If intFrequency > 1800000 And intFrequency < 54000000 Then
                              strFrequency = strFrequency & strFreq.Trim & ","
                           End If
                        End If
                     Next
                  End If
               ElseIf blnStartFrequency = False And strEntry.Trim <> "" Then
                  strCallsign = strEntry.Split(",")(0).Trim
                  If strCallsign.IndexOf(".") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(".")).Trim
                  If strCallsign.IndexOf("/") <> -1 Then strCallsign = strCallsign.Substring(1 + strCallsign.IndexOf("/")).Trim
                  blnStartFrequency = True
                  strFrequency = ""
               End If
            Else
               blnStartParsing = (strEntry.IndexOf("------------------------") <> -1)
            End If
         Next
      Catch
         Return aryMBOlist
      End Try

      Return aryMBOlist
   End Function

   Private Sub btnUpdateChannelList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateChannelList.Click
      btnUpdateChannelList.Enabled = False
      Me.Cursor = Cursors.WaitCursor
      ' An empty result means success; any other text is shown to the user as it is.
      Dim strResult As String = Channels.GetChannelRecords(False, strServiceCodes)

      Me.Cursor = Cursors.Default
      btnUpdateChannelList.Enabled = True
      If strResult = "" Then
         MsgBox("The channel update completed successfully")
      Else
         MsgBox(strResult)
      End If
      ' Reloads the callsign list from the data file the update may have rewritten, even when the
      ' update reported a problem.
      SetRMSList()
   End Sub

   Private Sub cmbChannelName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbChannelName.SelectedIndexChanged
      SetCurrentChannel()
   End Sub
End Class
