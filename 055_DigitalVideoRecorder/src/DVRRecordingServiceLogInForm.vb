''' <summary>
''' A login dialog for the DVR recording service that hands all its work to
''' ServiceLoginSettingPanel1. The panel loads the service's logon details when the form loads, and
''' CheckServiceCredential reloads them without showing the form. On OK, the dialog stays open
''' (DialogResult None) when the panel reports the Local System account or when saving the details
''' fails. The panel's PasswordEntered event runs the same OK path through PerformClick. The other
''' public members pass the panel's own checks and save call through unchanged.
''' </summary>
Public Class DVRRecordingServiceLogInForm

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler ServiceLoginSettingPanel1.PasswordEntered, AddressOf OnPasswordEntered
    End Sub
    Private Sub DVRRecordingServiceLogInForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "ElvaRia DVR Recording Service"
        ServiceLoginSettingPanel1.LoadServiceLoginDetails("ElvaRia DVR Record Service")
    End Sub


    Private Sub okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles okButton.Click
        If ServiceLoginSettingPanel1.IsServiceLogOnAsLocalSystemAccount() Then
            MsgBox(String.Format("Please use Local Service account to start the {0}.", "ElvaRia DVR Recording Service"), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Me.DialogResult = Windows.Forms.DialogResult.None
            Return
        End If

        If ServiceLoginSettingPanel1.SaveServiceLoginDetails() = False Then
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If
    End Sub

    Public Sub CheckServiceCredential()
        ServiceLoginSettingPanel1.LoadServiceLoginDetails("ElvaRia DVR Record Service")
    End Sub

    Public Function IsServiceLogOnAsLocalSystemAccount() As Boolean
        Return ServiceLoginSettingPanel1.IsServiceLogOnAsLocalSystemAccount()
    End Function

    Private Sub OnPasswordEntered()
        Me.okButton.PerformClick()
    End Sub

    Public Function SaveLocalSystemCredential() As Boolean
        Return ServiceLoginSettingPanel1.SaveLocalSystemCredential()
    End Function
End Class
