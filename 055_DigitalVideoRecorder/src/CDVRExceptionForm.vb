''' <summary>
''' Shows an exception in a dialog. The constructor puts either the exception message or its full
''' text in the label, measures that text to size the label, and stacks a help link and the OK
''' button below it. It then sizes the window to fit. Clicking the link opens its address with the
''' shell, and OK disposes the form.
''' </summary>
Public Class CDVRExceptionForm

    Public Property ErrorMessage() As String
        Get
            Return errMsgLabel.Text
        End Get
        Set(ByVal value As String)
            ' A Nothing value is ignored, so the label keeps its previous text.
            If value IsNot Nothing Then errMsgLabel.Text = value
        End Set
    End Property

    Public Sub New(ByVal ex As Exception, ByVal showErrMsgOnly As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        If showErrMsgOnly Then
            errMsgLabel.Text = ex.Message
        Else
            errMsgLabel.Text = ex.ToString
        End If

        Dim defaultText As String = errMsgLabel.Text
        Dim textFont As Font = errMsgLabel.Font
        ' The text is measured within the label's width, with 5000 as the height limit, so wrapped
        ' text grows downward.
        Dim sizeF As New SizeF(errMsgLabel.Width, 5000)
        Dim g As Graphics = Graphics.FromHwnd(errMsgLabel.Handle)
        Dim defaultSize As SizeF = g.MeasureString(defaultText, textFont, sizeF)
        g.Dispose()

        'Connect the label to the KB article. 
        Me.SuspendLayout()
        errMsgLabel.Location = New Point(96, 24)
        errMsgLabel.Height = CInt(defaultSize.Height)
        ' Each control sits 10 pixels below the one above it; for example, a measured height of 40
        ' puts the link at Y 24 + 40 + 10 = 74.
        kbLinkLabel.Location = New Point(96, errMsgLabel.Location.Y + CInt(defaultSize.Height) + 10)
        Dim textInBetween As String = vbCrLf & vbCrLf & "*************************************************************" & vbCrLf & "Please visit ElvaRia knowledge base articles at:" & vbCrLf
        ' The default address is written back into the exception object itself.
        If ex.HelpLink Is Nothing Then ex.HelpLink = "http://www.elvaria.example/support/knowledge.php#CaptureDevice"
        kbLinkLabel.Text = textInBetween & ex.HelpLink
        Dim linkLength As Integer = ex.HelpLink.Length
        ' The clickable range starts after the prefix text, so only the address is a link, and it
        ' stores the address as LinkData for the click handler.
        kbLinkLabel.Links.Add(textInBetween.Length, linkLength, ex.HelpLink())
        okButton.Location = New Point(176, kbLinkLabel.Location.Y + kbLinkLabel.Height + 10)

        iconPictureBox.Image = System.Drawing.SystemIcons.Warning.ToBitmap

        ' The width ends at the label's right edge, and the height leaves 15 pixels below the
        ' button.
        Me.ClientSize = New Size(errMsgLabel.Location.X + errMsgLabel.Width, okButton.Location.Y + okButton.Height + 15)

        Me.ResumeLayout(False)
    End Sub

    Private Sub kbLinkLabel_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles kbLinkLabel.LinkClicked
        ' LinkData holds the address stored when the link was added.
        System.Diagnostics.Process.Start(CStr(e.Link.LinkData))
    End Sub


    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        Me.Dispose(True)
    End Sub


End Class
