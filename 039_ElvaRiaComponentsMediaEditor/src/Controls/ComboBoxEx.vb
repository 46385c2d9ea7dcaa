' Extends ComboBox so the highlighted row of the open dropdown shows a delete image, and clicking
' that image removes the item. WndProc picks the dropdown's window handle out of one message and
' attaches NativeDropdown to it. NativeDropdown then turns mouse-up messages into calls to
' DropdownMouseUp. OnDrawItem records the highlighted row's index and image rectangle in
' _hoverIndex and _deleteRect, which DropdownMouseUp tests and then clears. During a removal,
' _changingLinkedSelection suppresses SelectedIndexChanged; the event is raised once afterward if
' the index differs from the one seen when the list opened.
Option Strict On

Imports System.Runtime.InteropServices


Namespace Controls
    Public Class ComboBoxEx
        Inherits ComboBox
        ''' <summary>
        ''' Sequential layout with fields in left, top, right, bottom order, so the class can be
        ''' passed to the native InvalidateRect declared below.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Private Class COMRECT

            Public left As Integer
            Public top As Integer

            Public right As Integer
            Public bottom As Integer

            Public Sub New()
            End Sub

            Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
                Me.left = left
                Me.top = top
                Me.right = right
                Me.bottom = bottom
            End Sub

            ''' <summary>
            ''' Converts a size to far edges: x 10, y 20, width 30 and height 40 give right 40 and
            ''' bottom 60.
            ''' </summary>
            Public Shared Function FromXYWH(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As COMRECT
                Return New COMRECT(x, y, x + width, y + height)
            End Function

            Public Overrides Function ToString() As String
                Return "Left = " & left.ToString() & " Top " & top.ToString() & " Right = " & right.ToString() & " Bottom = " & bottom.ToString()
            End Function
        End Class

        Private _dropdownHandle As IntPtr = IntPtr.Zero

        ''' <summary>
        ''' Created together with the control, but attached to a native window only once WndProc
        ''' sees the dropdown handle.
        ''' </summary>
        Private _dropdown As New NativeDropdown(Me)

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Class NativeDropdown
            Inherits NativeWindow

            Private _owner As ComboBoxEx

            Public Sub New(ByVal owner As ComboBoxEx)
                _owner = owner
            End Sub

            ''' <summary>
            ''' Messages it handles are not passed on; all others go to the default window
            ''' procedure.
            ''' </summary>
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim Handled As Boolean = False
                Select Case m.Msg
                    Case 512 'mouse move
                        Handled = Me.WmMouseMove(m)
                    Case 514 'mouse up
                        Handled = Me.WmMouseUp(m, System.Windows.Forms.MouseButtons.Left, 1)
                End Select

                If Not Handled Then MyBase.WndProc(m)
            End Sub

            ''' <summary>
            ''' Splits LParam into signed 16-bit words. The low word is sign-extended by hand, and
            ''' the high word by the arithmetic shift. LParam 327690 (5 × 65536 + 10) gives (10, 5),
            ''' and a low word of 65526 gives X = -10.
            ''' </summary>
            Private Function LParamToPoint(ByVal lparam As IntPtr) As Point
                Dim x As Int32 = lparam.ToInt32() And 65535
                If x > 32767 Then
                    x = x - 65536
                End If
                Dim y As Int32 = lparam.ToInt32() >> 16
                Return New Point(x, y)
            End Function

            Private Function WmMouseMove(ByRef m As Message) As Boolean
                Dim pos As Point = LParamToPoint(m.LParam)
                Return _owner.DropdownMove(New MouseEventArgs(MouseButtons.None, 0, pos.X, pos.Y, 0))
            End Function

            Private Function WmMouseUp(ByRef m As Message, ByVal button As System.Windows.Forms.MouseButtons, ByVal clicks As Integer) As Boolean
                Dim pos As Point = LParamToPoint(m.LParam)
                Return _owner.DropdownMouseUp(New MouseEventArgs(button, clicks, pos.X, pos.Y, 0))
            End Function
        End Class

        ''' <summary>
        ''' The base procedure runs first. When message 528 carries WParam 65536001, LParam is taken
        ''' as the dropdown's handle and NativeDropdown subclasses that window.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            MyBase.WndProc(m)
            If m.Msg = 528 Then
                If m.WParam.ToInt64() = 65536001 Then
                    Me._dropdownHandle = m.LParam
                    _dropdown.AssignHandle(_dropdownHandle)
                End If
            End If
        End Sub

        Public Event ItemRemoved(ByVal sender As Object, ByVal e As ItemRemovedEventArgs)

        Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
            Me._dropdownHandle = IntPtr.Zero
            MyBase.OnHandleDestroyed(e)
        End Sub

        Private Declare Auto Function InvalidateRect Lib "user32.dll" (ByVal hWnd As HandleRef, ByVal rect As COMRECT, ByVal [erase] As Boolean) As Boolean

        ''' <summary>
        ''' Returns True on an empty list, so the click is swallowed. X and Y are both tested;
        ''' _deleteRect spans the full height of the hovered row. Example: row X 0, width 200,
        ''' height 18 gives a hit for X from 182 to 200.
        ''' </summary>
        Private Function DropdownMouseUp(ByVal e As MouseEventArgs) As Boolean

            If (Me.Items.Count = 0) Then
                Return True
            End If

            Dim handled As Boolean = False

            Dim remainWidth As Integer = Me.DropDownWidth - Me.ItemHeight

            If (_hoverIndex >= 0) Then
                If _deleteRect.Left <= e.X AndAlso e.X <= _deleteRect.Right AndAlso _deleteRect.Top <= e.Y AndAlso e.Y < _deleteRect.Bottom Then

                    ' The current selection is kept as an object because removing a row shifts
                    ' indexes. It is looked up again afterward and becomes -1 if the removed item
                    ' was the selected one.
                    Dim sel As Object = Me.SelectedItem
                    Dim item As Object = Me.Items(_hoverIndex)
                    ' While this flag is set, the base SelectedIndexChanged stays silent through
                    ' RemoveAt and the reselect. Listeners therefore see at most one event, fired
                    ' below only when the index differs from the one saved in OnDropDown.
                    _changingLinkedSelection = True
                    Me.Items.RemoveAt(_hoverIndex)
                    RaiseEvent ItemRemoved(Me, New ItemRemovedEventArgs(item))

                    Me.SelectedIndex = Me.Items.IndexOf(sel)
                    _changingLinkedSelection = False
                    If Me.SelectedIndex <> _oldSelectIndex Then
                        Me.OnSelectedIndexChanged(EventArgs.Empty)
                    End If
                    handled = True
                End If

            End If

            ' Cleared after every mouse-up, hit or not, so an old rectangle is not tested again;
            ' OnDrawItem sets both again when a row is next highlighted.
            _deleteRect = Nothing
            _hoverIndex = -1
            Return handled
        End Function

        ''' <summary>
        ''' Returning False lets every mouse move reach the default dropdown handling.
        ''' </summary>
        Private Function DropdownMove(ByVal e As MouseEventArgs) As Boolean
            Return False
        End Function


        Private _deleteRect As Rectangle

        Private _hoverIndex As Integer = -1

        ''' <summary>
        ''' Paints the row background. For a highlighted row, it draws the delete image in a square
        ''' at the right edge, as wide as the row is tall, and narrows the text area by the same
        ''' amount. For example, a row 150 wide and 20 high puts the image at X 130 and leaves 130
        ''' for text.
        ''' </summary>
        Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
            Dim brush As SolidBrush
            If (e.State And DrawItemState.Selected) > 0 Then
                brush = New SolidBrush(System.Drawing.SystemColors.Control)
            Else
                brush = New SolidBrush(Color.White)
            End If
            e.Graphics.FillRectangle(brush, e.Bounds)
            brush.Dispose()


            If e.Index >= 0 Then
                Dim str As String = Me.GetItemText(Me.Items(e.Index))
                Dim ForeColor As Color
                Dim format As StringFormat = CType(StringFormat.GenericDefault.Clone(), StringFormat)
                ' EllipsisPath shortens long text by replacing its middle with an ellipsis,
                ' keeping the end visible.
                format.Trimming = StringTrimming.EllipsisPath
                Dim rect2 As RectangleF
                If (e.State And DrawItemState.Selected) > 0 Then
                    Dim height As Integer = e.Bounds.Height
                    _deleteRect = New Rectangle(e.Bounds.Right - height, e.Bounds.Y, height, height)
                    _hoverIndex = e.Index
                    e.Graphics.DrawImage(Me.PictureBox1.Image, _deleteRect)
                    rect2 = New RectangleF(CSng(e.Bounds.X), CSng(e.Bounds.Y), CSng((e.Bounds.Width - height)), e.Bounds.Height)
                    ForeColor = Color.Black
                Else
                    rect2 = New RectangleF(CSng(e.Bounds.X), CSng(e.Bounds.Y), CSng(e.Bounds.Width), e.Bounds.Height)
                    ForeColor = e.ForeColor
                End If


                Dim brush2 As New SolidBrush(ForeColor)
                e.Graphics.DrawString(str, e.Font, brush2, rect2, format)
                brush2.Dispose()
                format.Dispose()
            End If

            If (e.State And DrawItemState.Focus) > 0 Then
                e.DrawFocusRectangle()
            End If

        End Sub

        Dim _changingLinkedSelection As Boolean = False

        Private _oldSelectIndex As Integer = -1

        ''' <summary>
        ''' Skips the base call, and with it the SelectedIndexChanged event, while DropdownMouseUp
        ''' is removing an item.
        ''' </summary>
        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            If Not _changingLinkedSelection Then
                MyBase.OnSelectedIndexChanged(e)
            End If
        End Sub

        ''' <summary>
        ''' Saves the index at the moment the list opens; DropdownMouseUp compares against this
        ''' baseline.
        ''' </summary>
        Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
            MyBase.OnDropDown(e)
            _oldSelectIndex = SelectedIndex
        End Sub

        Private _selectedIndex As Integer = -1
        Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal Value As String)
                MyBase.Text = Value
            End Set
        End Property

        Public Overrides Property SelectedIndex() As Integer
            Get
                ' Reports -1 when the base index falls outside the current item range, so callers
                ' never receive an index into Items that does not exist.
                If MyBase.SelectedIndex = -1 OrElse (0 <= MyBase.SelectedIndex AndAlso MyBase.SelectedIndex < Me.Items.Count) Then
                    Return MyBase.SelectedIndex
                End If
                Return -1
            End Get
            Set(ByVal Value As Integer)

                MyBase.SelectedIndex = Value
            End Set
        End Property
    End Class
End Namespace

Namespace Controls
    ''' <summary>
    ''' Carries the removed item to ItemRemoved handlers; only this assembly can create it.
    ''' </summary>
    Public Class ItemRemovedEventArgs
        Inherits EventArgs
        Private _item As Object
        Friend Sub New(ByVal item As Object)
            _item = item
        End Sub

        Public ReadOnly Property Item() As Object
            Get
                Return _item
            End Get
        End Property
    End Class
End Namespace
