Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SelvoRa
Imports Xunit

Namespace SelvoRaTests

    ''' <summary>
    ''' The backup utility from its start form (under Xvfb) and its CVBackup jobs, on a temp library and target.
    ''' Jet (OleDb) is not implemented on Mono, so backups and detail queries end at their first Jet step.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class SelvoRaTests

        Private Const BackupMutexName As String = "Global\{F9A6DAC9-5AB1-447F-92C0-05C6CF54E910}"

        <Fact>
        Public Sub ApplyWritesScheduleThatLoadsBack()
            Using scope As New BackupScope(), form As New CVBackupForm()
                form.Show()
                Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                Ctl(Of CheckBox)(form, "scheduleCheckBox").CheckState = CheckState.Checked
                Ctl(Of RadioButton)(form, "ScheduleWeeklyRadio").Checked = True
                Ctl(Of ComboBox)(form, "ScheduleTimeCombo").SelectedItem = "3 AM"
                Ctl(Of Button)(form, "ScheduleApplyButton").PerformClick()

                Dim config = BackupScope.LoadConfig()
                Assert.Equal({scope.Target, "True", "Weekly", "3 AM"}, {config.TargetDirPath, config.IsScheduled.ToString(), config.ScheduleFrequency, config.ScheduleTimeString})
                Assert.False(Ctl(Of Button)(form, "ScheduleApplyButton").Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub ApplyRefusesEmptyTargetPathAndSeparatorTimeBeforeSaving()
            Using scope As New BackupScope(), form As New CVBackupForm(), boxes As New MessageBoxAnswerer()
                form.Show()
                Ctl(Of CheckBox)(form, "scheduleCheckBox").CheckState = CheckState.Checked
                Ctl(Of Button)(form, "ScheduleApplyButton").PerformClick()
                Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                Ctl(Of ComboBox)(form, "ScheduleTimeCombo").SelectedItem = "-----"
                Ctl(Of Button)(form, "ScheduleApplyButton").PerformClick()

                Assert.Equal({"Please provide the target path to backup your files.", "Please select a valid time from the options box to schedule your backup."}, boxes.Texts)
                Assert.False(File.Exists(BackupScope.ConfigFile))
                Assert.True(Ctl(Of Button)(form, "ScheduleApplyButton").Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub OkAppliesPendingTargetAndClosesWithoutRunningBackup()
            Using scope As New BackupScope(), form As New CVBackupForm()
                form.Show()
                Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                Ctl(Of Button)(form, "btnOK").PerformClick()

                Assert.True(form.IsDisposed)
                Assert.Equal(scope.Target, BackupScope.LoadConfig().TargetDirPath)
            End Using
        End Sub

        <Fact>
        Public Sub LoadQueriesBackupDetailsUntilTheJetCount()
            Using scope As New BackupScope(), form As New CVBackupForm()
                scope.WriteConfig(scope.Target)
                form.Show()
                Assert.True(PumpUntil(Function() FormThread(form, "queryDetailThread") IsNot Nothing AndAlso Not FormThread(form, "queryDetailThread").IsAlive))
                Application.DoEvents()

                ' Aborted at GetTotalFiles: a finished query would have cleared the status text.
                Assert.Equal("Calculating total number of library files ...", Ctl(Of Label)(form, "progressLabel").Text)
                Assert.True(Ctl(Of Button)(form, "beginBackupButton").Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub BackupNowCopiesDatabaseAndStopsAtJetStep()
            Using scope As New BackupScope(), form As New CVBackupForm()
                form.Show()
                Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                Ctl(Of Button)(form, "beginBackupButton").PerformClick()

                Assert.True(PumpUntil(Function() Ctl(Of Label)(form, "progressLabel").Text = "Backup stopped."))
                Assert.Equal("live", File.ReadAllText(Path.Combine(scope.Target, "CVDB.mdb")))
                Assert.Equal(scope.Target, BackupScope.LoadConfig().TargetDirPath)
            End Using
        End Sub

        <Fact>
        Public Sub BackupNowAnswersRunningElsewhereWhileAnotherHolderKeepsTheMutex()
            Using scope As New BackupScope(), form As New CVBackupForm(), boxes As New MessageBoxAnswerer(),
                  held As New ManualResetEvent(False), release As New ManualResetEvent(False)
                Dim holder As New Thread(Sub()
                                             Using m As New Mutex(False, BackupMutexName)
                                                 m.WaitOne()
                                                 held.Set()
                                                 release.WaitOne()
                                                 m.ReleaseMutex()
                                             End Using
                                         End Sub)
                holder.Start()
                held.WaitOne()
                Try
                    form.Show()
                    Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                    Ctl(Of Button)(form, "beginBackupButton").PerformClick()
                Finally
                    release.Set()
                    holder.Join()
                End Try

                Assert.StartsWith("A scheduled backup is running at the moment.", Assert.Single(boxes.Texts))
                Assert.Null(FormThread(form, "backupDataThread"))
                Assert.False(File.Exists(Path.Combine(scope.Target, "CVDB.mdb")))
            End Using
        End Sub

        <Fact>
        Public Sub BackupNowWithScheduleOffLeavesScheduleGroupDisabledAfterwards()
            Using scope As New BackupScope(), form As New CVBackupForm()
                form.Show()
                Ctl(Of TextBox)(form, "txtBackupTargetPath").Text = scope.Target
                Ctl(Of Button)(form, "beginBackupButton").PerformClick()

                ' RestoreBackupForm enables the checkbox again just before it sets the group.
                Assert.True(PumpUntil(Function() Not FormThread(form, "backupDataThread").IsAlive AndAlso Ctl(Of CheckBox)(form, "scheduleCheckBox").Enabled))
                Application.DoEvents()
                Assert.False(Ctl(Of CheckBox)(form, "scheduleCheckBox").Checked)
                Assert.False(Ctl(Of GroupBox)(form, "scheduleGroupBox").Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub BackupMutexLeftByAnEndedBackupCountsAsFreeAndIsReleased()
            Dim ended As New Thread(Sub() Call New Mutex(False, BackupMutexName).WaitOne())
            ended.Start()
            ended.Join()

            Assert.False(CVBackup.IsBackupInOtherProcess())
            Dim takenElsewhere As Boolean = False
            Dim other As New Thread(Sub()
                                        Using m As New Mutex(False, BackupMutexName)
                                            takenElsewhere = m.WaitOne(0)
                                            If takenElsewhere Then m.ReleaseMutex()
                                        End Using
                                    End Sub)
            other.Start()
            other.Join()
            Assert.True(takenElsewhere)
        End Sub

        <Fact>
        Public Sub TargetPathWithEqualsSignLoadsWhole()
            Using scope As New BackupScope()
                Dim target = Path.Combine(scope.Root, "term=1")
                scope.WriteConfig(target)
                Assert.Equal(target, BackupScope.LoadConfig().TargetDirPath)
            End Using
        End Sub

        Private Shared Function RunBackup() As EventArgs
            Dim aborted As EventArgs = Nothing
            Dim backup As New CVBackup()
            AddHandler backup.ProcedureAborted, Sub(s, e) aborted = e
            AddHandler backup.ProcedureFinished, Sub(s, e) Throw New InvalidOperationException("finished")
            backup.BeginBackup()
            Return aborted
        End Function

        <Fact>
        Public Sub CopyDatabaseRotatesExistingCopyIntoNextFreeSlot()
            Using scope As New BackupScope()
                scope.WriteConfig(scope.Target)
                File.WriteAllText(Path.Combine(scope.Target, "CVDB.mdb"), "previous")
                File.WriteAllText(Path.Combine(scope.Target, "CVDB0.mdb"), "oldest")

                Assert.Same(EventArgs.Empty, RunBackup())

                Assert.Equal({"live", "oldest", "previous"}, {"CVDB.mdb", "CVDB0.mdb", "CVDB1.mdb"}.Select(Function(n) File.ReadAllText(Path.Combine(scope.Target, n))))
            End Using
        End Sub

        <Fact>
        Public Sub MissingTargetFolderAbortsWithItsMessageAndRecordsBackupFailed()
            Using scope As New BackupScope()
                Dim missing = Path.Combine(scope.Root, "gone")
                scope.WriteConfig(missing)

                Dim aborted = Assert.IsType(Of CvBackupEventArgs)(RunBackup())

                Assert.StartsWith(String.Format("The backup path ""{0}"" could not be found.", missing), aborted.Message)
                Using key = Registry.LocalMachine.OpenSubKey(ZalroNexTests.RegistryScope.LibraryPath)
                    Assert.Contains(aborted.Message, CStr(key.GetValue("BackupFailed")))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ManifestIsWrittenOnlyOnce()
            Using scope As New BackupScope()
                ManifestFileWriter.WriteManifest()
                Assert.Contains("name=""Microsoft.Winweb." & Path.GetFileNameWithoutExtension(Application.ExecutablePath) & """", File.ReadAllText(BackupScope.ManifestFile))

                File.WriteAllText(BackupScope.ManifestFile, "kept")
                ManifestFileWriter.WriteManifest()
                Assert.Equal("kept", File.ReadAllText(BackupScope.ManifestFile))
            End Using
        End Sub

    End Class

End Namespace
