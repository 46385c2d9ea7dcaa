Partial Public Class TrackView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents TrackList As TrackListView
    Friend WithEvents TrackSplitter As System.Windows.Forms.Splitter
    Friend WithEvents TraceBox As TrackTraceBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TrackList = New ElvaRia.Tracking.TrackListView
        Me.TrackSplitter = New System.Windows.Forms.Splitter
        Me.TraceBox = New ElvaRia.Tracking.TrackTraceBox
        Me.SuspendLayout()
        '
        'TrackList
        '
        Me.TrackList.CommandType = Nothing
        Me.TrackList.Dock = System.Windows.Forms.DockStyle.Top
        Me.TrackList.FullRowSelect = True
        Me.TrackList.HideSelection = False
        Me.TrackList.Location = New System.Drawing.Point(0, 0)
        Me.TrackList.MultiSelect = False
        Me.TrackList.Name = "TrackList"
        Me.TrackList.Size = New System.Drawing.Size(776, 312)
        Me.TrackList.TabIndex = 11
        Me.TrackList.View = System.Windows.Forms.View.Details
        '
        'TrackSplitter
        '
        Me.TrackSplitter.Dock = System.Windows.Forms.DockStyle.Top
        Me.TrackSplitter.Location = New System.Drawing.Point(0, 312)
        Me.TrackSplitter.Name = "TrackSplitter"
        Me.TrackSplitter.Size = New System.Drawing.Size(776, 3)
        Me.TrackSplitter.TabIndex = 12
        Me.TrackSplitter.TabStop = False
        '
        'TraceBox
        '
        Me.TraceBox.BackColor = System.Drawing.SystemColors.Info
        Me.TraceBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TraceBox.Location = New System.Drawing.Point(0, 315)
        Me.TraceBox.Multiline = True
        Me.TraceBox.Name = "TraceBox"
        Me.TraceBox.ReadOnly = True
        Me.TraceBox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Both
        Me.TraceBox.Size = New System.Drawing.Size(776, 317)
        Me.TraceBox.TabIndex = 13
        Me.TraceBox.Text = ""
        '
        'TrackView
        '
        Me.Controls.Add(Me.TraceBox)
        Me.Controls.Add(Me.TrackSplitter)
        Me.Controls.Add(Me.TrackList)
        Me.Name = "TrackView"
        Me.Size = New System.Drawing.Size(776, 632)
        Me.ResumeLayout(False)

    End Sub

End Class
