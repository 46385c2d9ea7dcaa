''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : frmOption
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This form is the dialog form for the user to configure the extraction options.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	5/2/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Friend Class frmOption

    ''' <summary>
    ''' Options are read from CvState only on Load, not here, so a dialog built early still
    ''' shows the values current when it opens.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Event Handler Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Handles Load event of this form.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	5/2/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure while loading is swallowed so the dialog still opens. The designer sets
        ' no Checked values, so boxes not yet reached stay unchecked.
        Try
            Me.LoadOptions()
        Catch lpEx As System.Threading.ThreadAbortException
            ' The runtime rethrows a ThreadAbortException at the end of this block anyway, so
            ' Exit Sub does not stop an abort.
            Exit Sub
        Catch lpEx As System.Exception
            Exit Sub
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Handles the click event of OK button.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	5/2/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' All five flags are written before DialogResult is set. Setting DialogResult closes
        ' the dialog when it is shown modally.
        Try
            If Me.SaveOptions() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch lpEx As System.Threading.ThreadAbortException
            Exit Sub
        Catch lpEx As System.Exception
            Exit Sub
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Handles the click event of Cancel button.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	5/2/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            ' The designer also gives this button DialogResult.Cancel and makes it the form's
            ' CancelButton, so Esc closes the dialog too. CvState is left untouched.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch lpEx As System.Threading.ThreadAbortException
            Exit Sub
        Catch lpEx As System.Exception
            Exit Sub
        End Try
    End Sub

#End Region

#Region " Private Method "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the extraction options from the state object and updates the ui
    ''' accordingly.
    ''' </summary>
    ''' <returns>
    ''' Boolean 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function LoadOptions() As Boolean
        ' The form keeps no copy of the options. Every load reads them from the one shared
        ' CvState.
        Dim lpState As CvState = Nothing
        Try
            lpState = CvState.GetCurrentState()
            'load conifguration from the state object
            Me.chkCoverImage.Checked = lpState.ExtractCover
            Me.chkChapter.Checked = lpState.ExtractChapter
            Me.chkSubtitle.Checked = lpState.ExtractSubtitle
            Me.chkResource.Checked = lpState.ExtractResource
            Me.chkClkFile.Checked = lpState.ExtractClkFile
            Return True
        Catch lpEx As System.Threading.ThreadAbortException
            Return False
        Catch lpEx As System.Exception
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the extraction options from UI to the state object.
    ''' </summary>
    ''' <returns>
    ''' Boolean 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/14/2005	Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function SaveOptions() As Boolean
        Dim lpState As CvState = Nothing
        Try
            ' Writing the same value back is harmless, because each CvState setter changes its
            ' bit only when the value differs.
            lpState = CvState.GetCurrentState()
            'save configuration to the state object
            lpState.ExtractCover = Me.chkCoverImage.Checked
            lpState.ExtractChapter = Me.chkChapter.Checked
            lpState.ExtractSubtitle = Me.chkSubtitle.Checked
            lpState.ExtractResource = Me.chkResource.Checked
            lpState.ExtractClkFile = Me.chkClkFile.Checked
            Return True
        Catch lpEx As System.Threading.ThreadAbortException
            Return False
        Catch lpEx As System.Exception
            Return False
        End Try
    End Function

#End Region

End Class 'frmOption 
