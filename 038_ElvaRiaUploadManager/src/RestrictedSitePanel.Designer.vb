<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RestrictedSitePanel
    Inherits ContentPanelWithAccountInfo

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
        Me.btnAddSite = New ElvaRia.Upload.Manager.GlassButton()
        Me.txtAddSite = New System.Windows.Forms.TextBox()
        Me.lblAllowedSites = New System.Windows.Forms.Label()
        Me.lbRestrcitedSites = New System.Windows.Forms.ListBox()
        Me.rdoDisabled = New System.Windows.Forms.RadioButton()
        Me.rdoEnabled = New System.Windows.Forms.RadioButton()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnAddSite
        '
        Me.btnAddSite.BackColor = System.Drawing.Color.Gainsboro
        Me.btnAddSite.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddSite.ForeColor = System.Drawing.Color.Orange
        Me.btnAddSite.GlowColor = System.Drawing.Color.White
        Me.btnAddSite.InnerBorderColor = System.Drawing.Color.LightGray
        Me.btnAddSite.Location = New System.Drawing.Point(284, 119)
        Me.btnAddSite.Name = "btnAddSite"
        Me.btnAddSite.OuterBorderColor = System.Drawing.Color.Transparent
        Me.btnAddSite.Size = New System.Drawing.Size(93, 23)
        Me.btnAddSite.TabIndex = 6
        Me.btnAddSite.Text = "Add"
        '
        'txtAddSite
        '
        Me.txtAddSite.Location = New System.Drawing.Point(8, 121)
        Me.txtAddSite.Name = "txtAddSite"
        Me.txtAddSite.Size = New System.Drawing.Size(270, 20)
        Me.txtAddSite.TabIndex = 5
        '
        'lblAllowedSites
        '
        Me.lblAllowedSites.AutoSize = True
        Me.lblAllowedSites.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAllowedSites.Location = New System.Drawing.Point(5, 96)
        Me.lblAllowedSites.Name = "lblAllowedSites"
        Me.lblAllowedSites.Size = New System.Drawing.Size(158, 18)
        Me.lblAllowedSites.TabIndex = 4
        Me.lblAllowedSites.Text = "Allowed Websites:"
        '
        'lbRestrcitedSites
        '
        Me.lbRestrcitedSites.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbRestrcitedSites.FormattingEnabled = True
        Me.lbRestrcitedSites.Location = New System.Drawing.Point(8, 146)
        Me.lbRestrcitedSites.Name = "lbRestrcitedSites"
        Me.lbRestrcitedSites.Size = New System.Drawing.Size(369, 277)
        Me.lbRestrcitedSites.Sorted = True
        Me.lbRestrcitedSites.TabIndex = 7
        '
        'rdoDisabled
        '
        Me.rdoDisabled.AutoSize = True
        Me.rdoDisabled.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoDisabled.Location = New System.Drawing.Point(138, 55)
        Me.rdoDisabled.Name = "rdoDisabled"
        Me.rdoDisabled.Size = New System.Drawing.Size(195, 17)
        Me.rdoDisabled.TabIndex = 3
        Me.rdoDisabled.TabStop = True
        Me.rdoDisabled.Text = "OFF (Do not restrict websites)"
        Me.rdoDisabled.UseVisualStyleBackColor = True
        '
        'rdoEnabled
        '
        Me.rdoEnabled.AutoSize = True
        Me.rdoEnabled.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoEnabled.Location = New System.Drawing.Point(8, 54)
        Me.rdoEnabled.Name = "rdoEnabled"
        Me.rdoEnabled.Size = New System.Drawing.Size(42, 17)
        Me.rdoEnabled.TabIndex = 2
        Me.rdoEnabled.TabStop = True
        Me.rdoEnabled.Text = "ON"
        Me.rdoEnabled.UseVisualStyleBackColor = True
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(5, 21)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(372, 30)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "Restrict which websites can be used to view videos you have uploaded to ElvaRia" & _
            " Online." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(5, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(146, 18)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Website Security"
        '
        'RestrictedSitePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnAddSite)
        Me.Controls.Add(Me.txtAddSite)
        Me.Controls.Add(Me.lblAllowedSites)
        Me.Controls.Add(Me.lbRestrcitedSites)
        Me.Controls.Add(Me.rdoDisabled)
        Me.Controls.Add(Me.rdoEnabled)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblTitle)
        Me.Name = "RestrictedSitePanel"
        Me.Size = New System.Drawing.Size(380, 429)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents lblDescription As System.Windows.Forms.Label
    Private WithEvents lbRestrcitedSites As System.Windows.Forms.ListBox
    Private WithEvents lblAllowedSites As System.Windows.Forms.Label
    Private WithEvents rdoEnabled As System.Windows.Forms.RadioButton
    Private WithEvents rdoDisabled As System.Windows.Forms.RadioButton
    Private WithEvents txtAddSite As System.Windows.Forms.TextBox
    Private WithEvents btnAddSite As GlassButton

End Class
