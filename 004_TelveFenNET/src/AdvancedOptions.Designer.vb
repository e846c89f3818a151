<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdvancedOptions
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AdvancedOptions))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TV = New System.Windows.Forms.TreeView()
        Me.Btn_OK = New System.Windows.Forms.Button()
        Me.Lbl_Path = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabProperties = New System.Windows.Forms.TabPage()
        Me.TabMidiIn = New System.Windows.Forms.TabPage()
        Me.TabMidiOut = New System.Windows.Forms.TabPage()
        Me.ListBoxMidiIn = New System.Windows.Forms.ListBox()
        Me.ListBoxMidiOut = New System.Windows.Forms.ListBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabMidiIn.SuspendLayout()
        Me.TabMidiOut.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TV)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer1.Size = New System.Drawing.Size(543, 374)
        Me.SplitContainer1.SplitterDistance = 178
        Me.SplitContainer1.TabIndex = 2
        '
        'TV
        '
        Me.TV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TV.HideSelection = False
        Me.TV.Location = New System.Drawing.Point(3, 3)
        Me.TV.Name = "TV"
        Me.TV.Size = New System.Drawing.Size(172, 368)
        Me.TV.TabIndex = 1
        '
        'Btn_OK
        '
        Me.Btn_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn_OK.Location = New System.Drawing.Point(480, 380)
        Me.Btn_OK.Name = "Btn_OK"
        Me.Btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.Btn_OK.TabIndex = 3
        Me.Btn_OK.Text = "Ok"
        Me.Btn_OK.UseVisualStyleBackColor = True
        '
        'Lbl_Path
        '
        Me.Lbl_Path.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Lbl_Path.Location = New System.Drawing.Point(10, 380)
        Me.Lbl_Path.Name = "Lbl_Path"
        Me.Lbl_Path.Size = New System.Drawing.Size(464, 21)
        Me.Lbl_Path.TabIndex = 4
        Me.Lbl_Path.Text = "(Path)"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabProperties)
        Me.TabControl1.Controls.Add(Me.TabMidiIn)
        Me.TabControl1.Controls.Add(Me.TabMidiOut)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(361, 374)
        Me.TabControl1.TabIndex = 0
        '
        'TabProperties
        '
        Me.TabProperties.Location = New System.Drawing.Point(4, 22)
        Me.TabProperties.Name = "TabProperties"
        Me.TabProperties.Padding = New System.Windows.Forms.Padding(3)
        Me.TabProperties.Size = New System.Drawing.Size(346, 342)
        Me.TabProperties.TabIndex = 1
        Me.TabProperties.Text = "Properties"
        Me.TabProperties.UseVisualStyleBackColor = True
        '
        'TabMidiIn
        '
        Me.TabMidiIn.Controls.Add(Me.ListBoxMidiIn)
        Me.TabMidiIn.Location = New System.Drawing.Point(4, 22)
        Me.TabMidiIn.Name = "TabMidiIn"
        Me.TabMidiIn.Size = New System.Drawing.Size(346, 342)
        Me.TabMidiIn.TabIndex = 2
        Me.TabMidiIn.Text = "Midi In"
        Me.TabMidiIn.UseVisualStyleBackColor = True
        '
        'TabMidiOut
        '
        Me.TabMidiOut.Controls.Add(Me.ListBoxMidiOut)
        Me.TabMidiOut.Location = New System.Drawing.Point(4, 22)
        Me.TabMidiOut.Name = "TabMidiOut"
        Me.TabMidiOut.Size = New System.Drawing.Size(353, 348)
        Me.TabMidiOut.TabIndex = 3
        Me.TabMidiOut.Text = "Midi Out"
        Me.TabMidiOut.UseVisualStyleBackColor = True
        '
        'ListBoxMidiIn
        '
        Me.ListBoxMidiIn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBoxMidiIn.FormattingEnabled = True
        Me.ListBoxMidiIn.Location = New System.Drawing.Point(0, 0)
        Me.ListBoxMidiIn.Name = "ListBoxMidiIn"
        Me.ListBoxMidiIn.Size = New System.Drawing.Size(346, 342)
        Me.ListBoxMidiIn.TabIndex = 0
        '
        'ListBoxMidiOut
        '
        Me.ListBoxMidiOut.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBoxMidiOut.FormattingEnabled = True
        Me.ListBoxMidiOut.Location = New System.Drawing.Point(0, 0)
        Me.ListBoxMidiOut.Name = "ListBoxMidiOut"
        Me.ListBoxMidiOut.Size = New System.Drawing.Size(353, 348)
        Me.ListBoxMidiOut.TabIndex = 0
        '
        'AdvancedOptions
        '
        Me.AcceptButton = Me.Btn_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(563, 410)
        Me.Controls.Add(Me.Lbl_Path)
        Me.Controls.Add(Me.Btn_OK)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AdvancedOptions"
        Me.Text = "Composants"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabMidiIn.ResumeLayout(False)
        Me.TabMidiOut.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TV As System.Windows.Forms.TreeView
    Friend WithEvents Btn_OK As System.Windows.Forms.Button
    Friend WithEvents Lbl_Path As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabProperties As System.Windows.Forms.TabPage
    Friend WithEvents TabMidiIn As System.Windows.Forms.TabPage
    Friend WithEvents TabMidiOut As System.Windows.Forms.TabPage
    Friend WithEvents ListBoxMidiIn As System.Windows.Forms.ListBox
    Friend WithEvents ListBoxMidiOut As System.Windows.Forms.ListBox
End Class
