Imports System.ComponentModel.Design
Imports System.IO
Imports System.Xml.Serialization
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.Controls
Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

Namespace MediaEditorTests

    Public Class MediaEditTests

        Private Shared Function Chapter(name As String, startSeconds As Integer, endSeconds As Integer, enabled As Boolean) As MediaChapter
            Return New MediaChapter With {.Name = name, .StartTime = TimeSpan.FromSeconds(startSeconds), .EndTime = TimeSpan.FromSeconds(endSeconds), .Enabled = enabled}
        End Function

        <Fact>
        Public Sub Chapterization_XmlRoundTrip_KeepsSplitPointsAndSelection()
            Dim info As New MediaInfo() With {.Caption = "News", .EndTime = TimeSpan.FromSeconds(90)}
            info.Chapters.Add(Chapter("Intro", 0, 30, True))
            info.Chapters.Add(Chapter("Ads", 30, 60, False))
            Dim last As MediaChapter = Chapter("Weather", 60, 90, True)
            last.CustomNamed = True
            info.Chapters.Add(last)

            Dim serializer As New XmlSerializer(GetType(MediaInfo))
            Dim xml As New StringWriter()
            serializer.Serialize(xml, info)
            Dim loaded As MediaInfo = DirectCast(serializer.Deserialize(New StringReader(xml.ToString())), MediaInfo)

            Assert.Equal("News", loaded.Caption)
            Assert.Equal(TimeSpan.FromSeconds(90), loaded.EndTime)
            Assert.Equal({"Intro", "Ads", "Weather"}, loaded.Chapters.Cast(Of MediaChapter).Select(Function(c) c.Name))
            Assert.True(loaded.Chapters(2).CustomNamed)
            Assert.Equal({TimeSpan.FromSeconds(30).Ticks, TimeSpan.FromSeconds(60).Ticks, TimeSpan.FromSeconds(90).Ticks}, loaded.GetSplicePoints())
            Assert.Equal({True, False, True}, loaded.GetSelectedChapters())
        End Sub

        Private Class Listener
            Implements IMediaEditListener
            Public Events As New List(Of String)
            Public Property Controller As MediaEditController Implements IMediaEditListener.Controller
            Public Sub HandleChapterAdded(e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterAdded
                Events.Add("added " & e.Chapter.Name)
            End Sub
            Public Sub HandleChapterChanged(e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterChanged
                Events.Add("changed " & e.PropertyName)
            End Sub
            Public Sub HandleChapterRemoved(e As MediaChapterEventArgs) Implements IMediaEditListener.HandleChapterRemoved
                Events.Add("removed")
            End Sub
            Public Sub HandleMediaInfoChanged(e As MediaInfoEventArgs) Implements IMediaEditListener.HandleMediaInfoChanged
            End Sub
            Public Sub HandleMediaInfoLoaded(e As MediaInfoEventArgs) Implements IMediaEditListener.HandleMediaInfoLoaded
                Events.Add("loaded")
            End Sub
            Public Sub HandleSelectionChanged(e As EventArgs) Implements IMediaEditListener.HandleSelectionChanged
                Events.Add("selection")
            End Sub
            Public Sub Refresh() Implements IMediaEditListener.Refresh
            End Sub
            Public Sub SuspendLayout() Implements IMediaEditListener.SuspendLayout
            End Sub
            Public Sub ResumeLayout() Implements IMediaEditListener.ResumeLayout
            End Sub
        End Class

        <Fact>
        Public Sub Controller_SlicesAndMergesSelectedChapters()
            Dim controller As New MediaEditController()
            Dim listener As New Listener()
            controller.AddListener(listener)
            controller.Load(New MediaInfo("talk.mpg", TimeSpan.FromMinutes(10)) With {.EndTime = TimeSpan.FromMinutes(10)})

            Assert.Equal("Chapter 1", controller.Media.Chapters(0).Name)
            controller.SliceChapter(0, TimeSpan.FromMinutes(4))
            controller.SliceChapter(1, TimeSpan.FromMinutes(7))
            Assert.Equal({"Chapter 1", "Chapter 2", "Chapter 3"}, controller.Media.Chapters.Cast(Of MediaChapter).Select(Function(c) c.Name))
            Assert.Equal(1, controller.GetChapterAtTime(TimeSpan.FromMinutes(5)))
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() controller.SliceChapter(0, TimeSpan.FromMinutes(4)))

            ' A gap in the selection cannot be merged; neighbours can.
            controller.Selection.SetSelectedComponents({controller.Media.Chapters(0), controller.Media.Chapters(2)}, SelectionTypes.Replace)
            Assert.False(controller.CanMergeSelectedChapters())
            controller.Selection.SetSelectedComponents({controller.Media.Chapters(1), controller.Media.Chapters(2)}, SelectionTypes.Replace)
            controller.MergeSelectedChapters()

            Assert.Equal(2, controller.Media.Chapters.Count)
            Assert.Equal(TimeSpan.FromMinutes(10), controller.Media.Chapters(1).EndTime)
            Assert.Equal({controller.Media.Chapters(1)}, controller.Selection.GetSelectedComponents())
            Assert.Contains("loaded", listener.Events)
            Assert.Contains("added ", listener.Events)
            Assert.Contains("removed", listener.Events)
        End Sub

        <Fact>
        Public Sub Controller_NonContinuousMergeCheckLeavesTheChaptersAsTheyAre()
            Dim controller As New MediaEditController() With {.MergingNonContinuousChapters = True}
            controller.Load(New MediaInfo("talk.mpg", TimeSpan.FromMinutes(10)) With {.EndTime = TimeSpan.FromMinutes(10)})
            controller.SliceChapter(0, TimeSpan.FromMinutes(4))
            controller.SliceChapter(1, TimeSpan.FromMinutes(7))
            controller.Selection.SetSelectedComponents({controller.Media.Chapters(0), controller.Media.Chapters(2)}, SelectionTypes.Replace)

            Assert.True(controller.CanMergeSelectedChapters())
            Assert.True(controller.Media.Chapters(1).Enabled)
            Assert.Equal({"Chapter 1", "Chapter 2", "Chapter 3"}, controller.Media.Chapters.Cast(Of MediaChapter).Select(Function(c) c.Name))

            controller.MergeSelectedChapters()
            Assert.Equal(1, controller.Media.Chapters.Count)
            Assert.Equal(TimeSpan.FromMinutes(10), controller.Media.Chapters(0).EndTime)
        End Sub

        Private Class DraggableSlider
            Inherits SeperatedSliderBar
            Public Sub Drag(fromX As Integer, toX As Integer)
                OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, fromX, 25, 0))
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, toX, 25, 0))
                OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, toX, 25, 0))
            End Sub
        End Class

        <Fact>
        Public Sub Slider_DraggingTheThumbChangesItsValue()
            Using form As New Form(), slider As New DraggableSlider() With {.Size = New Size(200, 50)}
                form.Controls.Add(slider)
                slider.GuageItems.Add(New SeperatedGuageItem())
                form.Show()
                Dim changes As Integer = 0
                AddHandler slider.ValueChanged, Sub() changes += 1

                slider.Drag(10, 100)
                slider.Refresh()

                Assert.Equal(0.5F, slider.Value)
                Assert.Equal(1, changes)
                Assert.False(slider.Capture)
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() slider.Value = 1.5F)
            End Using
        End Sub

    End Class

End Namespace
