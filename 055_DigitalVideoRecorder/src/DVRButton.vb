''' <summary>
''' Button that paints itself and, while disabled, draws its stored caption itself instead of
''' letting the base class draw greyed-out text. TextToDraw holds that caption. OnEnabledChanged
''' restores it to Text after the base handler runs, and OnPaint clears Text while disabled so only
''' the custom drawing shows. SetButtonColors swaps the fore color and background image for each
''' state, taking colors from a shared utility instance.
''' </summary>
Public Class DVRButton
    Inherits Button

    Public Property TextToDraw As String = MyBase.Text
    Public Property BackgroundImageEnabled As Image
    Public Property BackgroundImageDisabled As Image

    ''' <summary>
    ''' Returning False hides the focus rectangle when the button has keyboard focus.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowFocusCues As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        ' Make sure that the component is double buffered,
        ' so the drawing of the item is smooth.
        MyBase.SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    ''' <summary>
    ''' On disabling, Text is cleared and the control repainted before base processing, so the base
    ''' never paints its own disabled caption; an empty Text is then refilled from TextToDraw.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        If Not Enabled Then
            MyBase.Text = String.Empty
            Refresh()
        End If

        MyBase.OnEnabledChanged(e)

        If MyBase.Text.Equals(String.Empty) Then
            MyBase.Text = TextToDraw
        End If

        SetButtonColors()
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pevent)
        ' The base paint, including the background image, has already run; the caption is drawn
        ' over it in ForeColor, aligned according to TextAlign.
        If Not Enabled Then
            Dim textBrush As New SolidBrush(ForeColor)
            Dim sf As StringFormat = OBLETRA.Utility.CV247Utility.Instance().ConvertContentAlignmentToStringFormat(TextAlign)
            MyBase.Text = String.Empty
            pevent.Graphics.DrawString(TextToDraw, Font, textBrush, pevent.ClipRectangle, sf)
            textBrush.Dispose()
            sf.Dispose()
        End If
    End Sub

    Public Sub SetButtonColors()

        If Enabled Then
            ForeColor = OBLETRA.Utility.CV247Utility.Instance().GetGUIForeColorEnabled()
            BackgroundImage = BackgroundImageEnabled
        Else
            ForeColor = OBLETRA.Utility.CV247Utility.Instance().GetGUIForeColorDisabled()
            BackgroundImage = BackgroundImageDisabled
        End If

    End Sub

End Class
