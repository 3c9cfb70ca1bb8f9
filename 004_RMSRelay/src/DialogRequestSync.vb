' Shows a dialog that asks one selected post-office sync station to start syncing with this
' station. The constructor keeps the station and fills the form with its callsign and our sync
' address and port. The send button tests the connection first, then builds an XML record with a
' po_sync header and a request_sync body. It queues that record as an outgoing transaction for the
' station and schedules a send. Cancel just closes the dialog.
Option Compare Text

Imports System.Windows.Forms
Imports WinlinkInterop.Enumerations
Imports RMSDatabaseLib.RMSDatabaseLib
Imports XMLlib
Imports SyslogLib
Imports WinlinkInterop
Imports WinlinkServiceClasses

Public Class DialogRequestSync

    Dim objStation As PoSyncStation

    Public Sub New(ByVal argStation As PoSyncStation)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        objStation = argStation

        txtRequestFrom.Text = objStation.strCallsign
        txtOurAddress.Text = strPoSyncIPAddress
        txtOurPort.Text = intPoSyncPort.ToString

    End Sub

    Private Sub btnSendRequest_Click(sender As Object, e As EventArgs) Handles btnSendRequest.Click

        Me.Cursor = Cursors.WaitCursor

        ' A non-empty result is an error message, so the dialog shows it and stays open for
        ' another try.
        Dim strResult As String = objPostOfficeSync.TestConnection(objStation)
        If strResult <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strResult)
            Exit Sub
        End If

        Dim objXMLRecord As New XMLclass
        objXMLRecord.BeginRecord(2)
        objXMLRecord.BeginBlock("sync_record", "", "")

        objXMLRecord.BeginBlock("po_sync", "", "")
        objXMLRecord.AddElement("transaction_type", "request_sync")
        objXMLRecord.AddElement("timestamp", FormatNetTime())
        objXMLRecord.AddElement("originating_station", PoSyncCallsign(""))
        objXMLRecord.EndBlock()

        objXMLRecord.BeginBlock("request_sync", "", "")

        objXMLRecord.AddElement("callsign", PoSyncCallsign(""))
        objXMLRecord.AddElement("password", strPoSynPassword)
        objXMLRecord.AddElement("ip_address", strPoSyncIPAddress)
        objXMLRecord.AddElement("ip_port", intPoSyncPort.ToString)

        objXMLRecord.AddElement("note", txtNote.Text.Trim)

        ' Coordinates come from our grid square and are zero-padded to a fixed width, so 5.25
        ' becomes "05.25000" for latitude and "005.25000" for longitude.
        Dim objLatLong As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
        Dim strLatitude = objLatLong.dblLatitude.ToString("00.00000")
        Dim strLongitude = objLatLong.dblLongitude.ToString("000.00000")
        objXMLRecord.AddElement("latitude", strLatitude)
        objXMLRecord.AddElement("longitude", strLongitude)

        objXMLRecord.EndBlock()

        objXMLRecord.EndBlock()

        Dim strSQLrecord As String = objXMLRecord.EndRecord

        ' The name is RequestSync_, our callsign, an underscore and the next transaction number.
        Dim strFileName As String = "RequestSync_" & PoSyncCallsign("") & "_" & objSQLdatabase.GetNextTransactionNumber.ToString

        If objSQLdatabase.QueueOutgoingTransaction(objStation.strCallsign, strFileName, strSQLrecord, Nothing) Then

            ' The send is scheduled for the same callsign the transaction was queued under.
            PoScheduleSend(objStation.strCallsign, 2)

            Me.Cursor = Cursors.Default
            MessageBox.Show("A request to sync has been sent to " & objStation.strCallsign)
        Else
            Me.Cursor = Cursors.Default
            MessageBox.Show("An error occurred attempting to queue the request to sync to the outgoing queue.")
        End If

        ' The result is OK even when queuing failed, so callers cannot use it to tell success from
        ' failure.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
