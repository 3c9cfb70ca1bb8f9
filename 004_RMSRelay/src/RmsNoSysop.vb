' Lists the base callsigns of gateways that appear in the HF and VHF channel reports but have no
' sysop record, and writes each one with its service code to a text file. Sysop records come from
' the SQL database when UseSQLdatabase() is true, and from the interop object otherwise. The
' output path defaults to MissingSysop.txt in the execution directory, and the user can edit it
' before running.
Imports WinlinkServiceClasses
Imports RMS_Relay.Globals
Imports System.Text

Public Class RmsNoSysop

    Private Sub RmsNoSysop_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtSysopFile.Text = strExecutionDirectory & "MissingSysop.txt"
    End Sub

    Private Sub btnMakeFiles_Click(sender As Object, e As EventArgs) Handles btnMakeFiles.Click
        Cursor = Cursors.WaitCursor
        Dim strSysopFile As String = txtSysopFile.Text.Trim
        Dim dctSysops As SortedDictionary(Of String, SysopRecord)
        ' The set of known sysops, and so what counts as missing, depends on which store is
        ' active.
        If UseSQLdatabase() Then
            dctSysops = objSQLdatabase.GetSysops()
        Else
            dctSysops = objWL2KInterop.GetSysops()
        End If
        Dim dctMissing As New SortedDictionary(Of String, String)

        Dim strServices As String
        ' Space-separated service codes passed unchanged to both channel report queries.
        strServices = "PUBLIC EMCOMM MARS211576 BPQNET CFARS2012 FRO NH-ARES PRIVATE SESQLD SHARES121013 SHARES121213 SKMM UKCADET WTEQLD APPTESTING"

        Dim lstGateways As List(Of GatewayChannelReportRecord) = objWL2KInterop.GatewayChannelReportHF(strServices, "")
        Dim lstGateways2 As List(Of GatewayChannelReportRecord) = objWL2KInterop.GatewayChannelReportVHF(strServices, "")
        ' HF and VHF gateways are merged so that a station listed in both is checked only once.
        ' The service code kept is the one from the first channel met, HF before VHF.
        lstGateways.AddRange(lstGateways2)
        For Each objGateway As GatewayChannelReportRecord In lstGateways
            ' Entries are keyed by base callsign, so several channels of one station produce a
            ' single output line.
            Dim strBaseCallsign As String = GetBaseCallsign(objGateway.Callsign)
            If Not dctMissing.ContainsKey(strBaseCallsign) And Not dctSysops.ContainsKey(strBaseCallsign) Then
                dctMissing.Add(strBaseCallsign, objGateway.ServiceCode)
            End If
        Next

        Dim strDisplay As New StringBuilder
        ' Because the dictionary is sorted, the file lists callsigns alphabetically, each as
        ' callsign, two tabs, then service code.
        For Each pair As KeyValuePair(Of String, String) In dctMissing
            strDisplay.AppendLine(pair.Key & vbTab & vbTab & pair.Value)
        Next

        ' WriteAllText replaces any existing file at that path.
        System.IO.File.WriteAllText(strSysopFile, strDisplay.ToString)

        Cursor = Cursors.Default
        MsgBox("Finished")
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
