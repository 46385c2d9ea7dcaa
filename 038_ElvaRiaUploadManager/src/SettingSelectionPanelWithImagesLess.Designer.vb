<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingSelectionPanelWithImagesLess
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.btnConversionQueue = New ImageButton
        Me.btnScheduling = New ImageButton
        Me.btnSummary = New ImageButton
        CType(Me.btnConversionQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnScheduling, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnConversionQueue
        '
        Me.btnConversionQueue.AvailableStates = CType(((ImageButton.ImageButtonStates.Normal Or ImageButton.ImageButtonStates.Activated) _
                    Or ImageButton.ImageButtonStates.MouseHover), ImageButton.ImageButtonStates)
        Me.btnConversionQueue.CurrentState = ImageButton.ImageButtonStates.Normal
        Me.btnConversionQueue.KeepActivatedState = True
        Me.btnConversionQueue.Location = New System.Drawing.Point(522, 0)
        Me.btnConversionQueue.Name = "btnConversionQueue"
        Me.btnConversionQueue.Size = New System.Drawing.Size(262, 39)
        Me.btnConversionQueue.TabIndex = 3
        Me.btnConversionQueue.TabStop = False
        '
        'btnScheduling
        '
        Me.btnScheduling.AvailableStates = CType(((ImageButton.ImageButtonStates.Normal Or ImageButton.ImageButtonStates.Activated) _
                    Or ImageButton.ImageButtonStates.MouseHover), ImageButton.ImageButtonStates)
        Me.btnScheduling.CurrentState = ImageButton.ImageButtonStates.Normal
        Me.btnScheduling.KeepActivatedState = True
        Me.btnScheduling.Location = New System.Drawing.Point(262, 0)
        Me.btnScheduling.Name = "btnScheduling"
        Me.btnScheduling.Size = New System.Drawing.Size(260, 39)
        Me.btnScheduling.TabIndex = 1
        Me.btnScheduling.TabStop = False
        '
        'btnSummary
        '
        Me.btnSummary.AvailableStates = CType(((ImageButton.ImageButtonStates.Normal Or ImageButton.ImageButtonStates.Activated) _
                    Or ImageButton.ImageButtonStates.MouseHover), ImageButton.ImageButtonStates)
        Me.btnSummary.CurrentState = ImageButton.ImageButtonStates.Normal
        Me.btnSummary.KeepActivatedState = True
        Me.btnSummary.Location = New System.Drawing.Point(0, 0)
        Me.btnSummary.Name = "btnSummary"
        Me.btnSummary.Size = New System.Drawing.Size(262, 39)
        Me.btnSummary.TabIndex = 0
        Me.btnSummary.TabStop = False
        '
        'SettingSelectionPanelWithImagesLess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.btnConversionQueue)
        Me.Controls.Add(Me.btnScheduling)
        Me.Controls.Add(Me.btnSummary)
        Me.Name = "SettingSelectionPanelWithImagesLess"
        Me.Size = New System.Drawing.Size(784, 39)
        CType(Me.btnConversionQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnScheduling, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnSummary As ImageButton
    Private WithEvents btnScheduling As ImageButton
    Private WithEvents btnConversionQueue As ImageButton
End Class
