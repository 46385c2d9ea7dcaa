' Decorates a slider bar gadget with a range held by two thumbs, painting a tinted, bordered band
' between them and exposing the range as StartValue and EndValue. Each thumb's ValueChanged goes
' through ThumbValueChanged, which pushes the other thumb so start is not left above end, repaints
' the affected area and raises RangeChanged. The StartValue and EndValue setters raise the shared
' _rangeChangedLocked flag while they move both thumbs, so the nested thumb changes raise nothing
' and a single RangeChanged follows. Painting, hit testing and input handling all try the start
' thumb before the end thumb, and FousedThumb records which thumb took the last handled
' mouse-down.
Imports System.Drawing
Imports System.ComponentModel
Imports System.Drawing.Design

Namespace Controls

''' <summary>
''' The thumb of a RangeSelector that the keyboard and wheel move.
''' </summary>
Public Enum RangeSelectorFousedThumb
  Start
  [End]
End Enum

#Region " Main control "

Public Class RangeSelector
  Inherits SliderBarGadget
  Implements ISliderBarEventHandler
  Implements ISliderBarMeasurer

#Region " Public "

  ''' <summary>
  ''' The thumbs start with no slider bar; the Control setter hands them one later. Both share one
  ''' ValueChanged handler, which tells them apart by sender.
  ''' </summary>
  Public Sub New(ByVal decoratee As ISliderBarGadget)
    MyBase.New(decoratee)
    _startThumb = New Thumb(Nothing)
    _endThumb = New Thumb(Nothing)
    AddHandler _startThumb.ValueChanged, AddressOf ThumbValueChanged
    AddHandler _endThumb.ValueChanged, AddressOf ThumbValueChanged
  End Sub

  ''' <summary>
  ''' Setting the value it already holds raises no FousedThumbChanged.
  ''' </summary>
  Private _fousedThumb As RangeSelectorFousedThumb = RangeSelectorFousedThumb.Start
  Public Property FousedThumb() As RangeSelectorFousedThumb
    Get
      Return _fousedThumb
    End Get
    Set(ByVal value As RangeSelectorFousedThumb)
      If Not Object.Equals(value, _fousedThumb) Then
        _fousedThumb = value
        RaiseEvent FousedThumbChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  Public Event FousedThumbChanged As EventHandler

  Private _startThumb As Thumb
  ''' <summary>
  ''' The start thumb of the range selector
  ''' </summary>
  Public ReadOnly Property StartThumb() As Thumb
    Get
      Return _startThumb
    End Get
  End Property

  ''' <summary>
  ''' Occurs when either the start value or the end value changes
  ''' </summary>
  Public Event RangeChanged As EventHandler

  ''' <summary>
  ''' True while the StartValue or EndValue setter is moving thumbs, so the OnRangeChanged calls
  ''' made from ThumbValueChanged are swallowed and the setter raises one event once both thumbs are
  ''' placed.
  ''' </summary>
  Private _rangeChangedLocked As Boolean = False
  ''' <summary>
  ''' Raises the RangeChanged event
  ''' </summary>
  Protected Overridable Overloads Sub OnRangeChanged(ByVal e As EventArgs)
    If Not _rangeChangedLocked Then
      RaiseEvent RangeChanged(Me, e)
    End If
  End Sub

  ''' <summary>
  ''' Keeps start at or below end after either thumb moves. Example: start moved to 0.8 while end is
  ''' 0.6, so end is set to 0.8; any nested call for the end thumb finds the pair ordered and moves
  ''' nothing.
  ''' </summary>
  Private Sub ThumbValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim dirtyRegion As New Region(RangeBounds)
    If Object.Equals(sender, _startThumb) Then
      If EndThumb.Value < StartThumb.Value Then
        EndThumb.Value = StartThumb.Value
        dirtyRegion.Union(EndThumb.ThumbBounds)
      End If

    Else
      If StartThumb.Value > EndThumb.Value Then
        StartThumb.Value = EndThumb.Value
        dirtyRegion.Union(StartThumb.ThumbBounds)
      End If
    End If
    ' Adds the band as it stands after any push, so the repainted area covers the band and the
    ' pushed thumb.
    dirtyRegion.Union(RangeBounds)
    InvalidateControl(dirtyRegion)
    ' Region holds a GDI+ resource, so it is disposed as soon as the invalidation has used it.
    dirtyRegion.Dispose()
    OnRangeChanged(EventArgs.Empty)
  End Sub

  Private _endThumb As Thumb
  ''' <summary>
  ''' The end thumb of the range selector
  ''' </summary>
  Public ReadOnly Property EndThumb() As Thumb
    Get
      Return _endThumb
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the slider bar that the control is painted on
  ''' </summary>
  Public Overloads Overrides Property Control() As SliderBar
    Get
      Return MyBase.Control
    End Get
    Set(ByVal value As SliderBar)
      'Set the thumbs control
      _startThumb.Control = value
      ' The thumbs get the slider bar before the base does, so all three paint on the same
      ' control.
      _endThumb.Control = value
      MyBase.Control = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the gadget boundaries
  ''' </summary>
  Public Overloads Overrides Property Bounds() As System.Drawing.Rectangle
    Get
      Return MyBase.Bounds
    End Get
    Set(ByVal value As System.Drawing.Rectangle)
      MyBase.Bounds = value
      ' Any bounds change spreads the thumbs over the new client area.
      SetThumbsBounds()
    End Set
  End Property

  ''' <summary>
  ''' Both thumbs are given the same full client area as their bounds.
  ''' </summary>
  Private Sub SetThumbsBounds()
    SuspendLayout()
    StartThumb.Bounds = ClientBounds
    EndThumb.Bounds = ClientBounds
    ResumeLayout()
  End Sub

  Private _margin As New Padding
  ''' <summary>
  ''' Gets or sets the space between the range bounds and the client area
  ''' </summary>
  Public Property Margin() As Padding
    Get
      Return _margin
    End Get
    Set(ByVal value As Padding)
      _margin = value
      SetThumbsBounds()
      ' The whole gadget is invalidated because a new margin moves both the client area and the
      ' band.
      InvalidateControl(Bounds)
    End Set
  End Property

  Friend ReadOnly Property ClientBounds() As Rectangle
    Get
      ' Example: Bounds 0,0,100,20 with margin 5 on each side gives 5,5,90,10; margins wider than
      ' the bounds clamp the size to 0 rather than going negative.
      Dim left As Integer = Bounds.Left + Margin.Left
      Dim top As Integer = Bounds.Top + Margin.Top
      Dim width As Integer = Bounds.Width - Margin.Left - Margin.Right
      If width < 0 Then width = 0
      Dim height As Integer = Bounds.Height - Margin.Top - Margin.Bottom
      If height < 0 Then height = 0
      Return New Rectangle(left, top, width, height)
    End Get
  End Property

  Private ReadOnly Property RangeBounds() As Rectangle
    Get
      ' With no slider bar there is nothing to measure against, and PaintRange treats the empty
      ' rectangle as "draw nothing".
      If Not Control Is Nothing Then
        Dim startPosition As Integer = Control.MeasureStartPosition
        Dim endPosition As Integer = Control.MeasureEndPosition
        Dim clientArea As Rectangle = ClientBounds
        ' A value of 0 maps to the measure start and 1 to the measure end. Example: span 10 to
        ' 210, values 0.25 and 0.75 give pixels 60 and 160, a band 100 wide.
        Dim startPixel As Integer = CInt(startPosition + (endPosition - startPosition) * StartValue)
        Dim endPixel As Integer = CInt(startPosition + (endPosition - startPosition) * EndValue)
        Return New Rectangle(startPixel, clientArea.Top, endPixel - startPixel, clientArea.Height)
      Else : Return Rectangle.Empty
      End If
    End Get
  End Property

  Private _maskColor As Color = Color.Empty
  Public Property MaskColor() As Color
    Get
      Return _maskColor
    End Get
    Set(ByVal value As Color)
      If Not Object.Equals(_maskColor, value) Then
        _maskColor = value
        InvalidateControl(ClientBounds)
      End If
    End Set
  End Property

  Private _borderColor As Color = Color.Empty
  Public Property BorderColor() As Color
    Get
      Return _borderColor
    End Get
    Set(ByVal value As Color)
      If Not Object.Equals(_borderColor, value) Then
        _borderColor = value
        InvalidateControl(ClientBounds)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Scales only the alpha of the mask fill; the border is drawn with BorderColor as given.
  ''' </summary>
  Private _opacity As Single = 1.0F
  Public Property Opacity() As Single
    Get
      Return _opacity
    End Get
    Set(ByVal value As Single)
      If value <> _opacity Then
        ' Only checked when the value differs, so out-of-range input throws before anything is
        ' stored or repainted.
        If value < 0.0F Or value > 1.0F Then Throw New ArgumentOutOfRangeException("Value", value, "Opacity must be from 0.0 - 1.0")
        _opacity = value
        InvalidateControl(ClientBounds)
      End If
    End Set
  End Property

  Public Property StartValue() As Single
    Get
      Return StartThumb.Value
    End Get
    Set(ByVal value As Single)
      If Not value = StartValue Then

        ' Old band is captured before any thumb moves, so the invalidated region covers both the
        ' old and the new band.
        _rangeChangedLocked = True
        Dim dirtyRegion As New Region(RangeBounds)
        ' End is pushed first so that, once start moves, ThumbValueChanged finds the pair already
        ' ordered.
        If value > EndThumb.Value Then
          EndThumb.Value = value
        End If
        StartThumb.Value = value
        dirtyRegion.Union(RangeBounds)
        InvalidateControl(dirtyRegion)
        dirtyRegion.Dispose()
        _rangeChangedLocked = False
        OnRangeChanged(EventArgs.Empty)
      End If
    End Set
  End Property

  Public Property EndValue() As Single
    Get
      Return EndThumb.Value
    End Get
    Set(ByVal value As Single)
      If Not value = EndValue Then
        _rangeChangedLocked = True
        Dim dirtyRegion As New Region(RangeBounds)
        ' Start is pulled down first, mirroring StartValue, so the end thumb's change finds the
        ' pair ordered.
        If value < StartThumb.Value Then
          StartThumb.Value = value
        End If
        EndThumb.Value = value
        dirtyRegion.Union(RangeBounds)
        InvalidateControl(dirtyRegion)
        dirtyRegion.Dispose()
        _rangeChangedLocked = False
        OnRangeChanged(EventArgs.Empty)
      End If
    End Set
  End Property

  Public Overrides Sub Paint(ByVal e As SliderBarPaintEventArgs)
    MyBase.Paint(e)
    ' The band goes over the base, and the start thumb is painted last so it sits on top where the
    ' thumbs overlap, matching hit testing, which tries it first.
    PaintRange(e)
    _endThumb.Paint(e)
    _startThumb.Paint(e)
  End Sub

  Private Sub PaintRange(ByVal e As SliderBarPaintEventArgs)
    Dim rangeRect As Rectangle = Me.RangeBounds
    If Object.Equals(rangeRect, Rectangle.Empty) Then Return
    ' GDI+ DrawRectangle covers one pixel more than the width and height, so shrinking keeps the
    ' border inside the band: a 100-wide band draws an outline exactly 100 pixels across.
    rangeRect.Width -= 1
    rangeRect.Height -= 1
    ' Color.Empty for MaskColor or BorderColor turns that part of the drawing off.
    If Not Object.Equals(MaskColor, Color.Empty) Then
      ' Example: Opacity 0.5 gives CInt(127.5), which rounds to 128.
      Dim maskAlpha As Integer = CInt(255.0F * Opacity)
      Dim maskBrush As New SolidBrush(Color.FromArgb(maskAlpha, MaskColor))
      e.Graphics.FillRectangle(maskBrush, rangeRect)
      maskBrush.Dispose()
    End If

    If Not Object.Equals(BorderColor, Color.Empty) Then
      Dim borderPen As New Pen(BorderColor)
      e.Graphics.DrawRectangle(borderPen, rangeRect)
      borderPen.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' A start-thumb hit keeps whatever name and index it set; an end-thumb hit always reports index
  ''' 1. The point goes to the base gadget only when neither thumb claims it, which relies on name
  ''' arriving as Nothing.
  ''' </summary>
  Public Overrides Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
    _startThumb.GetGadgetFromPoint(x, y, name, index)
    If name Is Nothing Then
      _endThumb.GetGadgetFromPoint(x, y, name, index)
      If Not name Is Nothing Then
        index = 1
        Return
      End If
      MyBase.GetGadgetFromPoint(x, y, name, index)
    End If
  End Sub

  ''' <summary>
  ''' The end thumb sees the event only if the start thumb left it unhandled; an event neither thumb
  ''' handles comes back with Handled unchanged.
  ''' </summary>
  Private Sub HandleEvent(ByVal e As SliderBarEventsArgs) Implements ISliderBarEventHandler.HandleEvent
    StartThumb.HandleEvent(e)
    If e.Handled Then
      If e.EventName = SliderBarEventNames.MouseDown Then FousedThumb = RangeSelectorFousedThumb.Start
      Return
    End If
    EndThumb.HandleEvent(e)
    If e.Handled Then
      If e.EventName = SliderBarEventNames.MouseDown Then FousedThumb = RangeSelectorFousedThumb.End
      Return
    End If
  End Sub

  ''' <summary>
  ''' Smaller of the two thumbs' end positions, paired with the larger start position below, yields
  ''' the span both thumbs allow. Example: thumbs measuring 5 to 195 and 8 to 190 give 8 to 190.
  ''' </summary>
  Public ReadOnly Property EndPosition() As Integer Implements ISliderBarMeasurer.EndPosition
    Get
      Dim startThumbEndPosition As Integer = _startThumb.EndPosition
      Dim endThumbEndPosition As Integer = _endThumb.EndPosition
      If startThumbEndPosition <= endThumbEndPosition Then
        Return startThumbEndPosition
      Else : Return endThumbEndPosition
      End If
    End Get
  End Property

  Public ReadOnly Property StartPosition() As Integer Implements ISliderBarMeasurer.StartPosition
    Get
      Dim startThumbStartPosition As Integer = _startThumb.StartPosition
      Dim endThumbStartPosition As Integer = _endThumb.StartPosition
      If startThumbStartPosition >= endThumbStartPosition Then
        Return startThumbStartPosition
      Else : Return endThumbStartPosition
      End If
    End Get
  End Property

#End Region

End Class

#End Region

End Namespace
