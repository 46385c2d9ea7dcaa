' Holds the construction, loading, closing and control event handling of a video edit form that
' plays a recording and lets the user mark chapter split points. The constructor stores the tuner
' ID, source type and data path, and works out where the navigation overlay is drawn from the size
' of PlayerPanel. Load turns each navigation icon into a 15-frame animation set and then loads the
' saved chapterization. Step keys pick one of these sets and move the playback position, while
' fadeInTimer drives the overlay animation through PlayerPanel_Paint. Two timers keep the time
' labels, sliders and chapter highlight in step with the player, and the drag flags set by the
' slider mouse handlers control what they do. Closing stops every timer and saves the
' chapterization before the player and fadeInTimer are disposed in FormClosed.
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports ElvaRia.Admin.VideoEditDuration
Imports ElvaRia.Components
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.Configuration
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.LiveCaptionSync
Imports ElvaRia.Components.DVRUtility
Imports ElvaRia.Upload.Components
Imports ElvaRia.Res
Imports ElvaRia.DVDRIP.Base
Imports ElvaRia.Base

'This file should contain constructor, load and unload operations
'Put other operations into other parts of the file


Partial Public Class VideoEditFormForDirectShow
   Inherits System.Windows.Forms.Form

#Region "Properties"

 ''' <summary>
 ''' Returns the tuner ID passed to the constructor; there is no setter, so it cannot change for the
 ''' life of the form.
 ''' </summary>
 Public ReadOnly Property TunerFriendlyID() As Byte
   Get
     Return _tunerFriendly
   End Get
 End Property


 ''' <summary>
 ''' Cleared by the constructor; Load copies it into txtTitle only when it is not empty, so a caller
 ''' must set it after construction and before the form loads.
 ''' </summary>
 Public Property VideoTitle() As String


 Public Property OutputAddXMLFileIO() As IO.FileInfo

 Public Property CVOptimiseQueue() As OBLETRA.Utility.XmlDVROptimise.QItem



