''' <summary>
''' User control whose layout is defined entirely in its designer part.
''' </summary>
Public Class MediaEditor

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
