' Lets the user move the recording folder. Load reads the current capture folder into capturePath.
' Browse accepts only an empty folder on a drive with enough free space, then enables Apply.
' Apply, which OK also runs while it is enabled, copies the old folder's contents to the new one,
' may clear the old folder, then stores the new path in the registry and in capturePath. Copying
' and deleting share one progress bar, and Application.DoEvents keeps the form repainting during
' the long loops.
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities

Public Class CDVRWorkingDirectoryForm

    ''' <summary>
    ''' Folder that recordings currently go to. It is set on Load and replaced only at the end of
    ''' Apply, so it still names the old folder while relocateData and clearDirectory run.
    ''' </summary>
    Private capturePath As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        msgLabel.Text = "The ElvaRia Digital Video Recorder can be configured to record to a folder on a drive which has a larger storage capacity." + vbCrLf + vbCrLf + "Specify the folder for the ElvaRia Digital Video Recorder to use for recording:"

        Try
            ' Fallback text shown until Load replaces it with the configured capture folder; if
            ' building this path fails, the box keeps its designer text.
            workingFoldTextBox.Text = IO.Path.GetTempPath() + "ElvaRia\Capture\"
        Catch ex As Exception
        End Try
    End Sub

    Private disk As System.Management.ManagementObject

    Private Sub browseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles browseButton.Click
        Try
            FolderBrowserDialog1.Description = "Specify the folder for the ElvaRia Digital Video Recorder to use for recording:"

            If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' Check the selected target folder has enough free disk space.
                If Me.isDiskSpaceAvailable(FolderBrowserDialog1.SelectedPath) Then
                    ' The target must be empty so the copied recordings cannot overwrite or mix
                    ' with existing files; a rejected folder leaves Apply as it was.
                    If Me.isEmpty(FolderBrowserDialog1.SelectedPath) Then
                        workingFoldTextBox.Text = FolderBrowserDialog1.SelectedPath
                        applyBtn.Enabled = True
                    Else
                        MsgBox("The ElvaRia Digital Video Recorder recording folder can only be relocated to an empty folder.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    End If
                Else
                    MsgBox("The target folder " & FolderBrowserDialog1.SelectedPath & " does not have enough disk space", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                End If
            Else
                ' The dialog was cancelled, so the box goes back to the current folder and Apply's
                ' state is left unchanged.
                workingFoldTextBox.Text = capturePath
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the folder has no files and no subfolders at its top level; a missing
    ''' or unreadable path makes GetFiles throw, which returns False.
    ''' </summary>
    Public Function isEmpty(ByVal sourceFolderPath As String) As Boolean
        Try
            If IO.Directory.GetFiles(sourceFolderPath).Length = 0 Then
                If IO.Directory.GetDirectories(sourceFolderPath).Length = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub clearDirectory(ByVal sourceDVRCaptureDirInfo As IO.DirectoryInfo)
        Try
            ' Set the progress bar base on total file(s).
            fileTransferProgressBar.Maximum = sourceDVRCaptureDirInfo.GetFiles().Length
            fileTransferProgressBar.Value = 0

            ' Remove files.
            For Each existingFile As System.IO.FileInfo In sourceDVRCaptureDirInfo.GetFiles()
                Try
                    existingFile.Delete()
                Catch ex As Exception
                    ' A file that cannot be deleted is logged and skipped, and the bar still
                    ' advances so it ends at Maximum.
                    LogException(ex)
                End Try
                fileTransferProgressBar.Value += 1
                Application.DoEvents()
            Next
            ' Remove directories.
            For Each existingFolder As System.IO.DirectoryInfo In sourceDVRCaptureDirInfo.GetDirectories()
                Try
                    ' Delete(True) removes each subfolder together with everything inside it.
                    existingFolder.Delete(True)
                Catch ex As Exception
                    LogException(ex)
                End Try
            Next

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub


    Public Function relocateData(ByVal sourceDVRCaptureDirInfo As IO.DirectoryInfo, ByVal targetFolderPath As IO.DirectoryInfo) As Boolean
        Dim relocateFailed As Boolean = False
        Try
            ' Set the progress bar base on total file(s).
            fileTransferProgressBar.Maximum = sourceDVRCaptureDirInfo.GetFiles("*", System.IO.SearchOption.AllDirectories).Length
            fileTransferProgressBar.Value = 0

            ' Copy files.
            For Each existingFile As System.IO.FileInfo In sourceDVRCaptureDirInfo.GetFiles()
                ' Top-level copies overwrite same-named files. An exception here is not caught per
                ' file, so it jumps to the outer handler and stops all remaining copies.
                existingFile.CopyTo(System.IO.Path.Combine(targetFolderPath.FullName, existingFile.Name), True)
                fileTransferProgressBar.Value += 1
                Application.DoEvents()
            Next

            ' Copy directories.
            For Each existingFolder As System.IO.DirectoryInfo In sourceDVRCaptureDirInfo.GetDirectories()
                ' Copies every file below each subfolder, recreating the nested folders in the
                ' target.
                For Each existingFile As System.IO.FileInfo In existingFolder.GetFiles("*", System.IO.SearchOption.AllDirectories)
                    Try
                        ' If the sub-folder not existed in target folder, then create it.
                        Dim targetSubFolder As New System.IO.DirectoryInfo(System.IO.Path.Combine(targetFolderPath.FullName, existingFile.DirectoryName.Substring(sourceDVRCaptureDirInfo.FullName.Length).TrimStart(System.IO.Path.DirectorySeparatorChar)))
                        If Not targetSubFolder.Exists() Then
                            targetSubFolder.Create()
                        End If

                        existingFile.CopyTo(System.IO.Path.Combine(targetSubFolder.FullName, existingFile.Name), True)
                        fileTransferProgressBar.Value += 1
                        Application.DoEvents()
                    Catch ex As Exception
                        ' A failure here only marks the result False, and the loop moves on to the
                        ' next file.
                        relocateFailed = True
                        LogException(ex)
                    End Try
                Next
            Next
        Catch ex As Exception
            relocateFailed = True
            LogException(ex)
        End Try
        Return Not relocateFailed
    End Function

    Public Function isDiskSpaceAvailable(ByVal capturePath As String) As Boolean
        Try
            ' Free space reported by the helper for the drive holding the path. 1024 or less is
            ' rejected, so 1024 gives False and 1025 gives True; any exception also counts as too
            ' little space.
            Dim hardDriveAvailableFreeSpaceT As Decimal = OBLETRA.Utility.CV247Utility.Instance().GetHardDriveFreeSpaceInMB(capturePath)
            If hardDriveAvailableFreeSpaceT <= 1024 Then
                ' Insufficient free disk space in the target folder path.
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub okBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okBtn.Click
        ' Apply is enabled only after Browse accepted a folder, so OK applies that pending change
        ' before closing.
        If applyBtn.Enabled Then
            applyBtn_Click(sender, e)
        End If
        Me.Close()
    End Sub

    Private Sub cancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelBtn.Click
        Me.Close()
    End Sub

    Private Sub CDVRWorkingDirecotryForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        capturePath = DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DigitalVideoRecorder)
        workingFoldTextBox.Text = capturePath
    End Sub

    Private Sub applyBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles applyBtn.Click
        ' Reads the dialog's SelectedPath rather than the text box, so it relies on Browse having
        ' accepted that path.
        If MsgBox("Are you sure you wish to change your recording folder to: " & FolderBrowserDialog1.SelectedPath & "? ", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, "ElvaRia Digital Video Recorder") = MsgBoxResult.Ok Then
            ' Disable the buttons while the folder is being relocated.
            browseButton.Enabled = False
            okBtn.Enabled = False
            cancelBtn.Enabled = False
            applyBtn.Enabled = False
            ' The wait cursor and DoEvents make the disabled state visible before the blocking
            ' copy starts.
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            Application.DoEvents()

            ' Relocate DVR capture file(s) folder to a new location (If it is required, otherwise skip this step).
            workingFoldTextBox.Text = FolderBrowserDialog1.SelectedPath
            ' relocateData logs errors rather than throwing and returns False when any copy failed,
            ' so the clear offer below is skipped then.
            Dim relocated As Boolean = relocateData(New IO.DirectoryInfo(capturePath), New IO.DirectoryInfo(FolderBrowserDialog1.SelectedPath))
            ' Optionally remove files in the previous recording folder.
            If Not relocated Then
                ' After a partial copy the old folder is kept, so no recording is removed.
                MsgBox("Some recordings could not be copied to: " & Chr(13) & Chr(10) & FolderBrowserDialog1.SelectedPath & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "The previous recording folder has not been cleared: " & Chr(13) & Chr(10) & capturePath, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            ElseIf MsgBox("The ElvaRia Digital Video Recorder recording folder is successfully changed to: " & Chr(13) & Chr(10) & FolderBrowserDialog1.SelectedPath & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Do you wish to clear your previous recording folder: " & Chr(13) & Chr(10) & capturePath & "? ", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, "ElvaRia Digital Video Recorder") = MsgBoxResult.Ok Then
                ' capturePath still names the old folder here because it is only updated at the
                ' end.
                clearDirectory(New IO.DirectoryInfo(capturePath))
            End If

            ' Enable the buttons again; Apply stays off until another folder is chosen.
            browseButton.Enabled = True
            okBtn.Enabled = True
            cancelBtn.Enabled = True
            applyBtn.Enabled = False
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Application.DoEvents()

            ' The registry and capturePath are updated whatever relocateData returned, so the new
            ' folder becomes the source for any later Apply.
            RegistryEditor.Instance().WriteCVLibraryRegistryValue(CaptureAndConvert.Constants.REG_CaptureFolder, FolderBrowserDialog1.SelectedPath)
            capturePath = FolderBrowserDialog1.SelectedPath

        End If
    End Sub

    ''' <summary>
    ''' These wrappers pass text on to Logger; because they are Overridable, a derived form can send
    ''' its messages elsewhere.
    ''' </summary>
    Protected Overridable Sub LogException(ByVal ex As Exception)
        Logger.Log(ex.ToString())
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        Logger.LnLog(msg)
    End Sub

    Protected Overridable Sub Log(ByVal msg As String)
        Logger.Log(msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        Logger.LogLn(msg)
    End Sub

End Class
