''' <summary>
''' The HF channel list used by the HFChannels form. GetChannelRecords downloads the gateway channel
''' records into Data\RMS Channels.dat, one record a line as
''' callsign|gridsquare|frequency (Hz)|mode|hours|service code; ParseChannelList turns that file into
''' one "callsign:kHz,kHz,..." entry per station.
''' </summary>
Public Class Channels

    Private Const strChannelFile As String = "RMS Channels.dat"

    ''' <summary>
    ''' Entries are sorted by callsign, and each station's frequencies keep file order without
    ''' repeats, e.g. "AB1CD:7102.5,10145.0". Lines with fewer than four fields or a frequency that
    ''' is not a whole number of Hz are skipped; a missing or unreadable file gives an empty array.
    ''' </summary>
    Public Shared Function ParseChannelList(strFilename As String) As String()
        Dim dicStations As New SortedDictionary(Of String, List(Of String))
        Dim strFields() As String
        Dim intHertz As Integer
        Dim strFrequency As String

        Try
            If Not File.Exists(strFilename) Then Return New String() {}
            For Each strLine As String In File.ReadAllLines(strFilename)
                strFields = strLine.Split("|"c)
                If strFields.Length < 4 OrElse strFields(0).Trim = "" Then Continue For
                If Not Integer.TryParse(strFields(2).Trim, intHertz) Then Continue For
                strFrequency = (intHertz / 1000).ToString("0.0", Globalization.CultureInfo.InvariantCulture)
                Dim strCallsign As String = strFields(0).Trim.ToUpper
                If Not dicStations.ContainsKey(strCallsign) Then dicStations.Add(strCallsign, New List(Of String))
                If Not dicStations(strCallsign).Contains(strFrequency) Then dicStations(strCallsign).Add(strFrequency)
            Next
        Catch ex As Exception
            Exception("[Channels.ParseChannelList] " & ex.Message, False)
        End Try

        Return dicStations.Select(Function(kvp) kvp.Key & ":" & String.Join(",", kvp.Value)).ToArray()
    End Function

    ''' <summary>
    ''' Fetches the channel records of the service codes, from the local SQL database when one is in
    ''' use and otherwise from the web service, and rewrites Data\RMS Channels.dat with them.
    ''' blnIncludePacket adds the packet modes to the HF modes. Returns "" on success, or the text
    ''' to show the operator.
    ''' </summary>
    Public Shared Function GetChannelRecords(blnIncludePacket As Boolean, strServiceCodes As String) As String
        Dim lstRecords As List(Of WinlinkServiceClasses.GatewayChannelReportRecord)
        Dim strModes As String = If(blnIncludePacket, WinlinkInterop.Enumerations.strModesHybrid, WinlinkInterop.Enumerations.strModesHF)
        Dim lstLines As New List(Of String)

        Try
            If UseSQLdatabase() Then
                lstRecords = objSQLdatabase.GatewayChannelReportHF(strServiceCodes, strModes)
            Else
                lstRecords = objWL2KInterop.GatewayChannelReportHF(strServiceCodes, strModes)
            End If
            If lstRecords Is Nothing Then Return "Unable to retrieve the channel list."
            If lstRecords.Count = 0 Then Return "The channel list for service codes " & strServiceCodes & " is empty."

            For Each objRecord In lstRecords
                lstLines.Add(objRecord.Callsign & "|" & objRecord.Gridsquare & "|" & objRecord.Frequency.ToString & "|" &
                             objRecord.Mode.ToString & "|" & objRecord.Hours & "|" & objRecord.ServiceCode)
            Next
            File.WriteAllLines(strDataDirectory & strChannelFile, lstLines)
            RoutingLog("Updated " & strChannelFile & " with " & lstLines.Count.ToString & " channels", False)
            Return ""
        Catch ex As Exception
            Exception("[Channels.GetChannelRecords] " & ex.Message, False)
            Return "Unable to update the channel list: " & ex.Message
        End Try
    End Function

End Class
