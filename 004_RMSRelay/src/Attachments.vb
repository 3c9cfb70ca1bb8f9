Option Compare Text

Imports System
Imports System.IO

Public Class Attachments
    ''' <summary>
    ''' Set only by View, which must run before the form loads, because Load walks this list through
    ''' ShowAttachmentList.
    ''' </summary>
    Dim lsAttachments As System.Collections.Generic.List(Of Attachment)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Attachments_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Position and size come from the "Attachments Form" section with defaults, and
        ' FormClosing writes them back.
        Me.Top = objINIFile.GetInteger("Attachments Form", "Top", 200)
        Me.Left = objINIFile.GetInteger("Attachments Form", "Left", 200)
        Me.Width = objINIFile.GetInteger("Attachments Form", "Width", 300)
        Me.Height = objINIFile.GetInteger("Attachments Form", "Height", 345)

        ShowAttachmentList()
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.Click
        ' Attachment is filled field by field without New, and it is also the loop variable used
        ' below, so Exit For leaves the matching entry in it.
        Dim udtAttachment As Attachment
        udtAttachment.FileName = ""
        Dim bytBuffer(0) As Byte
        udtAttachment.Image = bytBuffer
        Dim strTempFileName As String
        Dim strName As String
        Dim strActualFileName As String
        Dim strFileName As String
        Dim strOutput As String

        ' SelectedIndex is -1 when nothing is picked.
        If lstAttachments.SelectedIndex >= 0 Then
            Try
                'Ensure the directory exists
                If Not Directory.Exists(strExecutionDirectory & "\Temp") Then
                    Directory.CreateDirectory(strExecutionDirectory & "\Temp")
                End If

                'Check if the file-type is dangerous, and require an ack if so
                strActualFileName = lstAttachments.Items(lstAttachments.SelectedIndex)
                ' A non-empty result marks the file's type as unapproved, and that result is
                ' formatted for the warning.
                strName = objWL2KInterop.CheckDangerousFileType(strActualFileName)
                If strName <> "" Then
                    ' A dangerous but possibly legitimate attachment.  Just warn the user.

                    ' Push out any directory (folder) name
                    strOutput = strActualFileName
                    ' Both slash kinds are treated as separators so that only the bare name is
                    ' shown, e.g. "docs/run.exe" gives index 4 and then "run.exe".
                    Dim iLastSlash As Integer = strOutput.Replace("/"c, "\"c).LastIndexOf("\"c)
                    If iLastSlash >= 0 Then strOutput = strOutput.Substring(iLastSlash + 1)
                    Dim strType As String
                    strType = objWL2KInterop.FormatUnapprovedFileType(strName)

                    Dim strWarning As String
                    strWarning = "This attachment type is not on the approved file-type list." & vbCrLf & _
                        "Opening it may run software or compromise this computer." & vbCrLf & vbCrLf & _
                        "File type: " & strType & vbCrLf & _
                        "File name: " & strOutput & vbCrLf & vbCrLf & _
                        "Do you want to open it anyway?"
                    ' Cancel is the default button, so pressing Enter does not open the file.
                    Dim drResult As DialogResult = MessageBox.Show(strWarning, "Potentially dangerous attachment", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
                    If drResult <> Windows.Forms.DialogResult.OK Then Exit Sub
                End If

                'Find the file data
                For Each udtAttachment In lsAttachments
                    ' List entries were built from these same FileName values, and under Option
                    ' Compare Text the match ignores case.
                    If udtAttachment.FileName = strActualFileName Then
                        Exit For
                    End If
                Next

                'Don't keep any directory (folder) name
                strTempFileName = StripFolderInfo(udtAttachment.FileName)

                'Get path\filename to save to
                strFileName = strExecutionDirectory & "\Temp\" & strTempFileName

                'Write attachment to temp file
                Try
                    ' FileMode.Create replaces any earlier temp copy with the same name, and Using
                    ' closes the file before it is launched.
                    Using objOutFile As New BinaryWriter(File.Open(strFileName, FileMode.Create))
                        objOutFile.Write(udtAttachment.Image)
                    End Using
                Catch ex As Exception
                    ' On a failed write the launch below is skipped.
                    Exception("[Attachments.mnuView_Click] Unable to write attachment: " & ex.Message, False)
                    MessageBox.Show("Unable to write the attachment to the temporary folder: " & ex.Message, "Attachment write error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                ' Execute the file
                Try
                    ' Given a file path, Process.Start opens it with the program the shell
                    ' associates with its extension.
                    Process.Start(strFileName)
                Catch ex As Exception
                    Exception("[Attachments.mnuView_Click] Unable to launch attachment: " & ex.Message, False)
                    MessageBox.Show("Unable to view this attachment: " & ex.Message, "Attachment error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Catch ex As Exception
                ' Covers failures before the write, such as creating the Temp folder or the
                ' file-type check.
                Exception("[Attachments.mnuView_Click] Unable to prepare attachment: " & ex.Message, False)
                MessageBox.Show("Unable to prepare this attachment: " & ex.Message, "Attachment error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            MsgBox("No attachment selected...")
        End If
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        If lstAttachments.SelectedIndex >= 0 Then
            Dim udtAttachment As Attachment
            udtAttachment.FileName = ""
            Dim bytBuffer(0) As Byte
            udtAttachment.Image = bytBuffer
            Dim strName As String

            Try
                ' The entry's data is found by name, in the same way as in mnuView_Click.
                strName = lstAttachments.Items(lstAttachments.SelectedIndex)

                For Each udtAttachment In lsAttachments
                    If udtAttachment.FileName = strName Then
                        Exit For
                    End If
                Next

                ' Remove invalid characters
                strName = strName.Replace(vbCr, "")
                ' The cleaned name is only the suggested file name, and the lookup has already
                ' been done with the raw list text.
                strName = strName.Replace(vbLf, "")

                Dim saveDialog As New System.Windows.Forms.SaveFileDialog
                saveDialog.FileName = strName
                ' An empty stored value leaves the dialog at its own default folder.
                saveDialog.InitialDirectory = objINIFile.GetString(Application.ProductName, "Last Attachment Directory", "")
                If saveDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

                Using objOutFile As New BinaryWriter(File.Open(saveDialog.FileName, FileMode.Create))
                    objOutFile.Write(udtAttachment.Image)
                End Using

                ' The folder is remembered by cutting the suggested name out of the chosen path,
                ' e.g. "C:\Files\report.pdf" minus "report.pdf" leaves "C:\Files\".
                objINIFile.WriteString(Application.ProductName, "Last Attachment Directory", saveDialog.FileName.Replace(strName, ""))
            Catch
                ' One message covers every failure here, whether from the dialog, opening the file
                ' or writing it.
                MsgBox("Unable to copy this attachment...")
            End Try
        Else
            MsgBox("No attachment selected...")
        End If
    End Sub

    ''' <summary>
    ''' Entries are listed in list order by FileName, and the first one is selected so Run/View and
    ''' Copy work without a click.
    ''' </summary>
    Private Sub ShowAttachmentList()
        Dim udtAttachment As Attachment

        lstAttachments.Items.Clear()
        For Each udtAttachment In lsAttachments
            lstAttachments.Items.Add(udtAttachment.FileName)
        Next

        If lstAttachments.Items.Count > 0 Then lstAttachments.SetSelected(0, True)
    End Sub

    ''' <summary>
    ''' The form closes whenever another window takes activation, and FormClosing then saves its
    ''' bounds.
    ''' </summary>
    Private Sub Attachments_FormDeactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        'Close the window
        Me.Close()
    End Sub

    ''' <summary>
    ''' These are the values Load reads back the next time the form opens.
    ''' </summary>
    Private Sub Attachments_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        objINIFile.WriteInteger("Attachments Form", "Top", Me.Top)
        objINIFile.WriteInteger("Attachments Form", "Left", Me.Left)
        objINIFile.WriteInteger("Attachments Form", "Width", Me.Width)
        objINIFile.WriteInteger("Attachments Form", "Height", Me.Height)
    End Sub

    ''' <summary>
    ''' Entry point for the form: it stores the caller's list and then blocks in ShowDialog until
    ''' the form closes.
    ''' </summary>
    Public Sub View(ByVal lstAttachmentsArg As System.Collections.Generic.List(Of Attachment))
        lsAttachments = lstAttachmentsArg
        Me.ShowDialog()
    End Sub
End Class
