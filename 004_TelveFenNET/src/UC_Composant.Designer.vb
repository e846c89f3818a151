<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_Composant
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.PGrid = New System.Windows.Forms.PropertyGrid
        Me.Lbl_LastEvents = New System.Windows.Forms.Label
        Me.LBx_Events = New System.Windows.Forms.ListBox
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.PGrid)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Lbl_LastEvents)
        Me.SplitContainer1.Panel2.Controls.Add(Me.LBx_Events)
        Me.SplitContainer1.Size = New System.Drawing.Size(491, 506)
        Me.SplitContainer1.SplitterDistance = 403
        Me.SplitContainer1.TabIndex = 3
        '
        'PGrid
        '
        Me.PGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PGrid.Location = New System.Drawing.Point(3, 3)
        Me.PGrid.Name = "PGrid"
        Me.PGrid.Size = New System.Drawing.Size(485, 397)
        Me.PGrid.TabIndex = 1
        '
        'Lbl_LastEvents
        '
        Me.Lbl_LastEvents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Lbl_LastEvents.Location = New System.Drawing.Point(3, 4)
        Me.Lbl_LastEvents.Name = "Lbl_LastEvents"
        Me.Lbl_LastEvents.Size = New System.Drawing.Size(485, 16)
        Me.Lbl_LastEvents.TabIndex = 3
        Me.Lbl_LastEvents.Text = "Last Events"
        '
        'LBx_Events
        '
        Me.LBx_Events.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBx_Events.FormattingEnabled = True
        Me.LBx_Events.IntegralHeight = False
        Me.LBx_Events.Location = New System.Drawing.Point(3, 23)
        Me.LBx_Events.Name = "LBx_Events"
        Me.LBx_Events.Size = New System.Drawing.Size(485, 73)
        Me.LBx_Events.TabIndex = 2
        '
        'UC_Composant
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "UC_Composant"
        Me.Size = New System.Drawing.Size(491, 506)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents PGrid As System.Windows.Forms.PropertyGrid
    Friend WithEvents Lbl_LastEvents As System.Windows.Forms.Label
    Friend WithEvents LBx_Events As System.Windows.Forms.ListBox

End Class
