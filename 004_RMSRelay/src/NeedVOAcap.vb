''' <summary>
''' Tells the user that VOACAP must be installed and how to get it. On load, the info box shows the
''' install folder and the download steps. The open button tries to launch the download site and
''' shows a message box if that fails. Either button then closes the form.
''' </summary>
Public Class NeedVOAcap
    Private Sub NeedVOAcap_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        txtInfo.Text = "The VOACAP propagation prediction program must be installed in " & strITSHFBCDirectory & vbCrLf & _
                        "The installation program can be downloaded from Winlink.org" & vbCrLf & _
                        "Click the button below to open the download site," & vbCrLf & _
                        "ftp://autoupdate.winlink.org/User%20Programs/" & vbCrLf & _
                        "Download the itshfbc.zip file."
    End Sub

    Private Sub btnOpenWebSite_Click(sender As System.Object, e As System.EventArgs) Handles btnOpenWebSite.Click
        Try
            ' The shell's handler for ftp addresses opens this location. If none is registered,
            ' the call throws and the Catch below handles it.
            System.Diagnostics.Process.Start("ftp://autoupdate.winlink.org/User%20Programs/")
        Catch
            ' The Catch has no variable, so Err.Description supplies the failure text.
            Exception("[btnOpenWebSite_Click] Unable to open VOACAP web page: " & Err.Description, True)
            MessageBox.Show("Unable to open web page.  Please use your web brower to view ftp://autoupdate.winlink.org/User%20Programs/")
        End Try
        ' The form closes whether or not the site opened.
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