#End Region

   ''' <summary>
   ''' Source type passed to the constructor; it is stored here but not read in this file.
   ''' </summary>
   Private sourceType As Int32 = 0

   Private datafilePath As String = ""

   ''' <summary>
   ''' True between MouseDown and MouseUp on currentPosButton; updateSliderPositionTimer_Tick reads
   ''' it to follow the drag.
   ''' </summary>
   Private sliderDragState As Boolean = False
   ''' <summary>
   ''' True while chapterCurrentPosButton is held down; it also stops updatePlayerPositionTimer_Tick
   ''' from moving the chapter highlight during a drag.
   ''' </summary>
   Private chapterSliderDragState As Boolean = False

   Private currentChapterStart As Int64 = 0
   Private currentChapterEnd As Int64 = 0

   ''' <summary>
   ''' Holds the 15 animation frames (indices 0 to 14) that PlayerPanel_Paint draws; the key
   ''' handlers replace it with one entry of navigateFrameList.
   ''' </summary>
   Private currentFrames(14) As Bitmap
   ''' <summary>
   ''' State of the overlay animation in PlayerPanel_Paint: the phase (rising or falling), the frame
   ''' being drawn, and how many paints the last frame has been held.
   ''' </summary>
   Private fadedIn As Boolean = False
   Private imageIndex As Integer = 0
   Private fadedInPictyStayCount As Integer = 0

   ''' <summary>
   ''' Set once in the constructor from the panel size; they are not recalculated if the panel is
   ''' resized later.
   ''' </summary>
   Private NAVIGATE_PIC_TOP_POS_Y As Integer = 0
   Private NAVIGATE_PIC_LEFT_POS_X As Integer = 0

   ''' <summary>
   ''' Left edge of each slider button, recorded when a drag starts.
   ''' </summary>
   Private _currentPosBtnLastXPosition As Integer = 0
   Private _chapterCurrentPosBtnLastXPosition As Integer = 0

   ''' <summary>
   ''' Names of chapter items that have been given a custom name; the ItemCheck handler uses
   ''' IsCustomNamed so that unchecking keeps such names.
   ''' </summary>
   Private customNamedItems As New Hashtable

   Private _userCancellation As Boolean = False


   ''' <summary>
   ''' Constructor
   ''' </summary>
   ''' <param name="dataPath"></param>
   ''' <remarks></remarks>
   Public Sub New(ByVal dataPath As String, ByVal m_tunerFriendlyID As Byte _
                  , ByVal m_sourcetype As Int32 _
                  , Optional ByVal disableMetadataFields As Boolean = False)

      ' VideoTitle is cleared first so that Load leaves txtTitle untouched unless a caller
      ' supplies a title.
      Me.VideoTitle = String.Empty

      InitializeComponent()

      ' Read once here; Load uses it to show or hide the auto-segment menu item and panel.
      showAutoSegmentOption = CConfig.Library.EnableVideoEditAutoSegment

      _libraryDataPath = dataPath


      ' Starts True so the first check in the chapter list is treated as a user click; see
      ' ListViewChapterSplitTimes_ItemCheck.
      userClickedChapterSplitBox = True

      ' The positions below read PlayerPanel, so they must come after InitializeComponent has
      ' created it.
      Me.navigateFrameList = New ArrayList(8)
      ' The overlay starts at the panel's bottom edge, so its first frame is drawn below the
      ' visible area and then rises.
      Me.navigatePicLocationY = PlayerPanel.Height
      Me.NAVIGATE_PIC_TOP_POS_Y = PlayerPanel.Height - Me.NAVIGATE_PIC_HEIGHT
      ' The result is stored in an Integer, so the half pixel is rounded to even: a width of 400
      ' gives 200 - 23.5 = 176.5, which is stored as 176.
      Me.NAVIGATE_PIC_LEFT_POS_X = (PlayerPanel.Width / 2) - 23.5

      Me._showNavigateTooltip = New CBalloonToolTip

      Me._tunerFriendly = m_tunerFriendlyID
      Me.sourceType = m_sourcetype
      _userCancellation = False


      'disable metadata fields for my uploads
      ' these fields are not avaliable to my group users
      If disableMetadataFields Then
         ' Done last, after InitializeComponent has created the fields that this disables.
         Me.DisableVideoMetadataFields()
      End If
   End Sub

   ''' <summary>
   ''' Runs after FormClosing, so the timers are already stopped when the player is disposed; any
   ''' exception during cleanup is ignored.
   ''' </summary>
   Private Sub VideoEditFormForDirectShow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
      Try
         If Not player Is Nothing Then
            player.Dispose()
            player = Nothing
         End If
         If Not IsNothing(fadeInTimer) Then
            fadeInTimer.Enabled = False
            fadeInTimer.Dispose()
            fadeInTimer = Nothing
         End If
      Catch ex As Exception

      End Try
   End Sub

   ''' <summary>
   ''' Stops the three timers first, so that none of their Tick handlers touches the player while
   ''' the form is closing, and then saves the chapterization.
   ''' </summary>
   Private Sub VideoEditFormForDirectShow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
      Me.updateSliderPositionTimer.Stop()
      Me.updateSliderPositionTimer.Enabled = False

      Me.updatePlayerPositionTimer.Stop()
      Me.updatePlayerPositionTimer.Enabled = False

      Me.fadeInTimer.Stop()
      Me.fadeInTimer.Enabled = False

      SaveChapterization()
   End Sub

   ''' <summary>
   ''' Loading must add the frame sets before the key handlers run, because those handlers index
   ''' navigateFrameList directly.
   ''' </summary>
   Private Sub VideoEditFormForDirectShow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

      Me.fileList = Nothing

      Me.txtBroadcastDate.Text = DEFAULT_BROADCAST_DATE_MESSAGE

      PopulateRatings()

      Me.txtTitle.Select()
      Me.txtTitle.Focus()

      Me.BringToFront()


      ' Each icon at index n of navigateIconImageList becomes a 15-frame array through
      ' LoadBitmapFrames and is appended, so entry n of navigateFrameList comes from image n; the
      ' key handlers use entries 0 to 7.
      Dim newImage0 As New Bitmap(Me.navigateIconImageList.Images(0))
      Dim localArray00(14) As Bitmap
      LoadBitmapFrames(newImage0, localArray00)
      navigateFrameList.Add(localArray00)


      Dim newImage1 As New Bitmap(Me.navigateIconImageList.Images(1))
      Dim localArray01(14) As Bitmap
      LoadBitmapFrames(newImage1, localArray01)
      navigateFrameList.Add(localArray01)


      Dim newImage2 As New Bitmap(Me.navigateIconImageList.Images(2))
      Dim localArray02(14) As Bitmap
      LoadBitmapFrames(newImage2, localArray02)
      navigateFrameList.Add(localArray02)


      Dim newImage3 As New Bitmap(Me.navigateIconImageList.Images(3))
      Dim localArray03(14) As Bitmap
      LoadBitmapFrames(newImage3, localArray03)
      navigateFrameList.Add(localArray03)


      Dim newImage4 As New Bitmap(Me.navigateIconImageList.Images(4))
      Dim localArray04(14) As Bitmap
      LoadBitmapFrames(newImage4, localArray04)
      navigateFrameList.Add(localArray04)


      Dim newImage5 As New Bitmap(Me.navigateIconImageList.Images(5))
      Dim localArray05(14) As Bitmap
      LoadBitmapFrames(newImage5, localArray05)
      navigateFrameList.Add(localArray05)


      Dim newImage6 As New Bitmap(Me.navigateIconImageList.Images(6))
      Dim localArray06(14) As Bitmap
      LoadBitmapFrames(newImage6, localArray06)
      navigateFrameList.Add(localArray06)


      'Load frames
      Dim newImage7 As New Bitmap(Me.navigateIconImageList.Images(7))
      Dim frames7(14) As Bitmap
      LoadBitmapFrames(newImage7, frames7)
      navigateFrameList.Add(frames7)


      Dim newImage8 As New Bitmap(Me.navigateIconImageList.Images(8))
      Dim localArray08(14) As Bitmap
      LoadBitmapFrames(newImage8, localArray08)
      navigateFrameList.Add(localArray08)


      Dim newImage9 As New Bitmap(Me.navigateIconImageList.Images(9))
      Dim localArray09(14) As Bitmap
      LoadBitmapFrames(newImage9, localArray09)
      navigateFrameList.Add(localArray09)


      ' Chapterization is loaded after the frame sets and before the title and auto-segment
      ' controls are set up.
      LoadChapterization()

      If Not String.IsNullOrEmpty(Me.VideoTitle) Then
         Me.txtTitle.Text = Me.VideoTitle
      End If


      If showAutoSegmentOption Then
         Me.AutoSegMenuItem.Visible = True
         Me.pnlAutoSegment.Visible = True
     Else
         Me.AutoSegMenuItem.Visible = False
         Me.pnlAutoSegment.Visible = False
     End If

   End Sub

#Region "ListViewChapterSplitTimes"


   Private Sub ListViewChapterSplitTimes_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListViewChapterSplitTimes.ItemCheck

      ' ItemCheck is raised before the item's Checked value changes, so e.CurrentValue and
      ' e.NewValue decide the direction, and the other items still show their current state.
      If e.CurrentValue = CheckState.Unchecked And e.NewValue = CheckState.Checked Then

         ' When the flag is False, the check came from code: the renumbering is skipped and the
         ' flag is set back to True for the next click.
         If userClickedChapterSplitBox Then

            Dim previousItem As System.Windows.Forms.ListViewItem = Nothing

            ' The first row has nothing above it, so numbering starts at 1 and -1 stands for the
            ' missing previous item.
            If e.Index = 0 Then
               RenameAndDisplayChapterSplits(-1, 1, e.Index)
               Return
            End If

            ' Searches upward for the nearest checked item; its Tag holds that item's chapter
            ' number.
            For i As Integer = e.Index - 1 To 0 Step -1
               If ListViewChapterSplitTimes.Items(i).Checked Then

                  previousItem = ListViewChapterSplitTimes.Items(i)
                  Exit For

               End If
            Next

            If IsNothing(previousItem) Then
               ' No checked item above, so this becomes chapter 1.
               RenameAndDisplayChapterSplits(e.Index - 1, 1, e.Index)
            Else
               Dim previousItemIndex As Integer = CInt(previousItem.Tag)
               ' Numbers the item one after its nearest checked predecessor: if row 5 is checked
               ' and row 2 is the closest checked row with Tag 3, the call is (2, 4, 5).
               RenameAndDisplayChapterSplits(previousItem.Index(), previousItemIndex + 1, e.Index)
            End If

         Else

            userClickedChapterSplitBox = True

         End If

      ElseIf e.CurrentValue = CheckState.Checked And e.NewValue = CheckState.Unchecked Then

         Dim currentItem As System.Windows.Forms.ListViewItem = ListViewChapterSplitTimes.Items(e.Index)

         If Not IsNothing(currentItem) Then

            Dim currentItemIndex As Integer = CInt(currentItem.Tag)
            ' Custom names survive unchecking; default names are cleared.
            If Not IsCustomNamed(e.Index) Then
               ListViewChapterSplitTimes.Items(e.Index).Text = ""
            End If

            RenameAndHideChapterSplits(e.Index, currentItemIndex)

         End If

      End If

   End Sub

   'Highlight the row in the list(Listview) when the slider(SplitSlider) is clicked.
   Private Sub ListViewChapterSplitTimes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewChapterSplitTimes.SelectedIndexChanged

      Try
         ' SelectedIndexChanged also fires while a row is being deselected, so only a single
         ' selected row is acted on.
         If ListViewChapterSplitTimes.SelectedItems Is Nothing Then Exit Sub

         If ListViewChapterSplitTimes.SelectedItems.Count = 1 Then

            ' The second column holds the raw position in the same units as
            ' CurrentPositionIn100NanoSec; text that is not a number throws and is ignored by the
            ' Catch.
            Dim rawTime As Int64 = CLng(ListViewChapterSplitTimes.SelectedItems(0).SubItems(1).Text)

            ' Seeks the player before the chapter highlight is updated.
            player.CurrentPositionIn100NanoSec = rawTime

            Dim tempList As ChapterSplitTimesListView = DirectCast(sender, ChapterSplitTimesListView)
            Me.HighlightSelectedChapterByRowIndex(tempList.SelectedItems(0).Index)

         End If

      Catch ex As Exception

      End Try


   End Sub

#End Region

#Region "currentPosButton"


   'Possible focus issue: http://stackoverflow.com/questions/603181/handle-cursor-key-down-on-a-winforms-form
   Private Sub currentPosButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles currentPosButton.MouseDown

      ' Playback pauses while the button is dragged; MouseUp decides whether to resume.
      player.Pause()

      Me.sliderDragState = True

      ''Record the current button position
      _currentPosBtnLastXPosition = Me.currentPosButton.Left


   End Sub

   Private Sub currentPosButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles currentPosButton.MouseUp


      ' The toggle button reads "Pause" only when playback had been running, so play resumes only
      ' in that case.
      If Me.stateToggleButton.Text = "Pause" Then
         player.Play()
      End If

      Me.sliderDragState = False


      ' Forces PlayerPanel to repaint at once so the frame at the new position is shown.
      Me.PlayerPanel.Update()

   End Sub

   Private Sub currentPosButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles currentPosButton.KeyDown

      Try

         Dim validKey As Boolean = False

         If e.KeyCode = Keys.A _
            Or e.KeyCode = Keys.S _
            Or e.KeyCode = Keys.D _
            Or e.KeyCode = Keys.F _
            Or e.KeyCode = Keys.H _
            Or e.KeyCode = Keys.J _
            Or e.KeyCode = Keys.K _
         Or e.KeyCode = Keys.L Then
            validKey = True
         End If

         ' Each step key selects its own frame set from navigateFrameList so the overlay
         ' matches the key. A/L, S/K, D/J and F/H step by equal amounts back and forward.
         Select Case e.KeyCode
            ' A/L, S/K, D/J and F/H call LeftFrameNavigate with equal steps, A/L passing the
            ' largest; G toggles playback and Space inserts a split at the current position.
            Case Keys.A
               currentFrames = navigateFrameList(0)
               Me.LeftFrameNavigate(-600000000)
            Case Keys.S
               currentFrames = navigateFrameList(1)
               Me.LeftFrameNavigate(-100000000)
            Case Keys.D
               currentFrames = navigateFrameList(2)
               Me.LeftFrameNavigate(-ONE_HUNDRED_NANO_SECS)
            Case Keys.F
               currentFrames = navigateFrameList(3)
               Me.LeftFrameNavigate(-5000000)
            Case Keys.G
               Me.PlayerToggleStateChange()
            Case Keys.H
               currentFrames = navigateFrameList(4)
               Me.LeftFrameNavigate(5000000)
            Case Keys.J
               currentFrames = navigateFrameList(5)
               Me.LeftFrameNavigate(ONE_HUNDRED_NANO_SECS)
            Case Keys.K
               currentFrames = navigateFrameList(6)
               Me.LeftFrameNavigate(100000000)
            Case Keys.L
               currentFrames = navigateFrameList(7)
               Me.LeftFrameNavigate(600000000)
            Case Keys.Space
               Me.InsertSplit()
            Case Keys.B

            Case Keys.C

            Case Keys.E

            Case Keys.I

         End Select


      Catch ex As Exception
         Me.Log("Encountered an exception in currentPosButton_KeyDown." & vbCrLf & ex.ToString)
      End Try

   End Sub

   Private Sub currentPosButton_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles currentPosButton.KeyUp

   End Sub


#End Region

#Region "chapterCurrentPosButton"

   Private Sub chapterCurrentPosButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles chapterCurrentPosButton.KeyDown

      Try

         If e.KeyCode = Keys.A _
         Or e.KeyCode = Keys.S _
         Or e.KeyCode = Keys.D _
         Or e.KeyCode = Keys.F _
         Or e.KeyCode = Keys.H _
         Or e.KeyCode = Keys.J _
         Or e.KeyCode = Keys.K _
         Or e.KeyCode = Keys.L Then

            ' Step keys pause playback and set the toggle text to "Play", so a following MouseUp
            ' on either slider button will not resume playback.
            If Not IsNothing(player) Then
               player.Pause()
               stateToggleButton.Text = "Play"
            End If


         End If

         Select Case e.KeyCode
            Case Keys.A
               currentFrames = navigateFrameList(0)
               Me.LeftFrameNavigate(-600000000)
            Case Keys.S
               currentFrames = navigateFrameList(1)
               Me.LeftFrameNavigate(-100000000)
            Case Keys.D
               currentFrames = navigateFrameList(2)
               Me.LeftFrameNavigate(-ONE_HUNDRED_NANO_SECS)
            Case Keys.F
               currentFrames = navigateFrameList(3)
               Me.LeftFrameNavigate(-5000000)
            Case Keys.G
               Me.PlayerToggleStateChange()
            Case Keys.H
               currentFrames = navigateFrameList(4)
               Me.LeftFrameNavigate(5000000)
            Case Keys.J
               currentFrames = navigateFrameList(5)
               Me.LeftFrameNavigate(ONE_HUNDRED_NANO_SECS)
            Case Keys.K
               currentFrames = navigateFrameList(6)
               Me.LeftFrameNavigate(100000000)
            Case Keys.L
               currentFrames = navigateFrameList(7)
               Me.LeftFrameNavigate(600000000)
            Case Keys.Space
               Me.InsertSplit()
            Case Keys.B

            Case Keys.C

            Case Keys.E

            Case Keys.I

         End Select

      Catch ex As Exception
         Me.Log("Encountered an exception in chapterCurrentPosButton_KeyDown" _
            & vbNewLine & ex.ToString())
      End Try

   End Sub

   Private Sub chapterCurrentPosButton_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles chapterCurrentPosButton.KeyUp

   End Sub


   Private Sub chapterCurrentPosButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chapterCurrentPosButton.MouseDown

      ' Pauses playback and records where the chapter slider button started, in the same way as
      ' currentPosButton_MouseDown.
      player.Pause()

      Me.chapterSliderDragState = True

      ''Record the current button position
      _chapterCurrentPosBtnLastXPosition = Me.chapterCurrentPosButton.Left

   End Sub

   Private Sub chapterCurrentPosButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chapterCurrentPosButton.MouseUp


      ' Resumes only when the toggle text shows that playback was running before the drag.
      If Me.stateToggleButton.Text = "Pause" Then
         player.Play()
      End If

      Me.chapterSliderDragState = False

   End Sub

#End Region

#Region "LabelCurrentFrameFill"

   Private Sub LabelCurrentFrameFill_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelCurrentFrameFill.Click

      ' Focus moves to the slider button so that later key presses reach its KeyDown handler.
      Me.currentPosButton.Focus()

      Me.MoveSlider()

   End Sub

   Private Sub LabelCurrentFrameFill_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelCurrentFrameFill.MouseHover

      ' The Y value adds the label's offset to its group box offset, placing the tooltip relative
      ' to the form.
      Me.ShowNavigationToolTip(Me.grpVideoPreview.Location.Y + Me.LabelCurrentFrameFill.Location.Y)

   End Sub

   Private Sub LabelCurrentFrameFill_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelCurrentFrameFill.MouseLeave

      Me.HideNavigationToolTip()

   End Sub

#End Region

#Region "ChapterLabelCurrentFrameFill"

   Private Sub ChapterLabelCurrentFrameFill_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChapterLabelCurrentFrameFill.Click

      Me.chapterCurrentPosButton.Focus()

      Me.MoveChapterSlider()

   End Sub

#End Region

#Region "PlayerPanel"

   Private Sub PlayerPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PlayerPanel.Paint

      Try
         If Not player Is Nothing Then

            ' The video renderer is repainted on every paint; the overlay is drawn on top only
            ' while fadeInTimer is running.
            player.RepaintRenderer()

            If Me.fadeInTimer.Enabled Then

               Dim gObj As Graphics = e.Graphics

               If fadedIn = False Then

                  ' Once frame 14 is reached it is held: each paint redraws frame 14 and counts,
                  ' and on the 15th count the phase switches to falling without drawing.
                  If imageIndex >= 14 Then
                     imageIndex = 14
                     Me.fadedInPictyStayCount += 1
                     If Me.fadedInPictyStayCount = 15 Then
                        fadedIn = True
                        imageIndex = 14
                        Me.fadedInPictyStayCount = 0
                        Me.navigatePicLocationY = NAVIGATE_PIC_TOP_POS_Y
                        Return
                     End If
                  End If

                  ' The rising image stops at NAVIGATE_PIC_TOP_POS_Y, so it rises 5 pixels per
                  ' paint from the panel bottom until it sits NAVIGATE_PIC_HEIGHT above it.
                  If Me.navigatePicLocationY <= NAVIGATE_PIC_TOP_POS_Y Then
                     Me.navigatePicLocationY = NAVIGATE_PIC_TOP_POS_Y
                  End If

                  Dim drawImage As Bitmap = currentFrames(imageIndex)

                  gObj.DrawImage(drawImage, New Rectangle(Me.NAVIGATE_PIC_LEFT_POS_X, Me.navigatePicLocationY, drawImage.Width, drawImage.Height), 0, 0, drawImage.Width, drawImage.Height, GraphicsUnit.Pixel)

                  imageIndex += 1
                  navigatePicLocationY -= 5

               Else

                  ' When the falling phase reaches frame 0 the state is reset and the timer stops,
                  ' but frame 0 is still drawn on this paint.
                  If imageIndex <= 0 Then
                     imageIndex = 0
                     fadedIn = False
                     Me.navigatePicLocationY = PlayerPanel.Height
                     Me.fadeInTimer.Enabled = False
                  End If

                  Dim drawImage As Bitmap = currentFrames(imageIndex)

                  gObj.DrawImage(drawImage, New Rectangle(Me.NAVIGATE_PIC_LEFT_POS_X, Me.navigatePicLocationY, drawImage.Width, drawImage.Height), 0, 0, drawImage.Width, drawImage.Height, GraphicsUnit.Pixel)

                  ' The falling phase plays the frames backwards and moves the image down by 5
                  ' pixels per paint.
                  imageIndex -= 1
                  navigatePicLocationY += 5
               End If

            End If

         End If

      Catch ex As Exception
         Me.Log(ex.ToString)
      End Try


   End Sub

#End Region

#Region "fadeInTimer"

   Private Sub fadeInTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fadeInTimer.Tick

      ' Invalidates only the overlay rectangle, from its top position down the height of the
      ' picture, which covers every position the image passes through.
      Me.PlayerPanel.Invalidate(New System.Drawing.Rectangle(Me.NAVIGATE_PIC_LEFT_POS_X, Me.NAVIGATE_PIC_TOP_POS_Y, Me.NAVIGATE_PIC_WIDTH, Me.NAVIGATE_PIC_HEIGHT))

   End Sub

#End Region

#Region "updatePlayerPositionTimer"

   Private Sub updatePlayerPositionTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles updatePlayerPositionTimer.Tick

      Try

         ' While the chapter slider is being dragged, the highlight is left alone so that it does
         ' not jump with the player's position.
         If Not chapterSliderDragState Then  ''Avoid highlight the line when chapter slider is dragging.
            Me.HighlightSelectedChapter(player.CurrentPositionIn100NanoSec)
         End If

         ' The first three elements are used as hours, minutes and seconds.
         Dim currentTimeArray As String() = Me.TimeNotationInArray(player.CurrentPosition)

         currentHourLabel.Text = currentTimeArray(0)
         currentMinuteLabel.Text = currentTimeArray(1)
         currentSecondLabel.Text = currentTimeArray(2)

      Catch ex As Exception

      End Try

      ' Refreshed outside the Try so the labels repaint even when the update above failed.
      currentHourLabel.Refresh()
      currentMinuteLabel.Refresh()
      currentSecondLabel.Refresh()

   End Sub

#End Region

#Region "updateSliderPositionTimer"

   Private Sub updateSliderPositionTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles updateSliderPositionTimer.Tick
      Try
         ' A drag on the main slider takes precedence over a chapter-slider drag. Each drag branch
         ' moves its slider from the mouse and passes False for one of UpdateSlider's flags; with
         ' no drag, both flags are True.
         If Me.sliderDragState Then
            Me.MoveSlider()
            Me.UpdateSlider(player.CurrentPositionIn100NanoSec, False, True)
         ElseIf Me.chapterSliderDragState Then
            Me.MoveChapterSlider()
            Me.UpdateSlider(player.CurrentPositionIn100NanoSec, True, False)
         Else
            Me.UpdateSlider(player.CurrentPositionIn100NanoSec, True, True)
         End If
      Catch ex As Exception
      End Try

   End Sub

#End Region

End Class
