' Turns a PictureBox into a three-state button drawn from one vertical image strip.
' InitializeImageList cuts the strip into one bitmap per available state, keyed by the state's
' name, and OnPaint draws the bitmap for the current state. Mouse events move the state between
' Normal, MouseHover and Activated. Once Activated, the button stays that way while
' KeepActivatedState is set. The cut bitmaps belong to the control and are disposed on
' re-initialization and on disposal.
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Class ImageButton
    Inherits PictureBox

    ''' <summary>
    ''' Single-bit values let AvailableStates hold any mix. A combined value such as 3 has no image
    ''' key, so it paints through the base class.
    ''' </summary>
    <Flags()> _
    Public Enum ImageButtonStates
        Normal = 1
        Activated = 2
        MouseHover = 4
    End Enum

    Private buttonImageList As Dictionary(Of String, Image)

    Private buttonCurrentState As ImageButtonStates = ImageButtonStates.Normal
    Public Property KeepActivatedState As Boolean
    Public Property AvailableStates As ImageButtonStates
    Public Property CurrentState As ImageButtonStates
        Get
            Return buttonCurrentState
        End Get
        Set(value As ImageButtonStates)
            SetButtonState(value)
        End Set
    End Property

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' enable DoubleBuffered to reduce flicker
        Me.DoubleBuffered = True
        AvailableStates = ImageButtonStates.Normal Or ImageButtonStates.Activated Or ImageButtonStates.MouseHover
        KeepActivatedState = True
        AddHandler Me.Disposed, Sub(sender As Object, e As EventArgs) ClearImageList()
    End Sub

    Public Sub InitializeImageList(ByVal sourceImage As Image, ByVal stdHeight As Integer)
        ClearImageList()

        buttonImageList = New Dictionary(Of String, Image)

        ' Enum.GetValues yields Normal, Activated, MouseHover; a state not in AvailableStates gets
        ' no image.
        For Each state As ImageButtonStates In [Enum].GetValues(GetType(ImageButtonStates))
            If (AvailableStates And state) > 0 Then
                buttonImageList.Add(state.ToString, GetPartialImage(sourceImage, stdHeight, state))
            End If
        Next

        ' If the state is already Normal, SetButtonState changes nothing and does not invalidate.
        CurrentState = ImageButtonStates.Normal
    End Sub

    ''' <summary>
    ''' Row of each state in the strip, top to bottom: Normal 0, MouseHover 1, Activated 2; any
    ''' other value uses row 0.
    ''' </summary>
    Protected Overridable Function GetPartialPostion(state As ImageButtonStates) As Integer
        If state = ImageButtonStates.Normal Then
            Return 0
        ElseIf state = ImageButtonStates.MouseHover Then
            Return 1
        ElseIf state = ImageButtonStates.Activated Then
            Return 2
        Else
            Return 0
        End If
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        CurrentState = ImageButtonStates.Activated
    End Sub

    Protected Overrides Sub OnMouseHover(ByVal e As System.EventArgs)
        MyBase.OnMouseHover(e)

        ' With KeepActivatedState set, an Activated button ignores hover, release and leave; only
        ' assigning CurrentState moves it out of Activated.
        If Not KeepActivatedState OrElse (CurrentState And ImageButtonStates.Activated) = 0 Then
            CurrentState = ImageButtonStates.MouseHover
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If Not KeepActivatedState OrElse (CurrentState And ImageButtonStates.Activated) = 0 Then
            CurrentState = ImageButtonStates.MouseHover
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)

        If Not KeepActivatedState OrElse (CurrentState And ImageButtonStates.Activated) = 0 Then
            CurrentState = ImageButtonStates.Normal
        End If
    End Sub

    Private Function GetPartialImage(ByVal sourceImage As Image, ByVal stdHeight As Integer, ByVal state As ImageButtonStates) As Image
        Dim stdVPosition As Integer = GetPartialPostion(state)
        ' Example: with stdHeight 24, Activated uses row 2, so the slice starts at y 48 and is 24
        ' pixels tall across the full strip width.
        Dim sourceLoc As New Rectangle(0, stdHeight * stdVPosition, sourceImage.Width, stdHeight)
        Dim destLoc As New Rectangle(0, 0, sourceImage.Width, stdHeight)

        Dim destImage As New Bitmap(destLoc.Width, destLoc.Height)
        Using g As Graphics = Graphics.FromImage(destImage)
            g.DrawImage(sourceImage, destLoc, sourceLoc, GraphicsUnit.Pixel)
        End Using

        Return destImage
    End Function

    ''' <summary>
    ''' Disposes each cut bitmap before emptying the dictionary; errors are written to the console,
    ''' so disposal never throws.
    ''' </summary>
    Private Sub ClearImageList()
        Try
            If Not buttonImageList Is Nothing Then
                For Each imageItem As KeyValuePair(Of String, Image) In buttonImageList
                    Try
                        imageItem.Value.Dispose()
                    Catch ex As Exception
                        Console.WriteLine(ex.ToString)
                    End Try
                Next

                buttonImageList.Clear()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SetButtonState(newState As ImageButtonStates)
        ' A new state is accepted only if it shares a bit with AvailableStates and differs from
        ' the current state, so a repaint is requested only on a real change.
        If (AvailableStates And newState) > 0 AndAlso Not buttonCurrentState = newState Then
            buttonCurrentState = newState
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
        Dim stateKey As String = buttonCurrentState.ToString

        ' Falls back to the base paint before InitializeImageList runs, or when the state has no
        ' cut image.
        If Not buttonImageList Is Nothing AndAlso buttonImageList.ContainsKey(stateKey) Then
            pe.Graphics.DrawImage(buttonImageList(stateKey), Point.Empty)
        Else
            MyBase.OnPaint(pe)
        End If
    End Sub

End Class
