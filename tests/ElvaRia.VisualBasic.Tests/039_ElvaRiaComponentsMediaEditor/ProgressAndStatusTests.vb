Imports System.Threading
Imports ElvaRia.Components.MediaEditor
Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

Namespace MediaEditorTests

    Public Class ProgressAndStatusTests

        Private Class Monitor
            Implements IProgressMonitor
            Public Property Minimum As Integer Implements IProgressMonitor.Minimum
            Public Property Maximum As Integer = 100 Implements IProgressMonitor.Maximum
            Public Property Value As Integer Implements IProgressMonitor.Value
        End Class

        <Fact>
        Public Sub MultiTasks_MapsEachChildIntoItsShareOfTheOwner()
            Dim owner As New Monitor()
            Dim tasks As New MultiTasksProgressMonitor(owner, New Double() {0.25, 0.75})

            tasks(0).Value = 100
            Assert.Equal(25, owner.Value)
            tasks(1).Value = 50
            Assert.Equal(62, owner.Value)          ' 25 + 75 * 0.5 = 62.5, rounded to even
            tasks(1).Value = 500
            Assert.Equal(100, owner.Value)         ' a child clamps to its own range

            Assert.Throws(Of ArgumentException)(Function() New MultiTasksProgressMonitor(owner, New Double() {0.5, 0.4}))
            ' Fractions whose floating sum misses 1.0 only by rounding are whole.
            Assert.Equal(3, New MultiTasksProgressMonitor(owner, New Double() {0.6, 0.3, 0.1}).Count)
            Dim tenths As New MultiTasksProgressMonitor(owner, 10)
            tenths(9).Value = 100
            Assert.Equal(100, owner.Value)
        End Sub

        <Fact>
        Public Sub ProgressBarMonitor_SetsTheBarOnItsUiThread()
            Using form As New Form(), bar As New ProgressBar()
                form.Controls.Add(bar)
                form.Show()
                Dim monitor As IProgressMonitor = New ProgressBarMonitor(bar)

                Dim worker As New Thread(Sub()
                                             monitor.Maximum = 200
                                             monitor.Value = 150
                                         End Sub)
                worker.Start()
                While worker.IsAlive
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While

                Assert.Equal(200, bar.Maximum)
                Assert.Equal(150, bar.Value)
            End Using
        End Sub

        <Fact>
        Public Sub StatusBarContainer_FormatsEachLabel()
            Dim plain As New Label(), formatted As New Label()
            Dim container As IStatusBarServiceContainer = New StatusBarServiceContainer()
            Dim second As IStatusBarService = New LabelStatusBarService(formatted) With {.MessageFormat = "Status: {0}"}
            container.Add(New LabelStatusBarService(plain))
            container.Add(second)

            container.SetStatus("Building index")
            Assert.Equal("Building index", plain.Text)
            Assert.Equal("Status: Building index", formatted.Text)

            container.Remove(second)
            container.SetStatus("Done")
            Assert.Equal("Done", plain.Text)
            Assert.Equal("Status: Building index", formatted.Text)
        End Sub

        <Theory>
        <InlineData(3690, "1 Hour 2 Minutes")>
        <InlineData(90000, "25 Hours")>
        <InlineData(89, "1 Minute")>
        <InlineData(29, "")>
        Public Sub ToReadableDuration_RoundsToMinutes(seconds As Integer, expected As String)
            Assert.Equal(expected, DurationUtils.ToReadableDuration(seconds))
        End Sub

    End Class

End Namespace
