Imports System.ComponentModel
Imports System.Windows.Forms
Friend Class InformationPanel

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Reads and writes the banner label directly, which centres the text beside the icon.
    ''' </summary>
    Friend Property InformationText() As String
        Get
            Return lblInformation.Text
        End Get
        Set(ByVal value As String)
            lblInformation.Text = value
        End Set
    End Property


End Class
