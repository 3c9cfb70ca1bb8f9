''' <summary>
''' Edits three HF forwarding settings kept in shared variables. Loading copies the size limit and
''' both restriction flags into the controls. Update converts the size, writes all three values
''' back, saves them with SavePropertiesData and closes, while Close leaves them unchanged. Choosing
''' a restricted option needs the matching address list file in the data directory, and the form
''' falls back to unrestricted if that file is missing.
''' </summary>
Public Class HFSetup

    Private Sub HFSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        txtHFMessageSize.Text = intHFMessageSizeLimit.ToString
        rdoInboundRestricted.Checked = blnHFInboundRestricted
        rdoOutboundRestricted.Checked = blnHFOutboundRestricted

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click

        Me.Close()

    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        ' CInt throws on empty or non-numeric text, so none of the shared values change and
        ' nothing is saved in that case.
        intHFMessageSizeLimit = CInt(txtHFMessageSize.Text)
        blnHFInboundRestricted = rdoInboundRestricted.Checked
        blnHFOutboundRestricted = rdoOutboundRestricted.Checked

        ' The size is saved as the text as typed, while the shared variable holds the converted
        ' integer.
        SavePropertiesData("HF Message Size", txtHFMessageSize.Text)
        SavePropertiesData("HF Inbound Restrictions", blnHFInboundRestricted)
        SavePropertiesData("HF Outbound Restrictions", blnHFOutboundRestricted)

        Me.Close()

    End Sub

    Private Sub rdoInboundRestricted_CheckChanged(sender As Object, e As EventArgs) Handles rdoInboundRestricted.CheckedChanged

        Dim strAddressList As String

        If rdoInboundRestricted.Checked Then

            'Verify that the address file exists

            strAddressList = strDataDirectory & "HF Inbound.txt"

            If Not IO.File.Exists(strAddressList) Then

                MsgBox("No 'HF Inbound.txt' file found. Inbound messages will be unrestricted" & vbCrLf & vbCrLf & "See the help file for more information on HF forwarding...", MsgBoxStyle.Information)

                ' Checking the unrestricted button clears the restricted one, which fires this
                ' handler again with Checked false, so it does not loop.
                rdoInboundUnrestricted.Checked = True

            End If

        End If

    End Sub

    Private Sub rdoOutboundRestricted_CheckChanged(sender As Object, e As EventArgs) Handles rdoOutboundRestricted.CheckedChanged

        Dim strAddressList As String

        If rdoOutboundRestricted.Checked Then

            'Verify that the address file exists

            strAddressList = strDataDirectory & "HF Outbound.txt"

            If Not IO.File.Exists(strAddressList) Then

                MsgBox("No 'HF Outbound.txt' file found. Outbound messages will be unrestricted" & vbCrLf & vbCrLf & "See the help file for more information on HF forwarding...", MsgBoxStyle.Information)

                rdoOutboundUnrestricted.Checked = True

            End If

        End If

    End Sub

    Private Sub txtHFMessageSize_Leave(sender As Object, e As EventArgs) Handles txtHFMessageSize.Leave

    End Sub
End Class
