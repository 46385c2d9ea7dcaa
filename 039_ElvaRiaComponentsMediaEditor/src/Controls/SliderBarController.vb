' Carries one slider-bar input event through a fixed, ordered list of handlers. Each handler may
' add areas to a shared repaint region and can end the dispatch by setting Handled.
Namespace Controls

    Public Class SliderBarEventsArgs
        Private _event As SliderBarEventNames
        Private _eventArgs As EventArgs
        ''' <summary>
        ''' Starts empty; handlers union the areas that need repainting into it.
        ''' </summary>
        Private _region As Region
        Private _handled As Boolean

        Public Sub New(ByVal name As SliderBarEventNames, ByVal eventArgs As EventArgs)
            _event = name
            _eventArgs = eventArgs
            _region = New Region()
            _region.MakeEmpty()
            _handled = False
        End Sub

        Public ReadOnly Property EventName() As SliderBarEventNames
            Get
                Return _event
            End Get
        End Property

        Public ReadOnly Property EventArgs() As EventArgs
            Get
                Return _eventArgs
            End Get
        End Property

        Public ReadOnly Property UpdatingRegion() As Region
            Get
                Return _region
            End Get
        End Property

        Public Property Handled() As Boolean
            Get
                Return _handled
            End Get
            Set(ByVal value As Boolean)
                _handled = value
            End Set
        End Property
    End Class

    Public Class SliderBarController
        Private _handlers As ISliderBarEventHandler()

        Public Sub New(ByVal handlers() As ISliderBarEventHandler)
            ' Cloning keeps the routing order fixed even if the caller later changes its array;
            ' Clone returns Object, and the implicit conversion turns it back into an array.
            _handlers = handlers.Clone()
        End Sub

        Public Sub HandleEvent(ByVal args As SliderBarEventsArgs)
            ' Handlers run in array order; the first one to set Handled ends the dispatch, and
            ' later ones never see the event.
            For Each handler As ISliderBarEventHandler In _handlers
                handler.HandleEvent(args)
                If args.Handled Then
                    Return
                End If
            Next
        End Sub
    End Class
End Namespace
