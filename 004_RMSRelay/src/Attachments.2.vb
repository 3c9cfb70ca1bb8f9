' Shows a dialog that lists attachment file names and lets the user open or save the selected one.
' View stores the caller's list and opens the form modally. Load restores the window geometry from
' the INI file and fills the list box. Opening writes the attachment's bytes into a Temp folder
' under the execution directory and launches the file. Copying writes the bytes to a path the user
' picks. Closing, which also happens whenever the form loses focus, saves the geometry back.
' Option Compare Text makes the file-name matches below case-insensitive.
Option Compare Text

Imports System.IO


Public Class Attachments
    Inherits System.Windows.Forms.Form
    Dim lsAttachments As List(Of Attachment)

    ''' <summary>
    ''' The list is only referenced here and read later by Load and the menu handlers, so it must be
    ''' set before ShowDialog raises Load.
    ''' </summary>
    Public Sub View(ByVal lstAttachmentsArg As List(Of Attachment))
        lsAttachments = lstAttachmentsArg
        ShowDialog()
    End Sub

    Private Sub Attachments_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The INI keys read here are the ones FormClosing writes, and the defaults apply on first
        ' run.
        Top = objINIFile.GetInteger("Attachments Form", "Top", 200)
        Left = objINIFile.GetInteger("Attachments Form", "Left", 200)
        Width = objINIFile.GetInteger("Attachments Form", "Width", 300)
        Height = objINIFile.GetInteger("Attachments Form", "Height", 345)

        ShowAttachmentList()
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Close()
    End Sub

    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.Click
        Dim recAttachment As Attachment
        recAttachment.FileName = ""
        Dim ab(0) As Byte
        recAttachment.Image = ab
        Dim strFilename As String

        If lstAttachments.SelectedIndex >= 0 Then
            Try
                If Not Directory.Exists(strExecutionDirectory & "\Temp") Then   ' Set up TEMP directory
                    System.IO.Directory.CreateDirectory(strExecutionDirectory & "\Temp")
                End If

                strFilename = lstAttachments.Items(lstAttachments.SelectedIndex)
                ' Finds the record whose name equals the selected list text; the list was filled
                ' from these same names.
                For Each recAttachment In lsAttachments
                    If recAttachment.FileName = strFilename Then Exit For
                Next

                ' AndAlso shows the prompt only for a listed extension. Declining exits before
                ' anything is written to Temp. The path check runs first, so an escaping name
                ' throws here.
                If IsExecutableName(TempAttachmentPath(recAttachment.FileName)) AndAlso MsgBox("This attachment is a program or script that will run on this computer. Run it anyway?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) <> MsgBoxResult.Yes Then Exit Sub

                Dim binWriter As New BinaryWriter(File.Open(TempAttachmentPath(recAttachment.FileName), FileMode.Create))
                binWriter.Write(recAttachment.Image)
                binWriter.Close()

                ' Opens the file with whatever the shell associates with its extension.
                System.Diagnostics.Process.Start(TempAttachmentPath(recAttachment.FileName))

            Catch
                ' Try running with Notepad
                Try
                    ' Reached by any failure above, including the path check. An escaping name
                    ' throws again here, so it ends at the message below.
                    System.Diagnostics.Process.Start("Notepad.exe", TempAttachmentPath(recAttachment.FileName))
                Catch
                    MsgBox("Unable to view this attachment...")
                End Try
            End Try

        Else
            MsgBox("No attachment selected...")
        End If
    End Sub

    ''' <summary>
    ''' Resolves the name against the Temp folder and rejects results outside it. For example,
    ''' "..\x.txt" resolves to the execution directory itself, fails the prefix test and raises
    ''' IOException.
    ''' </summary>
    Private Function TempAttachmentPath(ByVal strName As String) As String
        Dim strTempDirectory As String = Path.GetFullPath(strExecutionDirectory & "\Temp\")
        Dim strPath As String = Path.GetFullPath(strTempDirectory & strName)
        If Not strPath.StartsWith(strTempDirectory, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Attachment name does not resolve inside the Temp folder.")
        End If
        Return strPath
    End Function

    Private Function IsExecutableName(ByVal strName As String) As Boolean
        Dim strExt As String = Path.GetExtension(strName)
        ' The comparison ignores case, so ".EXE" and ".exe" both count as executable.
        For Each strRisky As String In New String() {".exe", ".com", ".bat", ".cmd", ".scr", ".pif", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh", ".msi", ".ps1", ".hta", ".lnk", ".cpl", ".jar"}
            If String.Equals(strExt, strRisky, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim recAttachment As Attachment
        Dim ab() As Byte
        Dim strFilename As String
        Dim fdSaveFileDialog As SaveFileDialog

        If lstAttachments.SelectedIndex >= 0 Then
            recAttachment.FileName = ""
            ab = New Byte(0) {}
            recAttachment.Image = ab

            Try
                strFilename = lstAttachments.Items(lstAttachments.SelectedIndex)
                For Each recAttachment In lsAttachments
                    If recAttachment.FileName = strFilename Then Exit For
                Next
                ' Strips CR and LF from the suggested name before it is placed in the dialog.
                strFilename = strFilename.Replace(vbCr, "")
                strFilename = strFilename.Replace(vbLf, "")

                fdSaveFileDialog = New SaveFileDialog
                fdSaveFileDialog.FileName = strFilename
                fdSaveFileDialog.InitialDirectory = objINIFile.GetString(Application.ProductName, "Last Attachment Directory", "")
                If fdSaveFileDialog.ShowDialog() = DialogResult.OK Then
                    Dim binWriter As New BinaryWriter(File.Open(fdSaveFileDialog.FileName, FileMode.Create))
                    binWriter.Write(recAttachment.Image)
                    binWriter.Close()

                    ' Remembers the folder by deleting the file name from the chosen path. For
                    ' example, "C:\Mail\report.pdf" with name "report.pdf" is stored as
                    ' "C:\Mail\".
                    objINIFile.WriteString(Application.ProductName, "Last Attachment Directory", fdSaveFileDialog.FileName.Replace(strFilename, ""))
                End If

            Catch
                MsgBox("Unable to copy this attachment...")
            End Try

        Else
            MsgBox("No attachment selected...")
        End If
    End Sub

    Private Sub ShowAttachmentList()
        lstAttachments.Items.Clear()

        Dim recAttachment As Attachment
        For Each recAttachment In lsAttachments
            lstAttachments.Items.Add(recAttachment.FileName)
        Next

        If lstAttachments.Items.Count > 0 Then
            ' Preselects the first entry so View and Copy work at once. An empty list leaves the
            ' selection at -1, which gives "No attachment selected...".
            lstAttachments.SetSelected(0, True)
        End If
    End Sub

    Private Sub Attachments_FormDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        ' Closing here also raises FormClosing, so geometry is saved whenever focus leaves the
        ' form.
        Close()
    End Sub

    Private Sub Attachments_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        objINIFile.WriteInteger("Attachments Form", "Top", Top)
        objINIFile.WriteInteger("Attachments Form", "Left", Left)
        objINIFile.WriteInteger("Attachments Form", "Width", Width)
        objINIFile.WriteInteger("Attachments Form", "Height", Height)
    End Sub
End Class
