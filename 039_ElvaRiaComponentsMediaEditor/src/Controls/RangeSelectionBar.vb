' Builds a range-selection bar from a SeperatedGuage with three items wrapped in a RangeSelector.
' The middle gauge item is drawn in a "selected" state between the range's start and end.
' RangeSelectorRangeChanged copies the selector's start and end values into the positions of items
' 1 and 2, so the highlighted band follows the thumbs. Events go to the selector before the gauge,
' and the designer-visible properties forward to one of the two gadgets.
Imports System.ComponentModel

Namespace Controls

    Public Class RangeSelectionBar

        ''' <summary>
        ''' Innermost gadget; items 1 and 2 track the range ends, so its item order must not change.
        ''' </summary>
        Private _guage As SeperatedGuage
        Private _rangeSelector As RangeSelector

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The gauge must exist before the selector, which receives it in its constructor and is
        ''' returned as the top of the gadget chain.
        ''' </summary>
        Protected Overrides Function CreateGadget() As ISliderBarGadget
            _guage = New SeperatedGuage(Nothing)

            InitializeGuage()

            _rangeSelector = New RangeSelector(_guage)

            _rangeSelector.StartThumb.Palette.Normal.Color = Color.Red
            _rangeSelector.EndThumb.Palette.Normal.Color = Color.Yellow

            ' Start 0 and end 1 match the item positions from InitializeGuage; the handlers are
            ' attached afterwards, so these assignments do not run RangeSelectorRangeChanged.
            _rangeSelector.StartValue = 0.0F
            _rangeSelector.EndValue = 1.0F

            AddHandler _rangeSelector.RangeChanged, AddressOf RangeSelectorRangeChanged
            AddHandler _rangeSelector.FousedThumbChanged, AddressOf RangeSelectorFousedThumbChanged

            Return _rangeSelector
        End Function

        ''' <summary>
        ''' Creates the three items: item 0 is normal from 0, item 1 is selected from the range
        ''' start and item 2 is normal from the range end. For example, with start 0.25 and end 0.75
        ''' the middle half uses the selected state. The order of the states matters because
        ''' GuagePalette reads States(0) and GuageSelctedPalette reads States(1).
        ''' </summary>
        Private Sub InitializeGuage()
            _guage.RoundRadius = 15

            Dim s As New SeperatedGuageState

            s.StateName = "normal"
            _guage.States.Add(s)

            s = New SeperatedGuageState
            s.StateName = "selected"
            _guage.States.Add(s)

            Dim item As New SeperatedGuageItem()
            item.State = "normal"
            item.Position = 0.0
            _guage.Items.Add(item)

            item = New SeperatedGuageItem()
            item.State = "selected"
            item.Position = 0.0
            _guage.Items.Add(item)


            item = New SeperatedGuageItem()
            item.State = "normal"
            item.Position = 1.0
            _guage.Items.Add(item)
        End Sub


        Private Sub RangeSelectorRangeChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.SuspendLayout()
            ' The Finally block makes sure ResumeLayout runs even if setting a position throws, so
            ' the suspension is never left open.
            Try
                ' The fixed indices 1 and 2 rely on the item order built in InitializeGuage.
                _guage.Items(1).Position = _rangeSelector.StartValue
                _guage.Items(2).Position = _rangeSelector.EndValue
            Finally
                Me.ResumeLayout()
            End Try
        End Sub

        Protected Overrides Function CreateController() As SliderBarController
            ' The range selector sees each event first; once it sets Handled, the gauge never
            ' receives that event.
            Dim handlers() As ISliderBarEventHandler = {_rangeSelector, _guage}
            Return New SliderBarController(handlers)
        End Function

        ''' <summary>
        ''' The default matches the radius set in InitializeGuage, so the designer saves only
        ''' changed values.
        ''' </summary>
        <Category("Guage")> _
        <DefaultValue(15)> _
        Public Property GuageRoundRadius() As Integer
            Get
                Return _guage.RoundRadius
            End Get
            Set(ByVal value As Integer)
                _guage.RoundRadius = value
            End Set
        End Property

        ''' <summary>
        ''' Content visibility makes the designer save the palette's own settings, since the
        ''' property itself cannot be replaced.
        ''' </summary>
        <Category("Guage")> _
        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property GuagePalette() As SeperatedGuagePalette
            Get
                Return _guage.States(0).Palette
            End Get
        End Property

        <Category("Guage")> _
        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property GuageSelctedPalette() As SeperatedGuagePalette
            Get
                Return _guage.States(1).Palette
            End Get
        End Property

        ''' <summary>
        ''' Padding here resolves to the four-field structure in this namespace.
        ''' </summary>
        <Category("Guage")> _
        Public Property GuageMargin() As Padding
            Get
                Return _guage.Margin
            End Get
            Set(ByVal value As Padding)
                _guage.Margin = value
            End Set
        End Property

        <Category("Range")> _
        <DefaultValue(GetType(Color), "Empty")> _
        Public Property RangeMaskColor() As Color
            Get
                Return _rangeSelector.MaskColor
            End Get
            Set(ByVal value As Color)
                _rangeSelector.MaskColor = value
            End Set
        End Property

        <Category("Range")> _
        <DefaultValue(GetType(Color), "Empty")> _
        Public Property RangeBorderColor() As Color
            Get
                Return _rangeSelector.BorderColor
            End Get
            Set(ByVal value As Color)
                _rangeSelector.BorderColor = value
            End Set
        End Property

        <Category("Range")> _
        <DefaultValue(1.0)> _
        Public Property Opacity() As Single
            Get
                Return _rangeSelector.Opacity
            End Get
            Set(ByVal value As Single)
                _rangeSelector.Opacity = value
            End Set
        End Property

        <Category("Range")> _
        Public Property RangeMargin() As Padding
            Get
                Return _rangeSelector.Margin
            End Get
            Set(ByVal value As Padding)
                _rangeSelector.Margin = value
            End Set
        End Property


        <Category("Range")> _
        <DefaultValue(0.0)> _
        Public Property StartValue() As Single
            Get
                Return _rangeSelector.StartValue
            End Get
            Set(ByVal value As Single)
                _rangeSelector.StartValue = value
            End Set
        End Property

        <Category("Range")> _
        <DefaultValue(1.0)> _
        Public Property EndValue() As Single
            Get
                Return _rangeSelector.EndValue
            End Get
            Set(ByVal value As Single)
                _rangeSelector.EndValue = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from the property grid; changes arrive through FousedThumbChanged.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Property FousedThumb() As RangeSelectorFousedThumb
            Get
                Return _rangeSelector.FousedThumb
            End Get
            Set(ByVal value As RangeSelectorFousedThumb)
                _rangeSelector.FousedThumb = value
            End Set
        End Property

        Public Event FousedThumbChanged As EventHandler
        ''' <summary>
        ''' Re-raises the selector's event with the bar as sender, so handlers see the control
        ''' rather than the inner gadget.
        ''' </summary>
        Private Sub RangeSelectorFousedThumbChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent FousedThumbChanged(Me, e)
        End Sub
    End Class
End Namespace
