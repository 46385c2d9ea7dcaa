' Provides the base of a decorator chain of slider-bar gadgets, where each gadget wraps the one
' below it. By default the gadget passes the control, bounds, painting and hit-testing down to its
' decoratee, and subclasses override these to add their own layer. SliderBarPaintEventArgs adds a
' selection frame that a gadget can report while painting. SuspendLayout and ResumeLayout keep a
' counter that holds back invalidation during batched changes.
Namespace Controls

    Public Class SliderBarPaintEventArgs
        Inherits PaintEventArgs

        ''' <summary>
        ''' Stays Empty unless a gadget sets it during Paint.
        ''' </summary>
        Private _selectionFrame As Rectangle


        Public Sub New(ByVal graphics As Graphics, ByVal clipRect As Rectangle)
            MyBase.New(graphics, clipRect)
            _selectionFrame = Rectangle.Empty
        End Sub

        Public Property SelectionFrame() As Rectangle
            Get
                Return _selectionFrame
            End Get
            Set(ByVal value As Rectangle)
                _selectionFrame = value
            End Set
        End Property

    End Class

    Public Class SliderBarGadget
        Implements ISliderBarGadget

        Private _decoratee As ISliderBarGadget
        Private _control As SliderBar
        Private _bounds As Rectangle

        Private _suspendCount As Integer = 0

        Public Sub New(ByVal decoratee As ISliderBarGadget)
            _decoratee = decoratee
        End Sub

        Public Overridable ReadOnly Property Decoratee() As ISliderBarGadget Implements ISliderBarGadget.Decoratee
            Get
                Return _decoratee
            End Get
        End Property

        Public Overridable Property Control() As SliderBar Implements ISliderBarGadget.Control
            Get
                Return _control
            End Get
            Set(ByVal value As SliderBar)
                ' The value is passed to the decoratee as well, so assigning the top gadget
                ' reaches the gadgets below through their own setters.
                _control = value
                If Decoratee IsNot Nothing Then
                    Decoratee.Control = value
                End If
            End Set
        End Property

        Public Overridable Property Bounds() As Rectangle Implements ISliderBarGadget.Bounds
            Get
                Return _bounds
            End Get
            Set(ByVal value As Rectangle)
                ' The decoratee gets the same bounds, so the layers cover the same area.
                _bounds = value
                If Decoratee IsNot Nothing Then
                    Decoratee.Bounds = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only delegates by default; overrides that call MyBase.Paint first, as PartitionColumns
        ''' does, draw on top of the layers below.
        ''' </summary>
        Public Overridable Sub Paint(ByVal e As SliderBarPaintEventArgs) Implements ISliderBarGadget.Paint
            If Decoratee IsNot Nothing Then
                Decoratee.Paint(e)
            End If
        End Sub

        ''' <summary>
        ''' Invalidates the whole gadget bounds rather than the given region, and does nothing while
        ''' layout is suspended or before a control is assigned.
        ''' </summary>
        Protected Sub InvalidateControl(ByVal region As Region)
            If (_suspendCount = 0) And (Control IsNot Nothing) Then
                Control.Invalidate(Bounds)
            End If
        End Sub

        ''' <summary>
        ''' Wraps the rectangle in a temporary region, which Using disposes once the call returns.
        ''' </summary>
        Protected Sub InvalidateControl(ByVal rect As Rectangle)
            If Control IsNot Nothing Then
                Using updateRegion As New Region(rect)
                    InvalidateControl(updateRegion)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The invalidation goes through only when the count is back at zero, so two suspends need
        ''' two resumes before the control repaints; extra resumes at zero are ignored.
        ''' </summary>
        Public Sub ResumeLayout() Implements ISliderBarGadget.ResumeLayout
            If _suspendCount > 0 Then
                _suspendCount -= 1
                InvalidateControl(Bounds)
            End If
        End Sub

        Public Sub SuspendLayout() Implements ISliderBarGadget.SuspendLayout
            _suspendCount += 1
        End Sub

        ''' <summary>
        ''' Returns the nearest gadget down the chain, starting with this one, that also implements
        ''' ISliderBarMeasurer, or Nothing if no gadget does.
        ''' </summary>
        Public Function GetMeasurer() As ISliderBarMeasurer Implements ISliderBarGadget.GetMeasurer
            If TypeOf Me Is ISliderBarMeasurer Then
                Return Me
            ElseIf Decoratee IsNot Nothing Then
                Return Decoratee.GetMeasurer()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The end of the chain reports no gadget, with name Nothing and index -1.
        ''' </summary>
        Public Overridable Sub GetGadgetFromPoint(ByVal x As Integer, ByVal y As Integer, ByRef name As String, ByRef index As Integer) Implements ISliderBarGadget.GetGadgetFromPoint
            If Decoratee IsNot Nothing Then
                Decoratee.GetGadgetFromPoint(x, y, name, index)
            Else
                name = Nothing
                index = -1
            End If
        End Sub
    End Class
End Namespace
