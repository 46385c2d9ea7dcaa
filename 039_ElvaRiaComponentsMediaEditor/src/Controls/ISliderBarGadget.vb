Namespace Controls

    ''' <summary>
    ''' One part of a SliderBar (gauge, columns, thumb...). Gadgets decorate one another: each
    ''' wraps its Decoratee and passes painting and hit testing down to it.
    ''' </summary>
    Public Interface ISliderBarGadget
        ReadOnly Property Decoratee() As ISliderBarGadget
        Property Control() As SliderBar
        Property Bounds() As Rectangle

        Sub Paint(ByVal e As SliderBarPaintEventArgs)
        Sub SuspendLayout()
        Sub ResumeLayout()
        Function GetMeasurer() As ISliderBarMeasurer
        ''' <summary>
        ''' Names the gadget under the point and the index of its item; Nothing and -1 when none.
        ''' </summary>
        Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer)
    End Interface

    ''' <summary>
    ''' A gadget that reacts to the SliderBar's mouse and focus events; it sets Handled to stop
    ''' the event reaching later handlers.
    ''' </summary>
    Public Interface ISliderBarEventHandler
        Sub HandleEvent(ByVal e As SliderBarEventsArgs)
    End Interface

    ''' <summary>
    ''' The gadget that gives the pixel range, within the control, that values map onto.
    ''' </summary>
    Public Interface ISliderBarMeasurer
        ReadOnly Property StartPosition() As Integer
        ReadOnly Property EndPosition() As Integer
    End Interface

    ''' <summary>
    ''' The SliderBar events passed to the gadgets.
    ''' </summary>
    Public Enum SliderBarEventNames
        MouseEnter
        MouseLeave
        MouseDown
        MouseUp
        MouseMove
        MouseWheel
        Click
        GotFocus
        LostFoucs
    End Enum

End Namespace
