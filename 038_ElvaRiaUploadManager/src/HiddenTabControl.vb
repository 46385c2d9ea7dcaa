Imports System.ComponentModel
Imports System.Drawing

Partial Friend Class HiddenTabControl
    Inherits TabControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Return MyBase.CreateParams
        End Get
    End Property

    ''' <summary>
    ''' Asks the themed parent to paint its background under the clip rectangle, so this control
    ''' shows the parent's background. The HDC must be released in Finally, or the Graphics stays
    ''' unusable.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        ' DrawThemeParentBackground is Windows' own (uxtheme); elsewhere the base class paints.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            MyBase.OnPaintBackground(pevent)
            Return
        End If
        'must create an HDC handle
        Dim dc As IntPtr = pevent.Graphics.GetHdc()
        Dim myRect As New Rectangle(pevent.ClipRectangle.Location, pevent.ClipRectangle.Size)
        Try
            'This will ask windows to ask the parent container (this container but not the actual container itself) to redraw the background in the correct place.
            DrawThemeParentBackground(Me.Handle, dc, myRect)
        Finally
            'release the handle
            pevent.Graphics.ReleaseHdc(dc)
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Outside the designer the message is answered here instead of by the native control, so
        ' no room is reserved for the tab strip and the tabs stay hidden; in the designer they
        ' remain visible for editing.
        If m.Msg = WinApiPara.WndProc_TCM_ADJUSTRECT AndAlso Not Me.DesignMode Then
            'This simply ignores the message when TCM_ADJUSTRECT message is sent
            m.Result = CType(1, IntPtr)
        Else
            MyBase.WndProc(m)
        End If
    End Sub
End Class
