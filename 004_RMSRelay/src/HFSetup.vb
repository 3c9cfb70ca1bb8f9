Public Class HFSetup

    ''' <summary>
    ''' Copies the shared settings into the controls. Setting a Restricted button to True fires its
    ''' CheckedChanged handler, so a missing list file shows the warning while the form loads and
    ''' the form switches back to Unrestricted.
    ''' </summary>
    Private Sub HFSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtHFMessageSize.Text = intHFMessageSizeLimit.ToString
        rdoInboundRestricted.Checked = blnHFInboundRestricted
        rdoOutboundRestricted.Checked = blnHFOutboundRestricted
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Nothing is saved and the form stays open unless CheckNumericField returns True. The size is
    ''' saved as the box's text, while the in-memory limit uses the trimmed integer.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        If CheckNumericField(Me, txtHFMessageSize) = True Then

            intHFMessageSizeLimit = CInt(txtHFMessageSize.Text.Trim)

            blnHFInboundRestricted = rdoInboundRestricted.Checked
            blnHFOutboundRestricted = rdoOutboundRestricted.Checked

            SavePropertiesData("HF Message Size", txtHFMessageSize.Text)
            SavePropertiesData("HF Inbound Restrictions", blnHFInboundRestricted)
            SavePropertiesData("HF Outbound Restrictions", blnHFOutboundRestricted)

            Close()
        End If
    End Sub

    Private Sub rdoInboundRestricted_CheckChanged(sender As Object, e As EventArgs) Handles rdoInboundRestricted.CheckedChanged
        If rdoInboundRestricted.Checked Then
            ' The file name is joined straight onto strDataDirectory, so that path must already
            ' end with a separator.
            If Not IO.File.Exists(strDataDirectory & "HF Inbound.txt") Then
                MsgBox("No 'HF Inbound.txt' file found. Inbound messages will be unrestricted" & vbCrLf & vbCrLf &
                        "See the help file for more information on HF forwarding...", MsgBoxStyle.Information)
                ' Both buttons share grpInbound, so checking Unrestricted clears Restricted. The
                ' handler then runs again with Checked False and does nothing.
                rdoInboundUnrestricted.Checked = True
            End If
        End If
    End Sub

    Private Sub rdoOutboundRestricted_CheckChanged(sender As Object, e As EventArgs) Handles rdoOutboundRestricted.CheckedChanged
        If rdoOutboundRestricted.Checked Then
            ' Works like the inbound check, against 'HF Outbound.txt'.
            If Not IO.File.Exists(strDataDirectory & "HF Outbound.txt") Then
                MsgBox("No 'HF Outbound.txt' file found. Outbound messages will be unrestricted" & vbCrLf & vbCrLf &
                        "See the help file for more information on HF forwarding...", MsgBoxStyle.Information)
                rdoOutboundUnrestricted.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the box with a clamped whole number. For example, "abc" becomes 5000, " 0 " becomes
    ''' 1, and "250000" becomes 100000.
    ''' </summary>
    Private Sub txtHFMessageSize_Leave(sender As Object, e As EventArgs) Handles txtHFMessageSize.Leave

        Dim iValue As Integer
        Dim iDefault As Integer = 5000
        Dim iMinValue As Integer = 1
        Dim iMaxValue As Integer = 100000

        ' Ensure numeric and valid range
        If Integer.TryParse(txtHFMessageSize.Text.Trim, iValue) = False Then
            txtHFMessageSize.Text = iDefault.ToString
        Else
            If iValue < iMinValue Then iValue = iMinValue
            If iValue > iMaxValue Then iValue = iMaxValue
            txtHFMessageSize.Text = iValue.ToString
        End If

    End Sub


End Class
