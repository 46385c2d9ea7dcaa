<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TermAndConditionForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TermAndConditionForm))
        Me.lblTitle = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.txtContent = New System.Windows.Forms.WebBrowser
        Me.rdoNotAgree = New System.Windows.Forms.RadioButton
        Me.rdoAgree = New System.Windows.Forms.RadioButton
        Me.lblSepeartor = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(12, 9)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(214, 25)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "License Agreement"
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(38, 41)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(272, 13)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "Do you agree to the ElvaRia Online Terms of Service?"
        '
        'txtContent
        '
        Me.txtContent.AllowNavigation = False
        Me.txtContent.AllowWebBrowserDrop = False
        Me.txtContent.Location = New System.Drawing.Point(42, 61)
        Me.txtContent.MinimumSize = New System.Drawing.Size(20, 20)
        Me.txtContent.Name = "txtContent"
        Me.txtContent.Size = New System.Drawing.Size(476, 239)
        Me.txtContent.TabIndex = 2
        '
        'rdoNotAgree
        '
        Me.rdoNotAgree.AutoSize = True
        Me.rdoNotAgree.Location = New System.Drawing.Point(41, 310)
        Me.rdoNotAgree.Name = "rdoNotAgree"
        Me.rdoNotAgree.Size = New System.Drawing.Size(91, 17)
        Me.rdoNotAgree.TabIndex = 3
        Me.rdoNotAgree.TabStop = True
        Me.rdoNotAgree.Text = "I do not agree"
        Me.rdoNotAgree.UseVisualStyleBackColor = True
        '
        'rdoAgree
        '
        Me.rdoAgree.AutoSize = True
        Me.rdoAgree.Location = New System.Drawing.Point(137, 310)
        Me.rdoAgree.Name = "rdoAgree"
        Me.rdoAgree.Size = New System.Drawing.Size(58, 17)
        Me.rdoAgree.TabIndex = 4
        Me.rdoAgree.TabStop = True
        Me.rdoAgree.Text = "I agree"
        Me.rdoAgree.UseVisualStyleBackColor = True
        '
        'lblSepeartor
        '
        Me.lblSepeartor.BackColor = System.Drawing.SystemColors.Control
        Me.lblSepeartor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSepeartor.Location = New System.Drawing.Point(12, 337)
        Me.lblSepeartor.Name = "lblSepeartor"
        Me.lblSepeartor.Size = New System.Drawing.Size(536, 1)
        Me.lblSepeartor.TabIndex = 5
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(362, 348)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(443, 349)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'TermAndConditionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 384)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblSepeartor)
        Me.Controls.Add(Me.rdoAgree)
        Me.Controls.Add(Me.rdoNotAgree)
        Me.Controls.Add(Me.txtContent)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TermAndConditionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ElvaRia Online"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents rdoNotAgree As System.Windows.Forms.RadioButton
    Friend WithEvents rdoAgree As System.Windows.Forms.RadioButton
    Private WithEvents lblSepeartor As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents txtContent As System.Windows.Forms.WebBrowser
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
