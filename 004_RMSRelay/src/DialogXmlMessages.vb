' Loads the XML-connection and email settings dialog from shared settings values and the local
' database when the form opens. IP choices come from the local address list, and SMTP callsign
' rules from a stored enum. Text comparison is case-insensitive, which includes the IP match
' below.
Option Compare Text

Public Class DialogXmlMessages

    Private Sub DialogXmlMessages_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        chkEnableXmlConnections.Checked = blnEnableXmlConnections

        'IP Addresses
        Dim intSelectedIndex As Integer = 0
        Dim intIndex As Integer = 0
        cmbXmlIPAddress.Items.Clear()

        For Each ip As String In strLocalIPAddresses
            ' Nothing entries are skipped without advancing intIndex, keeping it equal to the
            ' combo item position.
            If ip IsNot Nothing Then
                cmbXmlIPAddress.Items.Add(ip)
                If ip = strXmlIPAddress Then
                    intSelectedIndex = intIndex
                End If
                intIndex += 1
            End If
        Next

        cmbXmlIPAddress.Text = strXmlIPAddress
        ' When items exist, setting SelectedIndex replaces the text set above; with an empty list
        ' the stored address stays visible.
        If cmbXmlIPAddress.Items.Count > 0 Then
            cmbXmlIPAddress.SelectedIndex = intSelectedIndex
        End If

        txtXmlPort.Text = intXmlPortNumber.ToString
        txtXmlIPRestriction.Text = strXmlIPRestriction


        chkEmailRequirePassword.Checked = blnEmailRequirePasswords

        ' SMTP callsign restrictions

        btnSmtpAllowAll.Checked = enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowAll
        btnSmtpAllowRegistered.Checked = enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered
        btnSmtpAllowAuthorized.Checked = enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific

        DisplayAuthorizedCallsigns()

    End Sub

    Private Sub DisplayAuthorizedCallsigns()

        ' Clearing first keeps repeated calls from duplicating rows.
        grdAuthorizedCallsigns.Rows.Clear()

        Dim lstAuthEntries As List(Of EmailAuthorizedEntry) = objLocalDatabase.EmailAuthorizedGetList()

        For Each authEntry As EmailAuthorizedEntry In lstAuthEntries
            Dim aRow As New DataGridViewRow
            ' CreateCells builds cells from the grid's columns, so Cells(0) exists for the
            ' callsign.
            aRow.CreateCells(grdAuthorizedCallsigns)
            aRow.Cells(0).Value = authEntry.Callsign
            grdAuthorizedCallsigns.Rows.Add(aRow)
        Next

    End Sub

End Class
